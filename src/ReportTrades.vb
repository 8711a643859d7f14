' Wraps a trades DataTable and an optional positions DataTable, and computes summary statistics
' over the trades: net and gross profit, win and loss counts, streaks, averages, standard
' deviations, efficiencies, and per-trade runup and drawdown figures. TradeFromRow turns rows into
' Trade objects. The indexer does this for all rows at once on first access and caches the array;
' the enumerator does it one row at a time. Most statistics ask TradeIndicesToCount for the row
' indices matching a win/lose filter, an instrument and whether entry rows count. That method
' caches each index list under a string key for the life of the object. Open-position figures read
' the positions table directly instead of trade rows.
Imports pmResources.Properties.Resources

Public Class ReportTrades
	Inherits DataTableCollection
	'Trade table definitions
	Public Const TABLE_TRADES As String = "Trades"

	''' <summary>
	''' Column names of the trades table; TradeFromRow looks cells up through these, so changing a
	''' value here changes which column is read.
	''' </summary>
	Public Const TRD_DATE As String = "TradeDate"
	Public Const TRD_TIME As String = "TradeTime"
	Public Const TRD_SIGNALDATE As String = "SignalDate"
	Public Const TRD_TRADENUM As String = "TradeNumber"
	Public Const TRD_SYMBOL As String = "Symbol"
	Public Const TRD_INSTCAT As String = "InstrumentCategory"
	Public Const TRD_ASSETCLASS As String = "AssetClass"
	Public Const TRD_TYPE As String = "Type"
	Public Const TRD_PRICE As String = "Price"
	Public Const TRD_QUANTITY As String = "Quantity"
	Public Const TRD_COMMISSION As String = "Commissions"
	Public Const TRD_PROFIT As String = "Profit"
	Public Const TRD_PCTPRFT As String = "PctProfit"
	Public Const TRD_BARS As String = "Bars"
	Public Const TRD_ID As String = "TradeID"
	Public Const TRD_NONZERO_ID As String = "Non-ZeroID"
	Public Const TRD_STRATEGY As String = "Strategy"
	Public Const TRD_SUBSTRATEGY As String = "SubStrategy"
	Public Const TRD_WL As String = "WL"
	Public Const TRD_EFFICIENCY As String = "Efficiency"
	Public Const TRD_EXITEFFICIENCY As String = "ExitEfficiency"
	Public Const TRD_ENTRYEFFICIENCY As String = "EntryEfficiency"
	Public Const TRD_DRAWDOWN As String = "Drawdown"
	Public Const TRD_DRAWDOWNDATE As String = "DrawdownDate"
	Public Const TRD_DRAWDOWNPCT As String = "DrawdownPct"
	Public Const TRD_DRAWDOWNPCTDATE As String = "DrawdownPctDate"
	Public Const TRD_RUNUP As String = "Runup"
	Public Const TRD_RUNUPDATE As String = "RunupDate"
	Public Const TRD_RUNUPPCT As String = "RunupPct"
	Public Const TRD_RUNUPPCTDATE As String = "RunupPctDate"
	Public Const TRD_HIGHPRICE As String = "HighPrice"
	Public Const TRD_LOWPRICE As String = "LowPrice"
	Public Const TRD_OPENPRICE As String = "OpenPrice"
	Public Const TRD_INSTID As String = "InstrumentID"
	Public Const TRD_TIMEINTRADE As String = "TimeInTrade"
	Public Const TRD_MONEYMANAGEMENT As String = "MoneyManagementInfo"
	Public Const TRD_CONSTRAINT As String = "ConstraintInfo"
	Public Const TRD_MONEYMANAGEMENTTYPE As String = "MoneyManagementStrategy"
	Public Const TRD_ROLLAMOUNT As String = "RollAmount"
	Public Const TRD_TRADESORTORDER As String = "TradeSortOrder"

	''' <summary>
	''' Positions table given to the constructor; only the open-position methods read it, and each
	''' returns 0 when it is Nothing or has no rows.
	''' </summary>
	Private positionTable As DataTable
	''' <summary>
	''' Filled lazily by the indexer with one Trade per row; once built it is not rebuilt, so rows
	''' added or changed afterward are not seen through the indexer.
	''' </summary>
	Private mTrades As Trade() = Nothing

	''' <summary>
	''' Cache of matching row indices keyed by MakeTradeIndicesHash; created on first use by
	''' TradeIndicesToCount and never cleared, so each list reflects the rows as they were when its
	''' key was first computed.
	''' </summary>
	Private tradeIndicesHash As Dictionary(Of String, List(Of Integer))

	''' <summary>
	''' The trades table goes to the base collection, and the indexer and enumerator read it back
	''' through table; the positions table may be Nothing.
	''' </summary>
	Public Sub New(ByVal TradesTable As DataTable, ByVal posTable As DataTable)
		MyBase.New(TradesTable)
		positionTable = posTable
	End Sub

#Region "Methods"
	''' <summary>
	''' On the first call converts every row to a Trade, checking once whether the money-management
	''' column exists, and stores them in mTrades; later calls only index the array. An empty table
	''' gives a zero-length array, and an index outside 0 to row count minus 1 throws from the array
	''' access.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal i As Integer) As Trade
		Get
			If mTrades Is Nothing Then
				ReDim mTrades(Me.table.Rows.Count - 1)
				Dim bHasMoneyManagementCol As Boolean = table.Columns.Contains(TRD_MONEYMANAGEMENT)
				For j As Integer = 0 To Me.table.Rows.Count - 1
					mTrades(j) = TradeFromRow(table.Rows(j), bHasMoneyManagementCol)
				Next
			End If
			Return mTrades(i)
		End Get
	End Property
	''' <summary>
	''' Builds a Trade from one row, choosing the constructor by the parsed type. Exit rows read
	''' profit, commission, time, bars, efficiencies, runup, drawdown and the price-range fields
	''' into the full constructor. Entry rows read only price, quantity and the optional
	''' money-management text, so their exit figures stay at zero, Nothing or Date.MinValue. The Try
	''' only rethrows, so any read error reaches the caller unchanged.
	''' </summary>
	Private Shared Function TradeFromRow(ByVal dr As DataRow, ByVal bMMIncluded As Boolean) As Trade
		Dim rTrade As Trade = Nothing

		Try
			' Fields shared by both kinds of row are read first; a type string ParseTradeType does
			' not recognise yields LongEntry, so such a row takes the entry branch.
			Dim typ As Trade.TradeType = ParseTradeType(GetDBString(dr, TRD_TYPE))
			Dim instid As Integer = GetDBInteger(dr, TRD_INSTID)
			Dim trdDate As Date = GetDBDate(dr, TRD_DATE)
			Dim signalDate As Date = GetDBDate(dr, TRD_SIGNALDATE)
			Dim trdNum As Integer = GetDBInteger(dr, TRD_TRADENUM)
			Dim instName As String = GetDBString(dr, TRD_SYMBOL)
			Dim instCatg As Integer = GetDBInteger(dr, TRD_INSTCAT)
			Dim assetCls As Integer = GetDBInteger(dr, TRD_ASSETCLASS)

			' Only the two exit kinds carry profit and trade-quality figures, so this test decides
			' how many columns the row must have.
			If typ = Trade.TradeType.LongExit OrElse typ = Trade.TradeType.ShortExit Then
				' exit trade
				Dim comm As Double = GetDBDouble(dr, TRD_COMMISSION)
				Dim profit As Double = GetDBDouble(dr, TRD_PROFIT)
				Dim pctProf As Double = GetDBDouble(dr, TRD_PCTPRFT)
				Dim tmIn As TimeSpan = GetDBTimeSpan(dr, TRD_TIMEINTRADE)
				Dim bars As Integer = GetDBInteger(dr, TRD_BARS)
				Dim efficiency As Double = GetDBDouble(dr, TRD_EFFICIENCY)
				Dim entryEfficiency As Double = GetDBDouble(dr, TRD_ENTRYEFFICIENCY)
				Dim exitEfficiency As Double = GetDBDouble(dr, TRD_EXITEFFICIENCY)
				Dim drawdown As Double = GetDBDouble(dr, TRD_DRAWDOWN)
				Dim drawdownDate As Date = GetDBDate(dr, TRD_DRAWDOWNDATE)
				Dim drawdownPct As Double = GetDBDouble(dr, TRD_DRAWDOWNPCT)
				Dim drawdownPctDate As Date = GetDBDate(dr, TRD_DRAWDOWNPCTDATE)
				Dim runup As Double = GetDBDouble(dr, TRD_RUNUP)
				Dim runupDate As Date = GetDBDate(dr, TRD_RUNUPDATE)
				Dim runupPct As Double = GetDBDouble(dr, TRD_RUNUPPCT)
				Dim runupPctDate As Date = GetDBDate(dr, TRD_RUNUPPCTDATE)
				Dim price As Double = GetDBDouble(dr, TRD_PRICE)
				' The money-management column is optional; when the table lacks it mminfo stays
				' Nothing rather than a missing column being looked up.
				Dim mminfo As String = Nothing
				If bMMIncluded Then mminfo = GetDBString(dr, TRD_MONEYMANAGEMENT)
				Dim qty As Double = GetDBDouble(dr, TRD_QUANTITY)
				Dim strategy As String = GetDBString(dr, TRD_STRATEGY)
				Dim subStrategy As String = GetDBString(dr, TRD_SUBSTRATEGY)
				Dim wl As String = GetDBString(dr, TRD_WL)
				Dim highPrice As Double = GetDBDouble(dr, TRD_HIGHPRICE)
				Dim lowPrice As Double = GetDBDouble(dr, TRD_LOWPRICE)
				Dim openPrice As Double = GetDBDouble(dr, TRD_OPENPRICE)

				rTrade = New Trade(instid, instCatg, assetCls, trdNum, trdDate, signalDate, typ, profit, pctProf, comm, tmIn, bars, runup, runupPct, runupDate, runupPctDate, drawdown, drawdownPct, drawdownDate, drawdownPctDate, efficiency, entryEfficiency, exitEfficiency, mminfo, price, qty, instName, strategy, subStrategy, wl, highPrice, lowPrice, openPrice)
			Else
				' entry trade
				Dim price As Double = GetDBDouble(dr, TRD_PRICE)
				Dim mminfo As String = Nothing
				If bMMIncluded Then mminfo = GetDBString(dr, TRD_MONEYMANAGEMENT)
				Dim qty As Double = GetDBDouble(dr, TRD_QUANTITY)

				rTrade = New Trade(instid, instCatg, assetCls, trdNum, trdDate, signalDate, typ, price, mminfo, qty, instName)
			End If
		Catch ex As Exception
			Throw
		End Try
		Return rTrade
	End Function
	''' <summary>
	''' Accepts either the fixed English label or the matching display-string resource for each of
	''' the four kinds. There is no Case Else, so any other text returns the enum default,
	''' LongEntry.
	''' </summary>
	Private Shared Function ParseTradeType(ByVal typStr As String) As Trade.TradeType
		Dim typ As Trade.TradeType

		Select Case typStr
			Case "Long Entry", DISPLAY_TRADE_TYPE_LONG_ENTRY : typ = Trade.TradeType.LongEntry
			Case "Long Exit", DISPLAY_TRADE_TYPE_LONG_EXIT : typ = Trade.TradeType.LongExit
			Case "Short Entry", DISPLAY_TRADE_TYPE_SHORT_ENTRY : typ = Trade.TradeType.ShortEntry
			Case "Short Exit", DISPLAY_TRADE_TYPE_SHORT_EXIT : typ = Trade.TradeType.ShortExit
		End Select
		Return typ
	End Function
#End Region

#Region "TradeTableEnumerator"

	''' <summary>
	''' Enumerator returned by GetEnumerator; it builds a new Trade from each row as it is visited,
	''' so For Each neither uses nor fills the indexer's cached array.
	''' </summary>
	Private Class TradeTableEnumerator
		Inherits TableEnumerator
		Public Sub New(ByVal trdTable As DataTable)
			MyBase.New(trdTable)
		End Sub
		''' <summary>
		''' The money-management column check is repeated for each row because rows are converted
		''' one at a time here.
		''' </summary>
		Protected Overrides Function ObjectFromRow(ByVal dr As DataRow) As Object
			Dim bHasMoneyManagementCol As Boolean = dr.Table.Columns.Contains(TRD_MONEYMANAGEMENT)
			Return TradeFromRow(dr, bHasMoneyManagementCol)
		End Function
	End Class
#End Region

	''' <summary>
	''' Filter for TradeIndicesToCount: Win selects Profit &gt;= 0, so a zero-profit trade counts as
	''' a win, and Lose selects Profit &lt; 0.
	''' </summary>
	Public Enum TradeTypeWinLose
		All
		Win
		Lose
	End Enum

	''' <summary>
	''' Overrides the base enumeration so For Each yields Trade objects instead of raw rows.
	''' </summary>
	Public Overrides Function GetEnumerator() As IEnumerator
		Return New TradeTableEnumerator(table)
	End Function

	''' <summary>
	''' Returns this same object, so Trades(i) and Me(i) go through the same indexer and cached
	''' array.
	''' </summary>
	Public ReadOnly Property Trades() As ReportTrades
		Get
			Return Me
		End Get
	End Property

#Region "Calculated Values"

	''' <summary>
	''' Sums Profit over trades whose profit lies within three standard deviations of the given
	''' mean, bounds included. It walks every index up to Count directly instead of using a
	''' TradeIndicesToCount list, so entry rows are visited too; their Profit is zero, so they add
	''' nothing. An InstrumentId of zero or less means all instruments. Example: mean 100 and stdDev
	''' 50 give bounds -50 and 250, so profits of 300 and -80 are left out.
	''' </summary>
	Public Function CalcSelectNetProfit(ByVal stdDev As Double, ByVal meanTrade As Double, Optional ByVal InstrumentId As Integer = -1) As Double
		Dim lo As Double = meanTrade - 3 * stdDev
		Dim hi As Double = meanTrade + 3 * stdDev
		Dim netprof As Double = 0
		For i As Integer = 0 To Me.Count - 1
			If InstrumentId <= 0 OrElse Me(i).InstrumentID = InstrumentId Then
				Dim prof As Double = Me(i).Profit
				If prof >= lo And prof <= hi Then netprof += prof
			End If
		Next
		Return netprof
	End Function

	''' <summary>
	''' Adds the absolute quantity of each exit row; entries are excluded because includeOpens is
	''' False. Quantities of -3 and 2 total 5.
	''' </summary>
	Public Function CalcTotalUnitsTraded(Optional ByVal InstrumentID As Integer = -1) As Double
		Dim netqty As Double = 0D
		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentID, False)
			Dim trd As Trade = Me(i)
			netqty += Math.Abs(trd.Quantity)
		Next
		Return netqty
	End Function

	''' <summary>
	''' Mean profit over exit rows, returning 0 when none match instead of dividing by zero.
	''' Example: profits 100, -40 and 0 give 60 / 3 = 20.
	''' </summary>
	Public Function CalcAverageTrade(Optional ByVal InstrumentId As Integer = -1) As Double
		Dim netProfit As Double = 0D
		Dim Count As Integer = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			Dim trd As Trade = Me(i)

			netProfit += trd.Profit
			Count += 1
		Next

		If Count = 0 Then
			Return 0D
		Else
			Return (netProfit / Count)
		End If
	End Function

	''' <summary>
	''' Passes includeOpens True, so entry rows are visited as well. Their commission is zero
	''' because TradeFromRow reads Commissions only for exits, so the total equals that of the
	''' matching exit rows in the given asset class.
	''' </summary>
	Public Function CalcCommissionByAssetClass(ByVal assetCls As Integer, Optional ByVal InstrumentId As Integer = -1) As Double
		Dim dblCommission As Double = 0
		For Each tradeID As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId, True)
			Dim trd As Trade = Me(tradeID)
			If trd.AssetClass = assetCls Then dblCommission += trd.Commissions
		Next
		Return dblCommission
	End Function

	''' <summary>
	''' Same walk as CalcCommissionByAssetClass without the asset-class test.
	''' </summary>
	Public Function CalcCommission(Optional ByVal InstrumentId As Integer = -1) As Double
		Dim dblCommission As Double = 0
		For Each tradeID As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId, True)
			Dim trd As Trade = Me(tradeID)
			dblCommission += trd.Commissions
		Next
		Return dblCommission
	End Function

	''' <summary>
	''' Reads the positions table rather than trades and sums the open amount of rows flagged open,
	''' but only when that amount is positive. Here only a negative InstrumentId means all
	''' instruments, so 0 matches rows whose instrument ID is 0. The ID and amount cells are
	''' converted implicitly to Integer and Double.
	''' </summary>
	Public Function CalcOpenPosGrossProfit(Optional ByVal InstrumentId As Integer = -1) As Double
		If positionTable Is Nothing OrElse positionTable.Rows.Count = 0 Then Return 0.0
		Dim dblOpenPosProfit As Double = 0.0
		For Each dr As DataRow In positionTable.Rows
			Dim instID As Integer = dr(TRD_INSTID)
			If InstrumentId < 0 OrElse InstrumentId = instID Then
				If CBool(dr(ReportEquityBased.POS_ISOPEN)) Then
					Dim profit As Double = dr(ReportEquityBased.POS_OPENAMT)
					If profit > 0 Then dblOpenPosProfit += profit
				End If
			End If
		Next
		Return dblOpenPosProfit
	End Function

	''' <summary>
	''' Counterpart of CalcOpenPosGrossProfit that keeps only negative open amounts, so the result
	''' is zero or below; open amounts 50, -20 and -5 give -25.
	''' </summary>
	Public Function CalcOpenPosGrossLoss(Optional ByVal InstrumentId As Integer = -1) As Double
		If positionTable Is Nothing OrElse positionTable.Rows.Count = 0 Then Return 0.0
		Dim dblOpenPosLoss As Double = 0.0
		For Each dr As DataRow In positionTable.Rows
			Dim instID As Integer = dr(TRD_INSTID)
			If InstrumentId < 0 OrElse InstrumentId = instID Then
				If CBool(dr(ReportEquityBased.POS_ISOPEN)) Then
					Dim profit As Double = dr(ReportEquityBased.POS_OPENAMT)
					If profit < 0 Then dblOpenPosLoss += profit
				End If
			End If
		Next
		Return dblOpenPosLoss
	End Function

	''' <summary>
	''' Net open amount over open rows, equal to CalcOpenPosGrossProfit plus CalcOpenPosGrossLoss
	''' for the same InstrumentId; open amounts 50, -20 and -5 give 25.
	''' </summary>
	Public Function CalcOpenPosProfit(Optional ByVal InstrumentId As Integer = -1) As Double
		If positionTable Is Nothing OrElse positionTable.Rows.Count = 0 Then Return 0.0
		Dim dblOpenPosProfit As Double = 0.0
		For Each dr As DataRow In positionTable.Rows
			Dim instID As Integer = dr(TRD_INSTID)
			If InstrumentId < 0 OrElse InstrumentId = instID Then
				If CBool(dr(ReportEquityBased.POS_ISOPEN)) Then dblOpenPosProfit += CDbl(dr(ReportEquityBased.POS_OPENAMT))
			End If
		Next
		Return dblOpenPosProfit
	End Function

	''' <summary>
	''' Mean BarsInTrade over exit rows matching tradeTyp; bars are summed into a Double so the
	''' average keeps its fraction, e.g. 3 and 4 give 3.5.
	''' </summary>
	Public Function CalcAverageTradeBars(Optional ByVal InstrumentId As Integer = -1, Optional ByVal tradeTyp As TradeTypeWinLose = TradeTypeWinLose.All) As Double
		Dim netBars As Double = 0D
		Dim Count As Integer = 0

		For Each i As Integer In TradeIndicesToCount(tradeTyp, InstrumentId)
			Dim trd As Trade = Me(i)

			netBars += trd.BarsInTrade
			Count += 1
		Next

		If Count = 0 Then
			Return 0D
		Else
			Return (netBars / Count)
		End If
	End Function

	''' <summary>
	''' Averages by dividing total ticks by the count, with CLng rounding the quotient to whole
	''' ticks. With no matches, or if that step throws, a zero TimeSpan is returned.
	''' </summary>
	Public Function CalcAverageTradeTime(Optional ByVal InstrumentID As Integer = -1, Optional ByVal tradeTyp As TradeTypeWinLose = TradeTypeWinLose.All) As TimeSpan
		Dim Count As Integer = 0
		Dim totTime As New TimeSpan(0)

		' Like the average bars, this one honours tradeTyp, so wins or losses can be averaged
		' alone.
		For Each i As Integer In TradeIndicesToCount(tradeTyp, InstrumentID)
			Dim trd As Trade = Me(i)
			totTime = totTime.Add(trd.TimeInTrade)
			Count += 1
		Next

		Dim ats As New TimeSpan(0)

		Try
			If Count > 0 Then ats = New TimeSpan(CLng(totTime.Ticks / Count))
		Catch ex As Exception
		End Try
		Return ats
	End Function

	''' <summary>
	''' Mean PercentProfit over exit rows, or 0 when none match.
	''' </summary>
	Public Function CalcAverageTradePercent(Optional ByVal InstrumentId As Integer = -1) As Double
		Dim netPctProfit As Double = 0D
		Dim Count As Integer = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			Dim trd As Trade = Me(i)

			netPctProfit += trd.PercentProfit
			Count += 1
		Next

		If Count = 0 Then
			Return 0D
		Else
			Return (netPctProfit / Count)
		End If
	End Function

	' Maximum consecutive losers
	Public Function CalcMaxConsecutiveLosers(Optional ByVal InstrumentId As Integer = -1) As Integer
		' Tracks runs of losing trades in index order. When a non-loser ends a run, its length is
		' added as a key to the sorted list, and the last key, the largest, is returned. Example:
		' profits -1, -2, 5, -4 record runs of 2 and 1, giving 2. With no trades the only key is
		' 0, so 0 is returned.
		Dim MaxLosses As New SortedList
		Dim NumLosses As Integer = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			If Trades(i).Profit < 0 Then
				NumLosses += 1
			Else
				' Only lengths not already present are added, since a SortedList rejects duplicate
				' keys.
				If Not MaxLosses.Contains(NumLosses) Then MaxLosses.Add(NumLosses, NumLosses)
				NumLosses = 0
			End If
		Next
		' The run still open when the loop ends is recorded here, so a series ending in losers
		' still counts its last streak.
		If Not MaxLosses.Contains(NumLosses) Then MaxLosses.Add(NumLosses, NumLosses)

		If MaxLosses.Count = 0 Then
			Return 0
		Else
			Return CInt(MaxLosses.GetByIndex(MaxLosses.Count - 1))
		End If
	End Function

	' Maximum consecutive winners
	Public Function CalcMaxConsecutiveWinners(Optional ByVal InstrumentId As Integer = -1) As Integer
		' Same run counting for winners, where a profit of zero extends a winning run; profits 0,
		' 10, -3, 7 record runs of 2 and 1, giving 2.
		Dim MaxWins As New SortedList
		Dim NumWins As Integer = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			If Trades(i).Profit >= 0 Then
				NumWins += 1
			Else
				If Not MaxWins.Contains(NumWins) Then MaxWins.Add(NumWins, NumWins)
				NumWins = 0
			End If
		Next
		If Not MaxWins.Contains(NumWins) Then MaxWins.Add(NumWins, NumWins)

		If MaxWins.Count = 0 Then
			Return 0
		Else
			Return CInt(MaxWins.GetByIndex(MaxWins.Count - 1))
		End If
	End Function

	' Number of losing trades
	Public Function CalcNumLosingTrades(Optional ByVal InstrumentId As Integer = -1) As Double
		' Count of exit rows with negative profit, returned as a Double holding a whole number.
		Return TradeIndicesToCount(TradeTypeWinLose.Lose, InstrumentId).Count
	End Function

	' Max loss
	Public Function CalcMaxLoss(Optional ByVal InstrumentId As Integer = -1) As Double
		' Smallest, most negative, Profit among losing exit rows; Double.MaxValue marks no data,
		' so with no losers 0 is returned. Losses of -30 and -120 give -120.
		Dim MaxLoss As Double = Double.MaxValue

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.Lose, InstrumentId)
			Dim trd As Trade = Trades(i)
			If trd.Profit < MaxLoss Then MaxLoss = trd.Profit
		Next

		If MaxLoss = Double.MaxValue Then
			Return 0D
		Else
			Return MaxLoss
		End If
	End Function

	' Max loss Pct
	Public Function CalcMaxLossPct(Optional ByVal InstrumentId As Integer = -1) As Double
		' Same search as CalcMaxLoss over PercentProfit; the rows are still chosen by Profit < 0,
		' not by their percent value.
		Dim MaxLoss As Double = Double.MaxValue

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.Lose, InstrumentId)
			Dim trd As Trade = Trades(i)
			If trd.PercentProfit < MaxLoss Then MaxLoss = trd.PercentProfit
		Next

		If MaxLoss = Double.MaxValue Then
			Return 0D
		Else
			Return MaxLoss
		End If
	End Function

	' Max win
	Public Function CalcMaxWin(Optional ByVal InstrumentId As Integer = -1) As Double
		' Largest Profit among exit rows with Profit >= 0; Double.MinValue marks no data and
		' returns 0, and a set of only zero-profit winners also gives 0.
		Dim MaxWin As Double = Double.MinValue

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.Win, InstrumentId)
			Dim trd As Trade = Trades(i)
			If trd.Profit > MaxWin Then MaxWin = trd.Profit
		Next

		If MaxWin = Double.MinValue Then
			Return 0D
		Else
			Return MaxWin
		End If
	End Function

	' Max win Pct
	Public Function CalcMaxWinPct(Optional ByVal InstrumentId As Integer = -1) As Double
		' Percent counterpart of CalcMaxWin, with rows still chosen by Profit >= 0.
		Dim MaxWin As Double = Double.MinValue

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.Win, InstrumentId)
			Dim trd As Trade = Trades(i)
			If trd.PercentProfit > MaxWin Then MaxWin = trd.PercentProfit
		Next

		If MaxWin = Double.MinValue Then
			Return 0D
		Else
			Return MaxWin
		End If
	End Function

	' Net profit
	Public Function CalcNetProfit(Optional ByVal InstrumentId As Integer = -1) As Double
		' Sum of Profit over exit rows; entries are excluded by the default includeOpens False.
		Dim netProfit As Double = 0D
		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			Dim trd As Trade = Trades(i)
			netProfit += trd.Profit
		Next

		Return netProfit
	End Function

	' Profit factor
	Public Function CalcProfitFactor(Optional ByVal InstrumentId As Integer = -1) As Double
		' Ratio of gross profit to gross loss; CalcGrossLoss is negative, so Math.Abs gives a
		' positive result. Example: 300 and -150 give 2. A zero loss returns 0 instead of
		' dividing.
		Dim totLoss As Double = CalcGrossLoss(InstrumentId)
		If totLoss = 0D Then Return 0D
		Return Math.Abs(CalcGrossProfit(InstrumentId) / totLoss)
	End Function

	' Gross loss
	Public Function CalcGrossLoss(Optional ByVal InstrumentId As Integer = -1) As Double
		' Sum of negative profits, so the result is zero or below and serves as the divisor in
		' CalcProfitFactor.
		Dim totLoss As Double = 0
		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.Lose, InstrumentId)
			Dim trd As Trade = Trades(i)
			totLoss += trd.Profit
		Next
		Return totLoss
	End Function

	' Gross profit
	Public Function CalcGrossProfit(Optional ByVal InstrumentId As Integer = -1) As Double
		' Sum of profits >= 0 over exit rows, the numerator in CalcProfitFactor.
		Dim totProf As Double = 0
		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.Win, InstrumentId)
			Dim trd As Trade = Me(i)
			totProf += trd.Profit
		Next
		Return totProf
	End Function

	' Number of trades
	Public Function CalcNumTrades(Optional ByVal InstrumentId As Integer = -1) As Integer
		' Count of exit rows for the instrument, taken from the cached index list, which is built
		' on the first such call.
		Return TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId).Count
	End Function

	' Number of winning trades
	Public Function CalcNumWinningTrades(Optional ByVal InstrumentId As Integer = -1) As Integer
		' Count of exit rows with Profit >= 0, so zero-profit trades are included.
		Return TradeIndicesToCount(TradeTypeWinLose.Win, InstrumentId).Count
	End Function

	' Standard deviation
	Public Function CalcStdDev(ByVal typ As TradeTypeWinLose, Optional ByVal instid As Integer = -1) As Double
		' Collects the matching profits into a Double array and hands them, with True, to
		' ReportGenerator.StdDev, which does the calculation.
		If Trades Is Nothing Then Throw New Exception("Results not initialized with trades object")

		Dim netProfits As ArrayList = New ArrayList()
		For Each i As Integer In TradeIndicesToCount(typ, instid)
			netProfits.Add(Trades(i).Profit)
		Next

		Return (ReportGenerator.StdDev(CType(netProfits.ToArray(GetType(Double)), Double()), True))
	End Function

	' Standard deviation Pct
	Public Function CalcStdDevPct(ByVal typ As TradeTypeWinLose, _
					   Optional ByVal instid As Integer = -1) As Double
		' Population standard deviation of PercentProfit in two passes: mean first, then mean
		' squared deviation, divided by Count rather than Count minus 1. Example: 1 and 3 give
		' mean 2, squared deviations 1 and 1, variance 1, result 1. No matching rows returns 0.
		If Trades Is Nothing Then Throw New Exception("Results not initialized with trades object")

		Dim Count As Integer = 0
		Dim ssumPct As Double = 0
		Dim meanPct As Double

		Dim netPctProfits As ArrayList = New ArrayList()
		For Each i As Integer In TradeIndicesToCount(typ, instid)
			ssumPct += Trades(i).PercentProfit
			netPctProfits.Add(Trades(i).PercentProfit)
			Count += 1
		Next
		If Count = 0 Then
			Return 0D
		Else
			meanPct = ssumPct / Count
			ssumPct = 0
			For i As Integer = 0 To Count - 1
				ssumPct += (CDbl(netPctProfits(i)) - meanPct) ^ 2
			Next
			ssumPct = ssumPct / Count
			Return (Math.Sqrt(ssumPct))
		End If
	End Function

	' Standard deviation for efficiency
	Public Function CalcStdDevTotalEfficiency(Optional ByVal InstrumentId As Integer = -1) As Double
		' Population standard deviation of Efficiency over exit rows. NaN and infinite values are
		' skipped in both passes, so the mean and the divisor use the same rows. Example: 0.2, NaN
		' and 0.6 give mean 0.4 over two values and result 0.2.
		Dim Count As Double = 0
		Dim ssumEff As Double = 0
		Dim meanEff As Double = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			Dim eff As Double = Me(i).Efficiency
			If Not Double.IsNaN(eff) AndAlso Not Double.IsInfinity(eff) Then
				ssumEff += eff
				Count += 1
			End If
		Next

		If (Count = 0D) Then
			Return 0D
		Else
			meanEff = ssumEff / Count
			ssumEff = 0D

			For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
				Dim eff As Double = Trades(i).Efficiency
				If Not Double.IsNaN(eff) AndAlso Not Double.IsInfinity(eff) Then
					ssumEff += (eff - meanEff) ^ 2
				End If
			Next

			Return Math.Sqrt(ssumEff / Count)
		End If

	End Function

	' Standard deviation for Entry efficiency
	Public Function CalcStdDevEntryEfficiency(Optional ByVal InstrumentId As Integer = -1) As Double
		' Same two-pass calculation as the total-efficiency version, over EntryEfficiency.
		Dim Count As Double = 0
		Dim ssumEff As Double = 0
		Dim meanEff As Double = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			Dim eff As Double = Me(i).EntryEfficiency
			If Not Double.IsNaN(eff) AndAlso Not Double.IsInfinity(eff) Then
				ssumEff += eff
				Count += 1
			End If
		Next

		If (Count = 0D) Then
			Return 0D
		Else
			meanEff = ssumEff / Count
			ssumEff = 0D

			For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
				Dim eff As Double = Trades(i).EntryEfficiency
				If Not Double.IsNaN(eff) AndAlso Not Double.IsInfinity(eff) Then
					ssumEff += (eff - meanEff) ^ 2
				End If
			Next

			Return Math.Sqrt(ssumEff / Count)
		End If

	End Function

	' Standard deviation for Exit efficiency
	Public Function CalcStdDevExitEfficiency(Optional ByVal InstrumentId As Integer = -1) As Double
		' Same two-pass calculation, over ExitEfficiency.
		Dim Count As Double = 0
		Dim ssumEff As Double = 0
		Dim meanEff As Double = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			Dim eff As Double = Me(i).ExitEfficiency
			If Not Double.IsNaN(eff) AndAlso Not Double.IsInfinity(eff) Then
				ssumEff += eff
				Count += 1
			End If
		Next

		If (Count = 0D) Then
			Return 0D
		Else
			meanEff = ssumEff / Count
			ssumEff = 0D

			For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
				Dim eff As Double = Trades(i).ExitEfficiency
				If Not Double.IsNaN(eff) AndAlso Not Double.IsInfinity(eff) Then
					ssumEff += (eff - meanEff) ^ 2
				End If
			Next

			Return Math.Sqrt(ssumEff / Count)
		End If

	End Function

	' Average efficiency
	Public Function CalcAverageTotalEfficiency(Optional ByVal InstrumentId As Integer = -1) As Double
		' Mean Efficiency over exit rows with a finite value; NaN and infinite values are left out
		' of both sum and count, and 0 is returned when none remain.
		Dim Count As Double = 0
		Dim sumEff As Double = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			Dim eff As Double = Trades(i).Efficiency
			If Not Double.IsNaN(eff) AndAlso Not Double.IsInfinity(eff) Then
				sumEff += eff
				Count += 1
			End If
		Next

		If (Count = 0) Then
			Return 0D
		Else
			Return sumEff / Count
		End If
	End Function

	''' <summary>
	''' Same finite-only mean, over EntryEfficiency.
	''' </summary>
	Public Function CalcAverageEntryEfficiency(Optional ByVal InstrumentId As Integer = -1) As Double
		Dim Count As Double = 0
		Dim sumEff As Double = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			Dim eff As Double = Trades(i).EntryEfficiency
			If Not Double.IsNaN(eff) AndAlso Not Double.IsInfinity(eff) Then
				sumEff += eff
				Count += 1
			End If
		Next

		If (Count = 0) Then
			Return 0D
		Else
			Return sumEff / Count
		End If
	End Function

	''' <summary>
	''' Same finite-only mean, over ExitEfficiency.
	''' </summary>
	Public Function CalcAverageExitEfficiency(Optional ByVal InstrumentId As Integer = -1) As Double
		Dim Count As Double = 0
		Dim sumEff As Double = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, InstrumentId)
			Dim eff As Double = Trades(i).ExitEfficiency
			If Not Double.IsNaN(eff) AndAlso Not Double.IsInfinity(eff) Then
				sumEff += eff
				Count += 1
			End If
		Next

		If (Count = 0) Then
			Return 0D
		Else
			Return sumEff / Count
		End If
	End Function

	''' <summary>
	''' Read-only result holding an extreme value and its date, a mean and a population standard
	''' deviation, in both absolute and percent form. CalcTradeRunups stores the largest runups in
	''' Max and MaxPct, while CalcTradeDrawdowns stores the smallest drawdowns there.
	''' </summary>
	Public Class RunupDrawdownResultRecord

		Dim mMax As Double
		Dim mMaxDate As Date
		Dim mAvg As Double
		Dim mStdDev As Double
		Dim mMaxPct As Double
		Dim mMaxPctDate As Date
		Dim mAvgPct As Double
		Dim mStdDevPct As Double

		Public Sub New(ByVal max As Double, ByVal maxdate As Date, ByVal avg As Double, ByVal stddev As Double, ByVal maxPct As Double, ByVal maxPctDate As Date, ByVal avgPct As Double, ByVal stdDevPct As Double)
			mMax = max
			mMaxDate = maxdate
			mAvg = avg
			mStdDev = stddev
			mMaxPct = maxPct
			mMaxPctDate = maxPctDate
			mAvgPct = avgPct
			mStdDevPct = stdDevPct
		End Sub

		Public ReadOnly Property Max() As Double
			Get
				Max = mMax
			End Get
		End Property

		Public ReadOnly Property MaxDate() As Date
			Get
				MaxDate = mMaxDate
			End Get
		End Property

		Public ReadOnly Property Avg() As Double
			Get
				Avg = mAvg
			End Get
		End Property

		Public ReadOnly Property StdDev() As Double
			Get
				StdDev = mStdDev
			End Get
		End Property

		Public ReadOnly Property MaxPct() As Double
			Get
				MaxPct = mMaxPct
			End Get
		End Property

		Public ReadOnly Property MaxPctDate() As Date
			Get
				MaxPctDate = mMaxPctDate
			End Get
		End Property

		Public ReadOnly Property AvgPct() As Double
			Get
				AvgPct = mAvgPct
			End Get
		End Property
		Public ReadOnly Property StdDevPct() As Double
			Get
				StdDevPct = mStdDevPct
			End Get
		End Property
	End Class
	''' <summary>
	''' First pass sums runups and keeps the largest runup and largest runup percent, each with its
	''' own date, since the two can come from different trades. The second pass gives population
	''' standard deviations. No exit rows returns zeros with Date.MinValue dates. Example: runups 10
	''' and 30 give max 30, mean 20, deviation 10.
	''' </summary>
	Public Function CalcTradeRunups(Optional ByVal instrumentId As Integer = -1) As RunupDrawdownResultRecord
		Dim sumRunup As Double = 0D
		Dim sumRunupPct As Double = 0D
		' Starting at negative infinity lets the first trade with a finite runup set the maximum
		' and its date, even when runups are negative.
		Dim maxRunup As Double = Double.NegativeInfinity
		Dim maxRunupPct As Double = Double.NegativeInfinity
		Dim maxRunupDate As DateTime
		Dim maxRunupPctDate As DateTime
		Dim count As Integer = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, instrumentId)
			Dim trd As Trade = Me(i)

			sumRunup += trd.Runup
			sumRunupPct += trd.RunupPct
			If trd.Runup > maxRunup Then
				maxRunup = trd.Runup
				maxRunupDate = trd.RunupDate
			End If
			If trd.RunupPct > maxRunupPct Then
				maxRunupPct = trd.RunupPct
				maxRunupPctDate = trd.RunupPctDate
			End If
			count += 1
		Next

		If count = 0 Then
			Return New RunupDrawdownResultRecord(0D, Date.MinValue, 0D, 0D, 0D, Date.MinValue, 0D, 0D)
		Else
			Dim avgRunup As Double = sumRunup / count
			Dim avgRunupPct As Double = sumRunupPct / count
			' Std Dev
			sumRunup = 0D
			sumRunupPct = 0D
			For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, instrumentId)
				Dim trd As Trade = Me(i)
				sumRunup += (trd.Runup - avgRunup) ^ 2
				sumRunupPct += (trd.RunupPct - avgRunupPct) ^ 2
			Next
			sumRunup /= count
			sumRunupPct /= count

			Dim stdDev As Double = Math.Sqrt(sumRunup)
			Dim stdDevPct As Double = Math.Sqrt(sumRunupPct)
			Return New RunupDrawdownResultRecord(maxRunup, maxRunupDate, avgRunup, _
					stdDev, maxRunupPct, maxRunupPctDate, avgRunupPct, stdDevPct)
		End If
	End Function

	''' <summary>
	''' Same two-pass scheme as CalcTradeRunups, but keeps the smallest drawdown, tracked down from
	''' positive infinity. Example: drawdowns -5 and -25 give -25 with its date, mean -15 and
	''' deviation 10.
	''' </summary>
	Public Function CalcTradeDrawdowns(Optional ByVal instrumentId As Integer = -1) As RunupDrawdownResultRecord
		Dim sumDrawdown As Double = 0D
		Dim sumDrawdownPct As Double = 0D
		Dim minDrawdown As Double = Double.PositiveInfinity
		Dim minDrawdownPct As Double = Double.PositiveInfinity
		Dim minDrawdownDate As DateTime
		Dim minDrawdownPctDate As DateTime
		Dim count As Integer = 0

		For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, instrumentId)
			Dim trd As Trade = Me(i)

			sumDrawdown += trd.Drawdown
			sumDrawdownPct += trd.DrawdownPct
			If trd.Drawdown < minDrawdown Then
				minDrawdown = trd.Drawdown
				minDrawdownDate = trd.DrawdownDate
			End If
			If trd.DrawdownPct < minDrawdownPct Then
				minDrawdownPct = trd.DrawdownPct
				minDrawdownPctDate = trd.DrawdownPctDate
			End If
			count += 1
		Next

		If count = 0 Then
			Return New RunupDrawdownResultRecord(0D, Date.MinValue, 0D, 0D, 0D, Date.MinValue, 0D, 0D)
		Else
			Dim avgDrawdown As Double = sumDrawdown / count
			Dim avgDrawdownPct As Double = sumDrawdownPct / count
			' Std Dev
			sumDrawdown = 0D
			sumDrawdownPct = 0D
			For Each i As Integer In TradeIndicesToCount(TradeTypeWinLose.All, instrumentId)
				sumDrawdown += (Trades(i).Drawdown - avgDrawdown) ^ 2
				sumDrawdownPct += (Trades(i).DrawdownPct - avgDrawdownPct) ^ 2
			Next
			sumDrawdown /= count
			sumDrawdownPct /= count

			Dim stdDev As Double = Math.Sqrt(sumDrawdown)
			Dim stdDevPct As Double = Math.Sqrt(sumDrawdownPct)
			Return New RunupDrawdownResultRecord(minDrawdown, minDrawdownDate, avgDrawdown, stdDev,
											   minDrawdownPct, minDrawdownPctDate, avgDrawdownPct, stdDevPct)
		End If
	End Function

	''' <summary>
	''' Returns the indices of rows CountThisTrade accepts, in index order, and caches each list
	''' under its key. Callers share the returned list, so altering it would change later results
	''' for the same key. The key holds the raw instid, so -1 and 0 are cached separately although
	''' both select every instrument.
	''' </summary>
	Private Function TradeIndicesToCount(ByVal typ As TradeTypeWinLose,
			Optional ByVal instid As Integer = -1, Optional ByVal includeOpens As Boolean = False) As List(Of Integer)
		' uses the hash to improve performance
		If tradeIndicesHash Is Nothing Then tradeIndicesHash = New Dictionary(Of String, List(Of Integer))
		' A Win filter for instrument 7 with entries excluded gives the key "Win~7~False".
		Dim keyStr As String = MakeTradeIndicesHash(typ, instid, includeOpens)
		Dim li As List(Of Integer) = Nothing
		If tradeIndicesHash.ContainsKey(keyStr) Then
			li = tradeIndicesHash(keyStr)
			If Not li Is Nothing Then Return li
		End If
		li = New List(Of Integer)
		For i As Integer = 0 To Me.Count - 1
			If CountThisTrade(Me(i), typ, instid, includeOpens) Then
				li.Add(i)
			End If
		Next
		tradeIndicesHash.Add(keyStr, li)
		Return li
	End Function

	''' <summary>
	''' Joins the enum name, the instrument ID and the flag with tildes, so each distinct set of
	''' arguments maps to its own key.
	''' </summary>
	Private Function MakeTradeIndicesHash(ByVal typ As TradeTypeWinLose, _
			ByVal instid As Integer, ByVal opens As Boolean) As String
		Return typ.ToString & "~" & instid.ToString & "~" & opens.ToString
	End Function

	''' <summary>
	''' Decides whether one trade passes all filters. Entry rows are rejected unless includeOpens is
	''' set, then a positive instid must match, then the win/lose test on Profit applies. Leaving
	''' through the empty Case Else or the Catch returns False, the default Boolean.
	''' </summary>
	Private Function CountThisTrade(ByVal trd As Trade, ByVal typ As TradeTypeWinLose, _
					Optional ByVal instid As Integer = -1, Optional ByVal includeOpens As Boolean = False) As Boolean
		Try
			' Skip non-exit or open trades
			Dim ttyp As Trade.TradeType
			If Not includeOpens Then
				ttyp = trd.Type
				If ttyp = Trade.TradeType.LongEntry OrElse _
						ttyp = Trade.TradeType.ShortEntry Then Return False
			End If
			' Only a positive instid filters; zero and negative values accept every instrument.
			If instid > 0 And trd.InstrumentID <> instid Then Return False
			Select Case typ
				Case TradeTypeWinLose.All
					Return True
				Case TradeTypeWinLose.Win
					Return trd.Profit >= 0
				Case TradeTypeWinLose.Lose
					Return trd.Profit < 0
				Case Else
			End Select
		Catch ex As Exception
		End Try
	End Function

#End Region '"Calculated Values"


	''' <summary>
	''' One trades-table row as a read-only object: entry rows fill only identity, dates, type,
	''' price, quantity, symbol and money-management text, while exit rows fill every field.
	''' </summary>
	Public Class Trade
		''' <summary>
		''' Declaration order fixes the values LongEntry 0, ShortEntry 1, LongExit 2 and ShortExit
		''' 3; LongEntry is also the value ParseTradeType returns for text it does not recognise.
		''' </summary>
		Public Enum TradeType As Integer
			LongEntry
			ShortEntry
			LongExit
			ShortExit
		End Enum
		''' <summary>
		''' Starts at 1, so TradeExit is 2 and TradeOpen is 3.
		''' </summary>
		Public Enum TradeSortOrder As Integer
			TradeEntry = 1
			TradeExit
			TradeOpen
		End Enum

		''' <summary>
		''' Backing fields for the read-only properties; any field the chosen constructor does not
		''' set stays at zero, Nothing or Date.MinValue.
		''' </summary>
		Private mInstrumentID As Integer
		Private mInstrumentCategory As Integer
		Private mAssetClass As Integer
		Private mTradeNumber As Integer
		Private mDate As DateTime
		Private mSignalDate As DateTime
		Private mProfit As Double
		Private mPercentProfit As Double
		Private mCommisions As Double
		Private mTimeInTrade As TimeSpan
		Private mBarsInTrade As Integer
		Private mRunup As Double
		Private mRunupPct As Double
		Private mRunupDate As Date
		Private mRunupPctDate As Date
		Private mDrawdown As Double
		Private mDrawdownPct As Double
		Private mDrawdownDate As Date
		Private mDrawdownPctDate As Date
		Private mEfficiency As Double
		Private mEntryEfficiency As Double
		Private mExitEfficiency As Double
		Private mType As TradeType
		Private mMoneyMgmtInfo As String
		Private mPrice As Double
		Private mQuantity As Double
		Private mSymbol As String
		Private mStrategy As String
		Private mSubStrategy As String
		Private mWL As String
		Private mHighPrice As Double
		Private mLowPrice As Double
		Private mOpenPrice As Double

		''' <summary>
		''' Parses the row through TradeFromRow into a temporary Trade and copies every field from
		''' it, so a Trade can be built from a single row without this collection.
		''' </summary>
		Public Sub New(ByVal dr As DataRow)
			Dim bMMIncluded As Boolean = dr.Table.Columns.Contains(TRD_MONEYMANAGEMENT)
			Dim trd As Trade = TradeFromRow(dr, bMMIncluded)
			mInstrumentID = trd.InstrumentID
			mSymbol = trd.Symbol
			mInstrumentCategory = trd.InstrumentCategory
			mAssetClass = trd.AssetClass
			mTradeNumber = trd.TradeNumber
			mDate = trd.TradeDate
			mSignalDate = trd.SignalDate
			mType = trd.Type
			mProfit = trd.Profit
			mPercentProfit = trd.PercentProfit
			mCommisions = trd.Commissions
			mTimeInTrade = trd.TimeInTrade
			mBarsInTrade = trd.BarsInTrade
			mRunup = trd.Runup
			mRunupPct = trd.RunupPct
			mRunupDate = trd.RunupDate
			mRunupPctDate = trd.RunupPctDate
			mDrawdown = trd.Drawdown
			mDrawdownDate = trd.DrawdownDate
			mDrawdownPct = trd.DrawdownPct
			mDrawdownPctDate = trd.DrawdownPctDate
			mEfficiency = trd.Efficiency
			mEntryEfficiency = trd.EntryEfficiency
			mExitEfficiency = trd.ExitEfficiency
			mMoneyMgmtInfo = trd.MoneyManagement
			mPrice = trd.Price
			mQuantity = trd.Quantity
			mSymbol = trd.Symbol
			mStrategy = trd.Strategy
			mSubStrategy = trd.SubStrategy
			mWL = trd.WL
			mHighPrice = trd.HighPrice
			mLowPrice = trd.LowPrice
			mOpenPrice = trd.OpenPrice
		End Sub

		''' <summary>
		''' Base constructor setting identity, dates and type; the full exit constructor chains to
		''' it before setting its remaining fields.
		''' </summary>
		Public Sub New(ByVal instid As Integer, ByVal instCat As Integer, ByVal assetCls As Integer, _
				ByVal dt As Date, ByVal signaldate As Date, ByVal typ As TradeType)
			MyBase.New()
			mInstrumentID = instid
			mInstrumentCategory = instCat
			mAssetClass = assetCls
			mDate = dt
			mSignalDate = signaldate
			mType = typ
		End Sub

		''' <summary>
		''' Constructor TradeFromRow uses for entry rows; profit, commission, bars and the other
		''' exit figures keep their defaults.
		''' </summary>
		Public Sub New(ByVal instid As Integer, ByVal instCat As Integer, ByVal assetCls As Integer, _
				ByVal tradenum As Integer, ByVal dt As Date, ByVal signaldate As Date, _
				ByVal typ As TradeType, ByVal prc As Double, ByVal mminfo As String, _
				ByVal qty As Double, ByVal symb As String)
			MyBase.New()
			mInstrumentID = instid
			mInstrumentCategory = instCat
			mAssetClass = assetCls
			mTradeNumber = tradenum
			mDate = dt
			mSignalDate = signaldate
			mType = typ
			mPrice = prc
			mMoneyMgmtInfo = mminfo
			mQuantity = qty
			mSymbol = symb
		End Sub

		''' <summary>
		''' Constructor used for exit rows; it passes prevbardate to the six-argument constructor as
		''' the signal date, then sets every remaining field.
		''' </summary>
		Public Sub New(ByVal instID As Integer, ByVal instCat As Integer, ByVal assetCls As Integer, _
				ByVal tradenum As Integer, ByVal dt As Date, ByVal prevbardate As Date, _
				ByVal typ As TradeType, ByVal pft As Double, ByVal pctPft As Double, ByVal commiss As Double, _
				ByVal timeIn As TimeSpan, ByVal barsIn As Integer, _
				ByVal ru As Double, ByVal ruPct As Double, ByVal ruDate As Date, ByVal ruPctDate As Date, _
				ByVal dd As Double, ByVal ddPct As Double, ByVal ddDdate As Date, ByVal ddPctDate As Date, _
				ByVal eff As Double, ByVal entryEff As Double, ByVal exitEff As Double, ByVal moneyMgmtInfo As String, _
				ByVal price As Double, ByVal qty As Double, ByVal symb As String, _
				ByVal strat As String, ByVal substrat As String, ByVal winloss As String, _
				ByVal hPrice As Double, ByVal lPrice As Double, ByVal oPrice As Double)

			Me.New(instID, instCat, assetCls, dt, prevbardate, typ)
			mTradeNumber = tradenum
			mProfit = pft
			mPercentProfit = pctPft
			mCommisions = commiss
			mTimeInTrade = timeIn
			mBarsInTrade = barsIn
			mRunup = ru
			mRunupPct = ruPct
			mRunupDate = ruDate
			mRunupPctDate = ruPctDate
			mDrawdown = dd
			mDrawdownDate = ddDdate
			mDrawdownPct = ddPct
			mDrawdownPctDate = ddPctDate
			mEfficiency = eff
			mEntryEfficiency = entryEff
			mExitEfficiency = exitEff
			mMoneyMgmtInfo = moneyMgmtInfo
			mPrice = price
			mQuantity = qty
			mSymbol = symb
			mStrategy = strat
			mSubStrategy = substrat
			mWL = winloss
			mHighPrice = hPrice
			mLowPrice = lPrice
			mOpenPrice = oPrice
		End Sub

		Public ReadOnly Property Symbol() As String
			Get
				Return mSymbol
			End Get
		End Property

		Public ReadOnly Property InstrumentCategory() As Integer
			Get
				Return mInstrumentCategory
			End Get
		End Property
		Public ReadOnly Property AssetClass() As Integer
			Get
				Return mAssetClass
			End Get
		End Property
		Public ReadOnly Property Quantity() As Double
			Get
				Return mQuantity
			End Get
		End Property
		Public ReadOnly Property Price() As Double
			Get
				Return mPrice
			End Get
		End Property
		Public ReadOnly Property MoneyManagement() As String
			Get
				Return mMoneyMgmtInfo
			End Get
		End Property

		Public ReadOnly Property TradeDate() As Date
			Get
				Return mDate
			End Get
		End Property

		Public ReadOnly Property SignalDate() As Date
			Get
				Return mSignalDate
			End Get
		End Property

		Public ReadOnly Property InstrumentID() As Integer
			Get
				Return mInstrumentID
			End Get
		End Property
		Public ReadOnly Property TradeNumber() As Integer
			Get
				Return mTradeNumber
			End Get
		End Property

		Public ReadOnly Property Profit() As Double
			Get
				Profit = mProfit
			End Get
		End Property

		Public ReadOnly Property PercentProfit() As Double
			Get
				PercentProfit = mPercentProfit
			End Get
		End Property

		Public ReadOnly Property Commissions() As Double
			Get
				Commissions = mCommisions
			End Get
		End Property

		Public ReadOnly Property TimeInTrade() As TimeSpan
			Get
				TimeInTrade = mTimeInTrade
			End Get
		End Property

		Public ReadOnly Property BarsInTrade() As Integer
			Get
				BarsInTrade = mBarsInTrade
			End Get
		End Property

		Public ReadOnly Property Runup() As Double
			Get
				Runup = mRunup
			End Get
		End Property
		Public ReadOnly Property RunupPct() As Double
			Get
				Return mRunupPct
			End Get
		End Property
		Public ReadOnly Property RunupDate() As Date
			Get
				Return mRunupDate
			End Get
		End Property
		Public ReadOnly Property RunupPctDate() As Date
			Get
				Return mRunupPctDate
			End Get
		End Property
		Public ReadOnly Property Drawdown() As Double
			Get
				Drawdown = mDrawdown
			End Get
		End Property
		Public ReadOnly Property DrawdownPct() As Double
			Get
				Return mDrawdownPct
			End Get
		End Property
		Public ReadOnly Property DrawdownDate() As Date
			Get
				Return mDrawdownDate
			End Get
		End Property
		Public ReadOnly Property DrawdownPctDate() As Date
			Get
				Return mDrawdownPctDate
			End Get
		End Property
		Public ReadOnly Property Efficiency() As Double
			Get
				Return mEfficiency
			End Get
		End Property
		Public ReadOnly Property EntryEfficiency() As Double
			Get
				Return mEntryEfficiency
			End Get
		End Property
		Public ReadOnly Property ExitEfficiency() As Double
			Get
				Return mExitEfficiency
			End Get
		End Property
		Public ReadOnly Property [Type]() As TradeType
			Get
				Return mType
			End Get
		End Property
		''' <summary>
		''' True only for LongExit and ShortExit, the same split that TradeFromRow and
		''' CountThisTrade make between exit and entry rows.
		''' </summary>
		Public ReadOnly Property IsExit() As Boolean
			Get
				Select Case mType
					Case TradeType.ShortExit, TradeType.LongExit : Return True
					Case Else : Return False
				End Select
			End Get
		End Property

		Public ReadOnly Property Strategy() As String
			Get
				Strategy = mStrategy
			End Get
		End Property

		Public ReadOnly Property SubStrategy() As String
			Get
				SubStrategy = mSubStrategy
			End Get
		End Property

		Public ReadOnly Property WL() As String
			Get
				WL = mWL
			End Get
		End Property

		Public ReadOnly Property HighPrice() As Double
			Get
				Return mHighPrice
			End Get
		End Property

		Public ReadOnly Property LowPrice() As Double
			Get
				Return mLowPrice
			End Get
		End Property

		Public ReadOnly Property OpenPrice() As Double
			Get
				Return mOpenPrice
			End Get
		End Property

	End Class
End Class
