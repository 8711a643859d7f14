''' <summary>
''' Builds the tables that the host program hands to the library, in the columns the code reads.
''' </summary>
Public Module TestData

	Public Function Formatter() As ReportFormatter
		Dim us As CultureInfo = CultureInfo.GetCultureInfo("en-US")
		Return New ReportFormatter(us, us, us)
	End Function

	Public Function Settings(ByVal initialCapital As String, ByVal riskFreeRate As String, ByVal sharpePeriod As String) As DataTable
		Dim tbl As New DataTable(ReportGenerator.TABLE_SETTINGS)
		tbl.Columns.Add(ReportGenerator.SETTINGS_COL_NAME, GetType(String))
		tbl.Columns.Add(ReportGenerator.SETTINGS_COL_VAL, GetType(String))
		tbl.Rows.Add(ReportGenerator.SETTINGS_INTICAP, initialCapital)
		tbl.Rows.Add(ReportGenerator.SETTINGS_RISKFREERATE, riskFreeRate)
		tbl.Rows.Add(ReportGenerator.SETTINGS_SHARPEPERIOD, sharpePeriod)
		Return tbl
	End Function

	''' <summary>
	''' One bar per date. AmtChg is the running change since the first bar and PctChg the bar's
	''' change over the previous bar's equity, as the host writes them.
	''' </summary>
	Public Function EquityCurve(ByVal dates() As Date, ByVal equities() As Double) As DataTable
		Dim tbl As New DataTable(ReportEquityBased.TABLE_EQUITY_CURVE)
		tbl.Columns.Add(ReportEquityBased.EQ_DATE, GetType(Date))
		tbl.Columns.Add(ReportEquityBased.EQ_EQUITY, GetType(Double))
		tbl.Columns.Add(ReportEquityBased.EQ_AMTCHG, GetType(Double))
		tbl.Columns.Add(ReportEquityBased.EQ_PCTCHG, GetType(Double))
		For i As Integer = 0 To dates.Length - 1
			Dim prev As Double = equities(Math.Max(i - 1, 0))
			tbl.Rows.Add(dates(i), equities(i), equities(i) - equities(0), (equities(i) - prev) / prev)
		Next
		Return tbl
	End Function

	''' <summary>
	''' Run-ups or drawdowns given as start, end, high, low and recovery date (Nothing for none).
	''' </summary>
	Public Function RunupsDrawdowns(ByVal ParamArray rows()() As Object) As DataTable
		Dim tbl As New DataTable
		tbl.Columns.Add(ReportPeriodic.RUDD_START, GetType(Date))
		tbl.Columns.Add(ReportPeriodic.RUDD_END, GetType(Date))
		tbl.Columns.Add(ReportPeriodic.RUDD_HIGH, GetType(Double))
		tbl.Columns.Add(ReportPeriodic.RUDD_LOW, GetType(Double))
		tbl.Columns.Add(ReportPeriodic.RUDD_RECOVERY, GetType(Date))
		For Each r In rows
			tbl.Rows.Add(r(0), r(1), r(2), r(3), If(r(4), DBNull.Value))
		Next
		Return tbl
	End Function

	Public Function Instruments() As DataTable
		Dim tbl As New DataTable(ReportInstruments.TABLE_INSTRUMENT)
		tbl.Columns.Add(ReportInstruments.INST_ID, GetType(Integer))
		tbl.Columns.Add(ReportInstruments.INST_SYMBOL, GetType(String))
		tbl.Rows.Add(1, "ES")
		tbl.Rows.Add(2, "IBM")
		Return tbl
	End Function

	''' <summary>
	''' Five round trips on two instruments, each an entry row then an exit row: ES (futures) wins 500,
	''' loses 100 and wins 300; IBM (equities) loses 200 short, then breaks even.
	''' </summary>
	Public Function Trades() As DataTable
		Dim tbl As New DataTable(ReportTrades.TABLE_TRADES)
		For Each col As String In {ReportTrades.TRD_TYPE, ReportTrades.TRD_INSTID, ReportTrades.TRD_SYMBOL, ReportTrades.TRD_ASSETCLASS,
				ReportTrades.TRD_INSTCAT, ReportTrades.TRD_TRADENUM, ReportTrades.TRD_DATE, ReportTrades.TRD_SIGNALDATE, ReportTrades.TRD_PRICE,
				ReportTrades.TRD_QUANTITY, ReportTrades.TRD_COMMISSION, ReportTrades.TRD_PROFIT, ReportTrades.TRD_PCTPRFT, ReportTrades.TRD_TIMEINTRADE,
				ReportTrades.TRD_BARS, ReportTrades.TRD_EFFICIENCY, ReportTrades.TRD_ENTRYEFFICIENCY, ReportTrades.TRD_EXITEFFICIENCY,
				ReportTrades.TRD_RUNUP, ReportTrades.TRD_RUNUPDATE, ReportTrades.TRD_RUNUPPCT, ReportTrades.TRD_RUNUPPCTDATE,
				ReportTrades.TRD_DRAWDOWN, ReportTrades.TRD_DRAWDOWNDATE, ReportTrades.TRD_DRAWDOWNPCT, ReportTrades.TRD_DRAWDOWNPCTDATE,
				ReportTrades.TRD_STRATEGY, ReportTrades.TRD_SUBSTRATEGY, ReportTrades.TRD_WL, ReportTrades.TRD_HIGHPRICE, ReportTrades.TRD_LOWPRICE,
				ReportTrades.TRD_OPENPRICE}
			tbl.Columns.Add(col, GetType(Object))
		Next
		AddTrade(tbl, 1, "Long", 1, #1/2/2024#, 500, 0.05, 10, 2, 3, 0.6, 700, -100)
		AddTrade(tbl, 2, "Short", 2, #1/9/2024#, -200, -0.02, 5, 4, 5, 0.2, 100, -300)
		AddTrade(tbl, 3, "Long", 1, #1/16/2024#, -100, -0.01, 10, 1, 1, 0.4, 50, -150)
		AddTrade(tbl, 4, "Long", 2, #1/23/2024#, 0, 0, 5, 3, 2, 0.5, 80, -60)
		AddTrade(tbl, 5, "Long", 1, #1/30/2024#, 300, 0.03, 10, 6, 4, 0.8, 400, -50)
		Return tbl
	End Function

	''' <summary>
	''' An entry row and its exit row, one day apart. The asset class is the instrument id; run-up
	''' and drawdown percents are the amounts over 10000, entry and exit efficiencies 0.1 and 0.2
	''' above the total.
	''' </summary>
	Private Sub AddTrade(ByVal tbl As DataTable, ByVal num As Integer, ByVal side As String, ByVal instId As Integer, ByVal exitDate As Date,
			ByVal profit As Double, ByVal pctProfit As Double, ByVal commission As Double, ByVal hours As Integer, ByVal bars As Integer,
			ByVal efficiency As Double, ByVal runup As Double, ByVal drawdown As Double)
		Dim entry As DataRow = tbl.NewRow()
		entry(ReportTrades.TRD_TYPE) = side & " Entry"
		entry(ReportTrades.TRD_INSTID) = instId
		entry(ReportTrades.TRD_ASSETCLASS) = instId
		entry(ReportTrades.TRD_TRADENUM) = num
		entry(ReportTrades.TRD_DATE) = exitDate.AddDays(-1)
		entry(ReportTrades.TRD_QUANTITY) = If(side = "Long", 1, -1) * instId
		tbl.Rows.Add(entry)
		Dim ext As DataRow = tbl.NewRow()
		ext.ItemArray = entry.ItemArray
		ext(ReportTrades.TRD_TYPE) = side & " Exit"
		ext(ReportTrades.TRD_DATE) = exitDate
		ext(ReportTrades.TRD_PROFIT) = profit
		ext(ReportTrades.TRD_PCTPRFT) = pctProfit
		ext(ReportTrades.TRD_COMMISSION) = commission
		ext(ReportTrades.TRD_TIMEINTRADE) = TimeSpan.FromHours(hours).Ticks
		ext(ReportTrades.TRD_BARS) = bars
		ext(ReportTrades.TRD_EFFICIENCY) = efficiency
		ext(ReportTrades.TRD_ENTRYEFFICIENCY) = efficiency + 0.1
		ext(ReportTrades.TRD_EXITEFFICIENCY) = efficiency + 0.2
		ext(ReportTrades.TRD_RUNUP) = runup
		ext(ReportTrades.TRD_RUNUPDATE) = exitDate.AddHours(-1)
		ext(ReportTrades.TRD_RUNUPPCT) = runup / 10000
		ext(ReportTrades.TRD_RUNUPPCTDATE) = exitDate.AddHours(-1)
		ext(ReportTrades.TRD_DRAWDOWN) = drawdown
		ext(ReportTrades.TRD_DRAWDOWNDATE) = exitDate.AddHours(-2)
		ext(ReportTrades.TRD_DRAWDOWNPCT) = drawdown / 10000
		ext(ReportTrades.TRD_DRAWDOWNPCTDATE) = exitDate.AddHours(-2)
		tbl.Rows.Add(ext)
	End Sub

	''' <summary>
	''' An open ES position 250 up and a closed IBM one that must not count.
	''' </summary>
	Public Function Positions() As DataTable
		Dim tbl As New DataTable
		tbl.Columns.Add(ReportEquityBased.POS_INSTID, GetType(Integer))
		tbl.Columns.Add(ReportEquityBased.POS_ISOPEN, GetType(Boolean))
		tbl.Columns.Add(ReportEquityBased.POS_OPENAMT, GetType(Double))
		tbl.Rows.Add(1, True, 250.0)
		tbl.Rows.Add(2, False, 999.0)
		Return tbl
	End Function

End Module
