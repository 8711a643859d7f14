''' <summary>
''' Plays the host program: reads the tables of a simulation from a data set file, builds the
''' reports and prints them.
''' </summary>
Public Module Example

	''' <summary>
	''' With no arguments this prints the usage text and returns 1. Otherwise it prints the monthly
	''' and annual tables, the equity results and the trade totals, and returns 0.
	''' </summary>
	Function Main(ByVal args() As String) As Integer
		If args.Length = 0 Then
			Console.WriteLine("usage: mono Example.exe DATASET.xml [CULTURE]")
			Console.WriteLine("  DATASET.xml  a DataSet written with its schema, holding the tables EquityCurve, Instruments,")
			Console.WriteLine("               Settings, Trades, Positions, Runups and Drawdowns")
			Console.WriteLine("  CULTURE      the culture of the numbers and dates (default en-US)")
			Return 1
		End If
		' The second argument, or en-US when it is absent, is the one culture later handed to the
		' formatter for all three of its culture parameters.
		Dim culture As CultureInfo = CultureInfo.GetCultureInfo(If(args.Length > 1, args(1), "en-US"))
		Dim ds As New DataSet
		' The data set is expected to carry its schema, so the columns come back typed; the CDate
		' and CDbl conversions below depend on that.
		ds.ReadXml(args(0))

		Dim formatter As New ReportFormatter(culture, culture, culture)
		' Each table is looked up by name, and a name missing from the file yields Nothing for
		' that argument.
		Dim generator As New ReportGenerator(formatter, ds.Tables(ReportEquityBased.TABLE_EQUITY_CURVE),
			ds.Tables(ReportInstruments.TABLE_INSTRUMENT), ds.Tables("Runups"), ds.Tables("Drawdowns"),
			ds.Tables(ReportGenerator.TABLE_SETTINGS), ds.Tables(ReportTrades.TABLE_TRADES), ds.Tables("Positions"))

		' Each table prints as a line of its column names, one line per row, then a blank line.
		For Each typ As pmStruct.Data.PeriodType In {pmStruct.Data.PeriodType.Monthly, pmStruct.Data.PeriodType.Annual}
			Dim tbl As DataTable = generator.MakePeriodTable(typ)
			Print(tbl.TableName, (From c As DataColumn In tbl.Columns Select c.ColumnName).ToArray())
			For Each row As DataRow In tbl.Rows
				' Date, equity and change, then the percentages.
				Print(formatter.Format(CDate(row(0))), (From i In Enumerable.Range(1, tbl.Columns.Count - 1)
					Select If(i < 3, formatter.FormatCurrency(CDbl(row(i))), formatter.FormatPercentage(CDbl(row(i))))).ToArray())
			Next
			Console.WriteLine()
		Next

		' Each results row prints its caption and its three value columns; the fifth column, the
		' tooltip text, is left out.
		For Each row As DataRow In generator.PeriodicResults.MakeEquityResultsTable().Rows
			Print(CStr(row(0)), {CStr(row(1)), CStr(row(2)), CStr(row(3))})
		Next
		Console.WriteLine()

		Dim totals = generator.TotalResults
		' A heading line with no cells.
		Print("Trades", {})
		Print("Net profit", {formatter.FormatCurrency(totals.NetProfit)})
		Print("Gross profit", {formatter.FormatCurrency(totals.TotalProfit)})
		Print("Gross loss", {formatter.FormatCurrency(totals.TotalLoss)})
		Print("Number of trades", {formatter.Format(totals.NumTrades)})
		Print("Percent profitable", {formatter.FormatPercentage(totals.PctProfitable)})
		Print("Profit factor", {formatter.Format(totals.ProfitFactor, 2)})
		Print("Largest winning trade", {formatter.FormatCurrency(totals.MaxWin)})
		Print("Largest losing trade", {formatter.FormatCurrency(totals.MaxLose)})
		Print("Average time in trade", {formatter.Format(totals.AvgTradeTime)})
		Print("Commissions", {formatter.FormatCurrency(totals.Commission)})
		Print("Open position P/L", {formatter.FormatCurrency(totals.OpenPosProfit)})
		Print("Total return", {formatter.FormatCurrency(totals.TotalReturn)})
		Return 0
	End Function

	Private Sub Print(ByVal label As String, ByVal cells() As String)
		' The label is padded to 34 characters and each cell right-aligned in 17 after a space;
		' longer text is not cut, so it pushes the later columns right.
		Console.WriteLine(label.PadRight(34) & String.Join("", cells.Select(Function(c) " " & c.PadLeft(17))))
	End Sub

End Module
