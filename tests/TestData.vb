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

End Module
