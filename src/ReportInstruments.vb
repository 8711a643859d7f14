''' <summary>
''' Builds one Instrument for each row of an instruments DataTable, exposes them as a non-generic
''' collection, and adds a combined Totals result. Each Instrument owns an InstrumentResult, which
''' turns report statistics into lazily computed, cached values. On the first read, a getter finds
''' its key missing from a Hashtable, calls the matching Calc method on the ReportGenerator's
''' ReportTrades, stores the answer and returns the stored copy after that. Results are keyed by
''' instrument id, and Totals passes -1 where a real id would go. A few figures, such as the
''' profitable share and the win/loss ratios, are derived here from other cached properties, and the
''' sixteen runup and drawdown figures are filled together from two Calc calls.
''' </summary>
Public Class ReportInstruments
    Implements System.Collections.ICollection

    ''' <summary>
    ''' Holds Instrument objects in the order of the table's rows. Every ICollection and IEnumerable
    ''' member below delegates to this list, so enumeration and CopyTo yield Instrument references,
    ''' never the Totals result.
    ''' </summary>
    Private insts As New System.Collections.ArrayList
    ''' <summary>
    ''' Stays Nothing when the constructor receives no table, so in that case Totals returns Nothing
    ''' and callers must check before reading statistics from it.
    ''' </summary>
    Private mTotals As Instrument.InstrumentResult
    ''' <summary>
    ''' Passed to InstrumentResult as its instrument id, so every Calc call made for the totals
    ''' result receives -1 as the instrument argument.
    ''' </summary>
    Private Const TOTAL_RESULTS As Integer = -1

    ''' <summary>
    ''' The constructor reads a row's id and symbol through these column names, so a table passed in
    ''' must carry the InstrumentID and Symbol columns under exactly these names.
    ''' </summary>
    Public Const TABLE_INSTRUMENT As String = "Instruments"
    Public Const INST_ID As String = "InstrumentID"
    Public Const INST_SYMBOL As String = "Symbol"
    Public Const INST_DISPLAYTYPE As String = "DisplayType"

    ''' <summary>
    ''' With a Nothing table the collection stays empty and Totals stays Nothing. An empty but
    ''' non-Nothing table gives zero instruments but still creates the Totals result.
    ''' </summary>
    Public Sub New(ByVal instrTable As DataTable, ByVal reportGen As ReportGenerator)
        If Not instrTable Is Nothing Then
            Dim aRow As DataRow
            For Each aRow In instrTable.Rows
                ' CInt and CStr throw if a column holds DBNull or a value that cannot be
                ' converted, which aborts construction. Every Instrument receives the same
                ' reportGen, so all of them, and Totals, read from one shared ReportTrades.
                insts.Add(New Instrument(CInt(aRow(INST_ID)), CStr(aRow(INST_SYMBOL)), reportGen))
            Next
            ' Created after the loop and only when a table was supplied, so Totals exists exactly
            ' when the instruments were loaded from a table.
            mTotals = New Instrument.InstrumentResult(reportGen, TOTAL_RESULTS)
        End If
    End Sub

    ''' <summary>
    ''' Counts only the per-instrument entries; the Totals result is held separately and does not
    ''' add to this number.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return insts.Count
        End Get
    End Property

    Public ReadOnly Property Totals() As Instrument.InstrumentResult
        Get
            Return mTotals
        End Get
    End Property

    ''' <summary>
    ''' Copies the Instrument references into the array starting at index; ArrayList.CopyTo's usual
    ''' exceptions apply when the array is too small, multidimensional or of an incompatible element
    ''' type.
    ''' </summary>
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        insts.CopyTo(array, index)
    End Sub

    ''' <summary>
    ''' A plain ArrayList created with New is not synchronized, so this reports False; callers that
    ''' share the collection across threads must lock SyncRoot themselves.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
		Get
            Return insts.IsSynchronized
		End Get
	End Property

	Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
		Get
            Return insts.SyncRoot
		End Get
	End Property

    ''' <summary>
    ''' The list is filled only in the constructor, so an enumerator taken here never sees the
    ''' collection change while iterating.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return insts.GetEnumerator()
    End Function

	''' <summary>
	''' Pairs an instrument id and symbol with a results object built once, in the constructor, from
	''' the same id and report generator.
	''' </summary>
	Public Class Instrument
        Private mID As Integer
		Private mSymbol As String
        Private ReportCalc As ReportGenerator
        Private mResults As InstrumentResult

        Public Sub New(ByVal id As Integer, ByVal sym As String, ByVal reportGen As ReportGenerator)
            mID = id
            mSymbol = sym
            ReportCalc = reportGen
            ' The result is keyed by the same id the ID property returns, so Results always
            ' answers for this instrument's trades in the shared ReportTrades.
            mResults = New InstrumentResult(reportGen, id)
        End Sub

		Public ReadOnly Property Results() As InstrumentResult
			Get
                Return mResults
			End Get
		End Property

		Public ReadOnly Property Symbol() As String
			Get
				Return mSymbol
			End Get
		End Property

		Public ReadOnly Property ID() As Integer
			Get
				Return mID
			End Get
        End Property

        ''' <summary>
        ''' Computes each statistic on its first read and keeps it in Values for the life of the
        ''' object. Nothing here clears or refreshes the table, so every value reflects the state of
        ''' Trades at the moment it was first requested.
        ''' </summary>
        Public Class InstrumentResult
            ''' <summary>
            ''' Members serve only as Hashtable keys, one per cached value. Boxed enum keys compare
            ''' by value, so the same member always reaches the same entry.
            ''' </summary>
            Private Enum ResultValue
                AverageTrade
                AverageTradeBars
                AverageTradeTime
                AverageWinTradeTime
                AverageLoseTradeTime
                AverageTradePercent
                MaxConsecutiveLosers
                MaxConsecutiveWinners
                NumLosingTrades
                NumWinningTrades
                MaxLoss
                MaxWin
                MaxWinPct
                MaxLossPct
                NetProfit
                PercentProfitable
                ProfitFactor
                StdDevTrade
                StdDevTradePct
                SumTradePercent
                GrossLoss
                GrossProfit
                NumTrades
                WinLossRatio
                ZScore
                CommissionPaid
                CommissionPaidOnFutures
                CommissionPaidOnEquities
                CommissionPaidOnCurrencies
                OpenPositionGrossProfit
                OpenPositionGrossLoss
                OpenPositionProfit
                SelectNetProfit
                CoefficientOfVariation
                MaxTradeRunup
                MaxTradeRunupDate
                MaxTradeRunupPct
                MaxTradeRunupPctDate
                MaxTradeDrawdown
                MaxTradeDrawdownDate
                MaxTradeDrawdownPct
                MaxTradeDrawdownPctDate
                AverageTradeRunup
                AverageTradeRunupPct
                AverageTradeDrawdown
                AverageTradeDrawdownPct
                StdDevTradeRunup
                StdDevTradeRunupPct
                StdDevTradeDrawdown
                StdDevTradeDrawdownPct
                TotalUnitsTraded
                AverageTotalEfficiency
                StdDevTotalEfficiency
                AverageEntryEfficiency
                StdDevEntryEfficiency
                AverageExitEfficiency
                StdDevExitEfficiency
                AdjustedProfitFactor
                AnnualRateOfReturn
            End Enum

            ''' <summary>
            ''' Kept only so the constructor can take its Trades; all later calculations go through
            ''' the Trades field.
            ''' </summary>
            Private ReportCalc As ReportGenerator
            ''' <summary>
            ''' Target of every Calc call; each call passes InstrumentId so ReportTrades can select
            ''' this instrument's trades, or -1 for the totals result.
            ''' </summary>
            Private Trades As ReportTrades
            Private InstrumentId As Integer
            ''' <summary>
            ''' Hashtable.Contains is true for a key even when its stored value is Nothing, so a
            ''' Nothing result is cached like any other and is not recomputed.
            ''' </summary>
            Private Values As New System.Collections.Hashtable

            Public ReadOnly Property SelectNetProfit() As Double
                Get
                    ' StdDevTrade and AvgTrade are read as arguments first, which fills their own
                    ' cache entries, so a first read here can trigger up to three Calc calls.
                    If Not Values.Contains(ResultValue.SelectNetProfit) Then
                        Values.Add(ResultValue.SelectNetProfit, Trades.CalcSelectNetProfit(StdDevTrade, AvgTrade, InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.SelectNetProfit))
                End Get
            End Property

            Public ReadOnly Property CommissionOnFutures() As Double
                Get
                    ' The three by-asset commission properties share one Calc method and differ
                    ' only in the asset class passed, each caching under its own key.
                    If Not Values.Contains(ResultValue.CommissionPaidOnFutures) Then
                        Values.Add(ResultValue.CommissionPaidOnFutures, Trades.CalcCommissionByAssetClass(ConstTypes.Assets.Futures, InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.CommissionPaidOnFutures))
                End Get
            End Property

            Public ReadOnly Property CommissionOnEquities() As Double
                Get
                    If Not Values.Contains(ResultValue.CommissionPaidOnEquities) Then
                        Values.Add(ResultValue.CommissionPaidOnEquities, Trades.CalcCommissionByAssetClass(ConstTypes.Assets.Equities, InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.CommissionPaidOnEquities))
                End Get
            End Property

            Public ReadOnly Property CommissionOnCurrencies() As Double
                Get
                    If Not Values.Contains(ResultValue.CommissionPaidOnCurrencies) Then
                        Values.Add(ResultValue.CommissionPaidOnCurrencies, Trades.CalcCommissionByAssetClass(ConstTypes.Assets.Currencies, InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.CommissionPaidOnCurrencies))
                End Get
            End Property

            Public ReadOnly Property Commission() As Double
                Get
                    ' Cached independently of the three by-asset figures; this getter does not sum
                    ' them, so its value comes entirely from CalcCommission.
                    If Not Values.Contains(ResultValue.CommissionPaid) Then
                        Values.Add(ResultValue.CommissionPaid, Trades.CalcCommission(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.CommissionPaid))
                End Get
            End Property

            Public ReadOnly Property OpenPosGrossProfit() As Double
                Get
                    If Not Values.Contains(ResultValue.OpenPositionGrossProfit) Then
                        Values.Add(ResultValue.OpenPositionGrossProfit, Trades.CalcOpenPosGrossProfit(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.OpenPositionGrossProfit))
                End Get
            End Property

            Public ReadOnly Property OpenPosGrossLoss() As Double
                Get
                    If Not Values.Contains(ResultValue.OpenPositionGrossLoss) Then
                        Values.Add(ResultValue.OpenPositionGrossLoss, Trades.CalcOpenPosGrossLoss(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.OpenPositionGrossLoss))
                End Get
            End Property

            Public ReadOnly Property OpenPosProfit() As Double
                Get
                    If Not Values.Contains(ResultValue.OpenPositionProfit) Then
                        ' Also read by TotalReturn, which adds it to NetProfit without caching the
                        ' sum.
                        Values.Add(ResultValue.OpenPositionProfit, Trades.CalcOpenPosProfit(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.OpenPositionProfit))
                End Get
            End Property

            Public ReadOnly Property TotalUnitsTraded() As Double
                Get
                    If Not Values.Contains(ResultValue.TotalUnitsTraded) Then
                        Values.Add(ResultValue.TotalUnitsTraded, Trades.CalcTotalUnitsTraded(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.TotalUnitsTraded))
                End Get
            End Property

            Public ReadOnly Property AvgTrade() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageTrade) Then
                        ' Besides its own callers, SelectNetProfit reads this value, so whichever
                        ' is read first fills the entry for both.
                        Values.Add(ResultValue.AverageTrade, Trades.CalcAverageTrade(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.AverageTrade))
                End Get
            End Property

            Public ReadOnly Property AvgTradeBars() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageTradeBars) Then
                        ' Passes the All trade type, so winners and losers both count toward the
                        ' average bar count.
                        Values.Add(ResultValue.AverageTradeBars, Trades.CalcAverageTradeBars(InstrumentId, ReportTrades.TradeTypeWinLose.All))
                    End If
                    Return CDbl(Values(ResultValue.AverageTradeBars))
                End Get
            End Property

            Public ReadOnly Property AvgTradeTime() As TimeSpan
                Get
                    If Not Values.Contains(ResultValue.AverageTradeTime) Then
                        ' If CalcAverageTradeTime returns Nothing, that Nothing is stored, and the
                        ' check below turns it into a zero-length TimeSpan on every later read.
                        Values.Add(ResultValue.AverageTradeTime, Trades.CalcAverageTradeTime(InstrumentId, ReportTrades.TradeTypeWinLose.All))
                    End If
                    Dim aValue As Object
                    aValue = Values(ResultValue.AverageTradeTime)
                    If aValue Is Nothing Then
                        Return New TimeSpan
                    Else
                        Return CType(aValue, TimeSpan)
                    End If
                End Get
            End Property

            Public ReadOnly Property AvgWinTradeTime() As TimeSpan
                Get
                    Dim r As ResultValue
                    ' Same pattern as AvgTradeTime, but restricted to the Win trade type and
                    ' cached under its own key, held in r for reuse.
                    r = ResultValue.AverageWinTradeTime
                    If Not Values.Contains(r) Then
                        Values.Add(r, Trades.CalcAverageTradeTime(InstrumentId, ReportTrades.TradeTypeWinLose.Win))
                    End If
                    Dim aValue As Object
                    aValue = Values(r)
                    If aValue Is Nothing Then
                        Return New TimeSpan
                    Else
                        Return CType(aValue, TimeSpan)
                    End If
                End Get
            End Property

            Public ReadOnly Property AvgLoseTradeTime() As TimeSpan
                Get
                    Dim r As ResultValue
                    ' Same pattern again with the Lose trade type; a Nothing result comes back as
                    ' a zero-length TimeSpan.
                    r = ResultValue.AverageLoseTradeTime
                    If Not Values.Contains(r) Then
                        Values.Add(r, Trades.CalcAverageTradeTime(InstrumentId, ReportTrades.TradeTypeWinLose.Lose))
                    End If
                    Dim aValue As Object
                    aValue = Values(r)
                    If aValue Is Nothing Then
                        Return New TimeSpan
                    Else
                        Return CType(aValue, TimeSpan)
                    End If
                End Get
            End Property

            Public ReadOnly Property AvgTradePct() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageTradePercent) Then
                        Values.Add(ResultValue.AverageTradePercent, Trades.CalcAverageTradePercent(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.AverageTradePercent))
                End Get
            End Property

            ' The ConsLosers property returns the longest string of
            ' consecutive losing trades.
            ' Additional information: This simply means the max number of losers in a row.
            Public ReadOnly Property ConsLosers() As Integer
                Get
                    ' Calc's result is stored as returned, and CInt converts the stored object on
                    ' each read.
                    If Not Values.Contains(ResultValue.MaxConsecutiveLosers) Then
                        Values.Add(ResultValue.MaxConsecutiveLosers, Trades.CalcMaxConsecutiveLosers(InstrumentId))
                    End If
                    Return CInt(Values(ResultValue.MaxConsecutiveLosers))
                End Get
            End Property

            ' The ConsWinners property returns the longest string of
            ' consecutive winning trades.
            ' Additional information: This simply means the max number of winners in a row.
            Public ReadOnly Property ConsWinners() As Integer
                Get
                    If Not Values.Contains(ResultValue.MaxConsecutiveWinners) Then
                        Values.Add(ResultValue.MaxConsecutiveWinners, Trades.CalcMaxConsecutiveWinners(InstrumentId))
                    End If
                    Return CInt(Values(ResultValue.MaxConsecutiveWinners))
                End Get
            End Property

            ' The LoseTrades property returns the number of losing trades.
            Public ReadOnly Property LoseTrades() As Integer
                Get
                    If Not Values.Contains(ResultValue.NumLosingTrades) Then
                        ' Besides its own callers, AvgWinLossRatio divides by this count, so a
                        ' first read there fills this entry too.
                        Values.Add(ResultValue.NumLosingTrades, Trades.CalcNumLosingTrades(InstrumentId))
                    End If
                    Return CInt(Values(ResultValue.NumLosingTrades))
                End Get
            End Property

            Public ReadOnly Property MaxLose() As Double
                Get
                    If Not Values.Contains(ResultValue.MaxLoss) Then
                        Values.Add(ResultValue.MaxLoss, Trades.CalcMaxLoss(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.MaxLoss))
                End Get
            End Property

            Public ReadOnly Property MaxWin() As Double
                Get
                    If Not Values.Contains(ResultValue.MaxWin) Then
                        Values.Add(ResultValue.MaxWin, Trades.CalcMaxWin(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.MaxWin))
                End Get
            End Property

            Public ReadOnly Property MaxWinPct() As Double
                Get
                    If Not Values.Contains(ResultValue.MaxWinPct) Then
                        Values.Add(ResultValue.MaxWinPct, Trades.CalcMaxWinPct(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.MaxWinPct))
                End Get
            End Property

            Public ReadOnly Property MaxLosePct() As Double
                Get
                    If Not Values.Contains(ResultValue.MaxLossPct) Then
                        Values.Add(ResultValue.MaxLossPct, Trades.CalcMaxLossPct(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.MaxLossPct))
                End Get
            End Property

            ' The NetProfit property returns the summed profitability of the trades
            ' as a Double.
            Public ReadOnly Property NetProfit() As Double
                Get
                    If Not Values.Contains(ResultValue.NetProfit) Then
                        Values.Add(ResultValue.NetProfit, Trades.CalcNetProfit(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.NetProfit))
                End Get
            End Property

            ' The PctProfitable will get the number of winning trades (this is
            ' calculated from WinTrades) and divides that by the number of
            ' trades (calculated from NumTrades).
            Public ReadOnly Property PctProfitable() As Double
                Get
                    ' The result is a fraction, not a percentage: 6 winners out of 10 trades
                    ' stores 0.6. Because result is a Double, 1 of 3 gives about 0.333 rather than
                    ' integer division's 0.
                    If Not Values.Contains(ResultValue.PercentProfitable) Then
                        Dim result As Double
                        result = Me.WinTrades

                        ' With zero trades the division is skipped and 0 is stored, so the zero is
                        ' cached and returned on later reads even if WinTrades is nonzero.
                        If Me.NumTrades <> 0 Then
                            result = result / Me.NumTrades
                        Else
                            result = 0
                        End If
                        Values.Add(ResultValue.PercentProfitable, result)
                    End If
                    Return CDbl(Values(ResultValue.PercentProfitable))
                End Get
            End Property

            Public ReadOnly Property ProfitFactor() As Double
                Get
                    If Not Values.Contains(ResultValue.ProfitFactor) Then
                        ' Taken whole from ReportTrades, unlike WinLossRatio, which this class
                        ' derives from the cached gross profit and gross loss.
                        Values.Add(ResultValue.ProfitFactor, Trades.CalcProfitFactor(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.ProfitFactor))
                End Get
            End Property

            Public ReadOnly Property StdDevTrade() As Double
                Get
                    If Not Values.Contains(ResultValue.StdDevTrade) Then
                        ' CalcStdDev takes the trade type before the instrument id, the reverse of
                        ' the bar and time calculations; All includes every trade.
                        Values.Add(ResultValue.StdDevTrade, Trades.CalcStdDev(ReportTrades.TradeTypeWinLose.All, InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.StdDevTrade))
                End Get
            End Property

            Public ReadOnly Property StdDevTradePct() As Double
                Get
                    If Not Values.Contains(ResultValue.StdDevTradePct) Then
                        ' Same argument order as StdDevTrade, with the percentage version of the
                        ' calculation.
                        Values.Add(ResultValue.StdDevTradePct, Trades.CalcStdDevPct(ReportTrades.TradeTypeWinLose.All, InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.StdDevTradePct))
                End Get
            End Property

            ' The TotalLoss property returns the gross loss of the trades
            ' as a Double.
            Public ReadOnly Property TotalLoss() As Double
                Get
                    If Not Values.Contains(ResultValue.GrossLoss) Then
                        ' Shared input of WinLossRatio and AvgWinLossRatio, so reading either
                        ' fills this entry as a side effect.
                        Values.Add(ResultValue.GrossLoss, Trades.CalcGrossLoss(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.GrossLoss))
                End Get
            End Property

            ' The TotalProfit property returns the gross profit of the trades
            ' to the caller.
            Public ReadOnly Property TotalProfit() As Double
                Get
                    If Not Values.Contains(ResultValue.GrossProfit) Then
                        Values.Add(ResultValue.GrossProfit, Trades.CalcGrossProfit(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.GrossProfit))
                End Get
            End Property

            ' The NumTrades property returns the number of trades
            ' as an Integer.
            Public ReadOnly Property NumTrades() As Integer
                Get
                    If Not Values.Contains(ResultValue.NumTrades) Then
                        ' Divisor of PctProfitable; reading that property fills this entry along
                        ' with WinTrades.
                        Values.Add(ResultValue.NumTrades, Trades.CalcNumTrades(InstrumentId))
                    End If
                    Return CInt(Values(ResultValue.NumTrades))
                End Get
            End Property

            ' WinLossRatio returns the ratio of the gross profit to the
            ' gross loss, or 0 when there is no loss.
            Public ReadOnly Property WinLossRatio() As Double
                Get
                    If Not Values.Contains(ResultValue.WinLossRatio) Then
                        ' Reading TotalProfit and TotalLoss fills their own entries first. With a
                        ' profit of 1500 and a loss of 500 the stored ratio is 3; the sign follows
                        ' whatever signs the two Calc methods return.
                        Dim TmpProfit As Double = TotalProfit
                        Dim TmpLoss As Double = TotalLoss
                        Dim result As Double = 0
                        ' With no loss the ratio stays 0 and that 0 is cached rather than dividing
                        ' by zero.
                        If TmpLoss <> 0 Then result = TmpProfit / TmpLoss
                        Values.Add(ResultValue.WinLossRatio, result)
                    End If
                    Return CDbl(Values(ResultValue.WinLossRatio))
                End Get
            End Property

            ' The WinTrades property returns the number of winning trades
            ' as an Integer.
            Public ReadOnly Property WinTrades() As Integer
                Get
                    If Not Values.Contains(ResultValue.NumWinningTrades) Then
                        ' Feeds PctProfitable and AvgWinLossRatio as well as direct callers.
                        Values.Add(ResultValue.NumWinningTrades, Trades.CalcNumWinningTrades(InstrumentId))
                    End If
                    Return CInt(Values(ResultValue.NumWinningTrades))
                End Get
            End Property

            Public ReadOnly Property AvgWinLossRatio() As Double
                Get
                    ' Not cached: the ratio is recomputed on each read, though every input it
                    ' reads is itself cached after its first use.
                    Try
                        ' Caclulation changed for BMS-1747
                        ' Modify calculations to average winning trade vs, average losing trade
                        If WinTrades = 0 Or TotalLoss = 0 Or LoseTrades = 0 Then
                            Return 0
                        End If
                        ' Average win over average loss: 1200 profit over 4 winners is 300, 600
                        ' loss over 3 losers is 200, giving 1.5. Abs keeps the result non-negative
                        ' whatever sign the gross loss carries.
                        Return System.Math.Abs(((TotalProfit / WinTrades) / (TotalLoss / LoseTrades)))
                    Catch ex As Exception
                        ' Any exception from the Calc calls gives 0; an input whose Calc threw was
                        ' never added, so the next read tries it again.
                        Return 0
                    End Try
                End Get
            End Property

            ' TotalReturn returns the net profit plus the open position profit.
            Public ReadOnly Property TotalReturn() As Double
                Get
                    ' Not cached; each read adds the two cached values, so the first read fills
                    ' both the NetProfit and OpenPosProfit entries.
                    Return NetProfit + OpenPosProfit
                End Get
            End Property

            ''' <summary>
            ''' Both Calc calls run before any Add, so if either throws, Values is left untouched
            ''' and the next read retries. Hashtable.Add throws on a duplicate key, so this must run
            ''' only while none of the sixteen keys is present; callers test just one, which is
            ''' enough because all sixteen are always added together.
            ''' </summary>
            Private Sub LoadTradeRunupsDrawdowns()
                Dim rdRecordRunup As ReportTrades.RunupDrawdownResultRecord
                Dim rdRecordDrawdown As ReportTrades.RunupDrawdownResultRecord

                rdRecordRunup = Trades.CalcTradeRunups(InstrumentId)
                rdRecordDrawdown = Trades.CalcTradeDrawdowns(InstrumentId)
                ' The runup record's eight fields map one to one onto the eight runup keys.
                Values.Add(ResultValue.MaxTradeRunup, rdRecordRunup.Max)
                Values.Add(ResultValue.MaxTradeRunupDate, rdRecordRunup.MaxDate)
                Values.Add(ResultValue.MaxTradeRunupPct, rdRecordRunup.MaxPct)
                Values.Add(ResultValue.MaxTradeRunupPctDate, rdRecordRunup.MaxPctDate)
                Values.Add(ResultValue.AverageTradeRunup, rdRecordRunup.Avg)
                Values.Add(ResultValue.StdDevTradeRunup, rdRecordRunup.StdDev)
                Values.Add(ResultValue.AverageTradeRunupPct, rdRecordRunup.AvgPct)
                Values.Add(ResultValue.StdDevTradeRunupPct, rdRecordRunup.StdDevPct)

                ' The same eight fields from the drawdown record fill the drawdown keys.
                Values.Add(ResultValue.MaxTradeDrawdown, rdRecordDrawdown.Max)
                Values.Add(ResultValue.MaxTradeDrawdownDate, rdRecordDrawdown.MaxDate)
                Values.Add(ResultValue.MaxTradeDrawdownPct, rdRecordDrawdown.MaxPct)
                Values.Add(ResultValue.MaxTradeDrawdownPctDate, rdRecordDrawdown.MaxPctDate)
                Values.Add(ResultValue.AverageTradeDrawdown, rdRecordDrawdown.Avg)
                Values.Add(ResultValue.StdDevTradeDrawdown, rdRecordDrawdown.StdDev)
                Values.Add(ResultValue.AverageTradeDrawdownPct, rdRecordDrawdown.AvgPct)
                Values.Add(ResultValue.StdDevTradeDrawdownPct, rdRecordDrawdown.StdDevPct)
            End Sub

            Public ReadOnly Property MaxTradeRunup() As Double
                Get
                    ' The first read of any runup or drawdown property loads all sixteen, so later
                    ' reads of the others are table lookups only.
                    If Not Values.Contains(ResultValue.MaxTradeRunup) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.MaxTradeRunup))
                End Get
            End Property

            Public ReadOnly Property MaxTradeRunupPct() As Double
                Get
                    If Not Values.Contains(ResultValue.MaxTradeRunupPct) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.MaxTradeRunupPct))
                End Get
            End Property

            Public ReadOnly Property MaxTradeRunupDate() As DateTime
                Get
                    If Not Values.Contains(ResultValue.MaxTradeRunupDate) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    ' CDate converts the stored MaxDate object to a DateTime on each read.
                    Return CDate(Values(ResultValue.MaxTradeRunupDate))
                End Get
            End Property

            Public ReadOnly Property MaxTradeRunupPctDate() As DateTime
                Get
                    If Not Values.Contains(ResultValue.MaxTradeRunupPctDate) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDate(Values(ResultValue.MaxTradeRunupPctDate))
                End Get
            End Property

            Public ReadOnly Property AverageTradeRunup() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageTradeRunup) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.AverageTradeRunup))
                End Get
            End Property

            Public ReadOnly Property AverageTradeRunupPct() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageTradeRunupPct) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.AverageTradeRunupPct))
                End Get
            End Property

            Public ReadOnly Property StdDevTradeRunup() As Double
                Get
                    If Not Values.Contains(ResultValue.StdDevTradeRunup) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.StdDevTradeRunup))
                End Get
            End Property

            Public ReadOnly Property StdDevTradeRunupPct() As Double
                Get
                    If Not Values.Contains(ResultValue.StdDevTradeRunupPct) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.StdDevTradeRunupPct))
                End Get
            End Property

            Public ReadOnly Property MaxTradeDrawdown() As Double
                Get
                    If Not Values.Contains(ResultValue.MaxTradeDrawdown) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.MaxTradeDrawdown))
                End Get
            End Property

            Public ReadOnly Property MaxTradeDrawdownPct() As Double
                Get
                    If Not Values.Contains(ResultValue.MaxTradeDrawdownPct) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.MaxTradeDrawdownPct))
                End Get
            End Property

            Public ReadOnly Property MaxTradeDrawdownDate() As DateTime
                Get
                    If Not Values.Contains(ResultValue.MaxTradeDrawdownDate) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDate(Values(ResultValue.MaxTradeDrawdownDate))
                End Get
            End Property

            Public ReadOnly Property MaxTradeDrawdownPctDate() As DateTime
                Get
                    If Not Values.Contains(ResultValue.MaxTradeDrawdownPctDate) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDate(Values(ResultValue.MaxTradeDrawdownPctDate))
                End Get
            End Property

            Public ReadOnly Property AverageTradeDrawdown() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageTradeDrawdown) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.AverageTradeDrawdown))
                End Get
            End Property

            Public ReadOnly Property AverageTradeDrawdownPct() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageTradeDrawdownPct) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.AverageTradeDrawdownPct))
                End Get
            End Property

            Public ReadOnly Property StdDevTradeDrawdown() As Double
                Get
                    If Not Values.Contains(ResultValue.StdDevTradeDrawdown) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.StdDevTradeDrawdown))
                End Get
            End Property

            Public ReadOnly Property StdDevTradeDrawdownPct() As Double
                Get
                    If Not Values.Contains(ResultValue.StdDevTradeDrawdownPct) Then
                        LoadTradeRunupsDrawdowns()
                    End If
                    Return CDbl(Values(ResultValue.StdDevTradeDrawdownPct))
                End Get
            End Property

            Public ReadOnly Property AvgTotalEfficiency() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageTotalEfficiency) Then
                        ' Each efficiency average and standard deviation has its own Calc call and
                        ' key, unlike the runup and drawdown figures, which load as a group.
                        Values.Add(ResultValue.AverageTotalEfficiency, Trades.CalcAverageTotalEfficiency(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.AverageTotalEfficiency))
                End Get
            End Property

            Public ReadOnly Property AvgEntryEfficiency() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageEntryEfficiency) Then
                        Values.Add(ResultValue.AverageEntryEfficiency, Trades.CalcAverageEntryEfficiency(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.AverageEntryEfficiency))
                End Get
            End Property

            Public ReadOnly Property AvgExitEfficiency() As Double
                Get
                    If Not Values.Contains(ResultValue.AverageExitEfficiency) Then
                        Values.Add(ResultValue.AverageExitEfficiency, Trades.CalcAverageExitEfficiency(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.AverageExitEfficiency))
                End Get
            End Property

            Public ReadOnly Property StdDevTotalEfficiency() As Double
                Get
                    If Not Values.Contains(ResultValue.StdDevTotalEfficiency) Then
                        Values.Add(ResultValue.StdDevTotalEfficiency, Trades.CalcStdDevTotalEfficiency(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.StdDevTotalEfficiency))
                End Get
            End Property

            Public ReadOnly Property StdDevEntryEfficiency() As Double
                Get
                    If Not Values.Contains(ResultValue.StdDevEntryEfficiency) Then
                        Values.Add(ResultValue.StdDevEntryEfficiency, Trades.CalcStdDevEntryEfficiency(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.StdDevEntryEfficiency))
                End Get
            End Property

            Public ReadOnly Property StdDevExitEfficiency() As Double
                Get
                    If Not Values.Contains(ResultValue.StdDevExitEfficiency) Then
                        Values.Add(ResultValue.StdDevExitEfficiency, Trades.CalcStdDevExitEfficiency(InstrumentId))
                    End If
                    Return CDbl(Values(ResultValue.StdDevExitEfficiency))
                End Get
            End Property

            Public Sub New(ByVal reportGen As ReportGenerator, ByVal instrumentId As Integer)
                ReportCalc = reportGen
                ' Me is needed because the parameter has the same name as the field and would
                ' otherwise shadow it.
                Me.InstrumentId = instrumentId
                ' Trades is read from reportGen only once, here; a later replacement of the
                ' generator's Trades does not reach this object, whose calculations keep using the
                ' ReportTrades captured now.
                Me.Trades = ReportCalc.Trades
            End Sub
        End Class
    End Class
End Class
