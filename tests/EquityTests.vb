Imports PeriodType = pmStruct.Data.PeriodType
Imports PRT = pmReports.ReportPeriodic.PeriodResultType
Imports RUDD = pmReports.ReportPeriodic.PeriodRUDDResultType

''' <summary>
''' Fourteen monthly bars from January 2023, 100000 to 114000, with one losing month (April, -3000),
''' a drawdown that recovers and one that does not, and two run-ups.
''' </summary>
Public Class EquityTests

	''' <summary>
	''' This generator is shared by the tests that read it: 100000 initial capital, a 5 % risk-free
	''' rate and a monthly Sharpe period.
	''' </summary>
	Private Shared ReadOnly mGenerator As ReportGenerator = Generator(TestData.Settings("100000", "5 %", "Monthly"))

	''' <summary>
	''' The curve, run-ups and drawdowns are the same on every call, so generators built here differ
	''' only in their settings.
	''' </summary>
	Private Shared Function Generator(ByVal settings As DataTable) As ReportGenerator
		Dim dates(13) As Date
		For i As Integer = 0 To 13
			dates(i) = #1/1/2023#.AddMonths(i)
		Next
		Dim equities() As Double = {100000, 102000, 104000, 101000, 105000, 106000, 107000, 108000, 109000, 110000, 111000, 112000, 113000, 114000}
		Dim runups As DataTable = TestData.RunupsDrawdowns(
			New Object() {#1/1/2023#, #3/1/2023#, 104000.0, 100000.0, Nothing},
			New Object() {#4/1/2023#, #2/1/2024#, 114000.0, 101000.0, Nothing})
		' Neither run-up has a recovery date; the first drawdown recovers on 5/1/2023, and the
		' second, ending 1/20/2024, never does.
		Dim drawdowns As DataTable = TestData.RunupsDrawdowns(
			New Object() {#3/1/2023#, #4/1/2023#, 104000.0, 101000.0, #5/1/2023#},
			New Object() {#1/1/2024#, #1/20/2024#, 113000.0, 109000.0, Nothing})
		Return New ReportGenerator(TestData.Formatter(), TestData.EquityCurve(dates, equities), TestData.Instruments(), runups, drawdowns, settings)
	End Function

	''' <summary>
	''' Captions such as "Average" repeat under each section, so an after caption starts the search
	''' just past that heading row; the first matching row is returned, or Nothing.
	''' </summary>
	Private Shared Function Row(ByVal tbl As DataTable, ByVal caption As String, Optional ByVal after As String = Nothing) As DataRow
		Dim start As Integer = 0
		If after IsNot Nothing Then start = tbl.Rows.IndexOf(Row(tbl, after)) + 1
		For i As Integer = start To tbl.Rows.Count - 1
			If CStr(tbl.Rows(i)(0)) = caption Then Return tbl.Rows(i)
		Next
		Return Nothing
	End Function

	<Fact>
	Public Sub PeriodBasedResultsFromTheMonthlyEquity()
		Dim per As ReportPeriodic = mGenerator.PeriodicResults

		' The changes sum to 14000 over fourteen bars, the first being 0, so the mean is 1000, and
		' 1000 / 100000 = 0.01 of the capital.
		Assert.Equal(1000.0, CDbl(per.PeriodBasedResult(PRT.AverageMonthlyReturn)), 9)
		Assert.Equal(0.01, CDbl(per.PeriodBasedResult(PRT.AverageMonthlyFixedReturnPct)), 12)
		' Deviations from 1000: -1000, 1000, 1000, -4000, 3000 and nine zeros.
		Assert.Equal(Math.Sqrt(28000000.0 / 13), CDbl(per.PeriodBasedResult(PRT.StdDevMonthlyReturn)), 9)
		Assert.Equal(Math.Sqrt(28000000.0 / 13) / 100000, CDbl(per.PeriodBasedResult(PRT.StdDevMonthlyFixedReturnPct)), 12)
		' January's change is 0 and April's -3000, so 12 of the 14 months count as profitable.
		Assert.Equal(12.0 / 14, CDbl(per.PeriodBasedResult(PRT.PctMonthsProfitable)), 12)
		' 2023 ends December at 112000, up 12000, and 2024 ends at 114000, up 2000, so the mean is
		' 7000 and both years are profitable.
		Assert.Equal(7000.0, CDbl(per.PeriodBasedResult(PRT.AverageAnnualReturn)), 9)
		Assert.Equal(1.0, CDbl(per.PeriodBasedResult(PRT.PctYearsProfitable)))
		Assert.Equal(14, per.PeriodBasedResult(PRT.NumMonths))
		Assert.Equal(2, per.PeriodBasedResult(PRT.NumYears))
		' February 2023 to January 2024 gains 13000; March 2023 to February 2024 12000 on 102000.
		Assert.Equal(13000.0, CDbl(per.PeriodBasedResult(PRT.BestTwelveMonthPeriod)), 9)
		Assert.Equal(12000.0 / 102000, CDbl(per.PeriodBasedResult(PRT.WorstTwelveMonthPeriodPct)), 12)
		' 2023 has 365 days plus January's 31, which makes 396.
		Assert.Equal(1.14 ^ (365.0 / 396) - 1, CDbl(per.PeriodBasedResult(PRT.CompoundAnnualReturn)), 12)
		Dim pct() As Double = per.MonthlyData.Select(Function(p) p.PctChange).ToArray()
		' The mean monthly fraction less 5 % / 12, over the sample standard deviation of the
		' fractions.
		Assert.Equal((pct.Average() - 0.05 / 12) / ReportGenerator.StdDev(pct), CDbl(per.PeriodBasedResult(PRT.SharpeRatio)), 12)
	End Sub

	<Fact>
	Public Sub RunupAndDrawdownResults()
		Dim per As ReportPeriodic = mGenerator.PeriodicResults

		' The second drawdown, 113000 down to 109000, is the larger, so its end date is reported.
		Assert.Equal(-4000.0, CDbl(per.PeriodRUDDResult(RUDD.MaxEquityDrawdown)))
		Assert.Equal(#1/20/2024#, per.PeriodRUDDResult(RUDD.MaxEquityDrawdownDate))
		Assert.Equal(-4000.0 / 113000, CDbl(per.PeriodRUDDResult(RUDD.MaxEquityPctDrawdown)), 12)
		Assert.Equal(-0.04, CDbl(per.PeriodRUDDResult(RUDD.MaxFixedEquityPctDrawdown)), 12)
		' -3000 and -4000 average -3500; deviations of 500 each give a sample variance of 500000.
		Assert.Equal(-3500.0, CDbl(per.PeriodRUDDResult(RUDD.AvgEquityDrawdown)))
		Assert.Equal(Math.Sqrt(500000.0), CDbl(per.PeriodRUDDResult(RUDD.StdDevEquityDrawdown)), 9)
		' 114000 - 101000, dated at the run-up's end.
		Assert.Equal(13000.0, CDbl(per.PeriodRUDDResult(RUDD.MaxEquityRunup)))
		Assert.Equal(#2/1/2024#, per.PeriodRUDDResult(RUDD.MaxEquityRunupDate))
		' Run-up fractions are taken over each low: 4000 / 100000 and 13000 / 101000.
		Assert.Equal((0.04 + 13000.0 / 101000) / 2, CDbl(per.PeriodRUDDResult(RUDD.AvgEquityPctRunup)), 12)
		' Only the first drawdown recovered: 30 days after its end, 61 after its start.
		Assert.Equal(TimeSpan.FromDays(30), per.PeriodRUDDResult(RUDD.AverageTimeToRecovery))
		Assert.Equal(TimeSpan.FromDays(61), per.PeriodRUDDResult(RUDD.AverageTimeBetweenEquityPeaks))
		Assert.Equal(TimeSpan.FromDays(61), per.PeriodRUDDResult(RUDD.LongestTimeBetweenEquityPeaks))
	End Sub

	<Fact>
	Public Sub EquityResultsTablesWithCaptionsAndWithRowIds()
		Dim captions As DataTable = mGenerator.PeriodicResults.MakeEquityResultsTable()
		' The raw table holds the same cells as the captioned one but keys each row by an id
		' instead of display text.
		Dim raw As DataTable = mGenerator.PeriodicResults.MakeEquityTableRaw()

		Assert.Equal({"Variables", "Amount", "Amount (%)", "Percent of Fixed Capital", "TooltipText"},
			(From c As DataColumn In captions.Columns Select c.ColumnName).ToArray())
		Assert.Equal({"Average", "$1,000.00", "0.95 %", "1.00 %", ""}, Row(captions, "Average", "Monthly Returns").ItemArray)
		' Only the first two cells are compared, leaving the tooltip column unchecked.
		Assert.Equal({"Sharpe Ratio", "0.3713"}, Row(captions, "Sharpe Ratio").ItemArray.Take(2))
		Assert.Equal("30 days", Row(captions, "Average Time to Recovery")(1))
		' Under en-US a negative currency amount is shown in parentheses.
		Assert.Equal("($4,000.00)", Row(captions, "Maximum", "Equity Drawdown")(1))
		Assert.Equal("85.71 %", Row(captions, "% Months Profitable")(1))

		' Row "102" found after "107" carries the same cells as the captioned Average row under
		' Monthly Returns.
		Assert.Equal({"102", "$1,000.00", "0.95 %", "1.00 %", ""}, Row(raw, "102", "107").ItemArray)
		Assert.Equal("0.3713", Row(raw, "109")(1))
		Assert.Equal("30", Row(raw, "122")(1))
		Assert.Equal("2/1/2023", Row(raw, "130")(1))
	End Sub

	<Fact>
	Public Sub PeriodListsAndRollingSharpeRatios()
		Dim per As ReportPeriodic = mGenerator.PeriodicResults
		' GetPeriodicData returns the very list MonthlyData holds, not a copy.
		Dim months As List(Of ReportPeriodic.EquityPeriod) = per.GetPeriodicData(PeriodType.Monthly)

		Assert.Same(per.MonthlyData, months)
		Assert.Equal(14, months.Count)
		' With monthly bars, the daily and weekly lists also get one entry per bar.
		Assert.Equal(14, per.DailyData.Count)
		Assert.Equal(14, per.WeeklyData.Count)
		' Each annual entry starts on January 1 and carries the year's last equity: December 2023
		' at 112000 and February 2024 at 114000.
		Assert.Equal({#1/1/2023#, #1/1/2024#}, per.AnnualData.Select(Function(p) p.StartDate))
		Assert.Equal({112000.0, 114000.0}, per.AnnualData.Select(Function(p) p.Equity))

		' The last 12-month window runs March 2023 to February 2024, a month of 29 days with one
		' bar on its first day, so it counts 11 + 1/29 periods.
		Dim pct() As Double = months.GetRange(2, 12).Select(Function(p) p.PctChange).ToArray()
		' Growth per period over the window, from 102000 to 114000.
		Dim growth As Double = (114000.0 / 102000) ^ (1 / (11 + 1 / 29.0)) - 1
		Assert.Equal((growth - 0.05 / 12) / ReportGenerator.StdDev(pct), months(13).RollingSharpe(12), 12)
		' Index 10 has only eleven months up to it, and 24 months exceed the whole list, so both
		' calls throw a plain Exception.
		Assert.Throws(Of Exception)(Function() months(10).RollingSharpe(12))
		Assert.Throws(Of Exception)(Function() months(13).RollingSharpe(24))
	End Sub

	<Fact>
	Public Sub RecordArraysGiveTheSameAnalysisAndAGenerator()
		' Annual equity 100000, 104000, 102000 and 108000.
		Dim equities() As Double = {100000, 104000, 102000, 108000}
		' Math.Max makes the first record its own predecessor, so its Change and PctChange are 0.
		Dim eq(3) As pmStruct.pmData.EquityCalcRecord
		For i As Integer = 0 To 3
			eq(i).BarDate = #1/1/2020#.AddYears(i)
			eq(i).Equity = equities(i)
			eq(i).Change = equities(i) - equities(Math.Max(i - 1, 0))
			eq(i).PctChange = eq(i).Change / equities(Math.Max(i - 1, 0))
		Next
		' RecoveryDate keeps its default MinValue, so this drawdown never recovered.
		Dim dd() As pmStruct.pmData.RunupDrawdownCalcRecord = {New pmStruct.pmData.RunupDrawdownCalcRecord With {
			.StartDate = #1/1/2021#, .EndDate = #1/1/2022#, .High = 104000, .Low = 102000}}
		' The arguments are no run-ups, 100000 initial capital, a risk-free rate of 0 and an
		' annual Sharpe period.
		Dim per As New ReportPeriodic(eq, {}, dd, 100000, 0, PeriodType.Annual, TestData.Formatter())

		Dim result As pmStruct.pmData.PeriodResult = per.CalculatePeriodReturnData()
		Assert.Equal(4, result.NumYears)
		' The drawdown is Low minus High.
		Assert.Equal(-2000.0, result.MaxEquityDrawdown)
		' Regression slope 2200 a year; residuals -200, 1600, -2600 and 1200.
		Assert.Equal(2.2 / (4 * Math.Sqrt(1.08)), result.KRatio, 9)
		Assert.Equal(result.KRatio, per.PeriodBasedResult(PRT.KRatio))
		' 1.08 over four years against a retracement of 2000 / 104000 in two of the four years.
		Assert.Equal((1.08 ^ 0.25 - 1) / (2 * (2000.0 / 104000) / 4), result.RRR, 9)
		' With the Sharpe period annual, the annualized ratio is the same percent-based figure.
		Assert.Equal(result.SharpeRatio, result.AnnualizedSharpeRatio, 12)

		' This generator is built around the existing analysis; its annual table lists the record
		' equities in order.
		Dim gen As New ReportGenerator(TestData.Formatter(), per, TestData.Instruments(), TestData.Settings("100000", "0", "Annual"))
		Dim tbl As DataTable = gen.MakePeriodTable(PeriodType.Annual)
		Assert.Equal({100000.0, 104000.0, 102000.0, 108000.0}, tbl.Rows.Cast(Of DataRow)().Select(Function(r) CDbl(r(1))))
	End Sub

	<Fact>
	Public Sub SettingsGiveTheSharpePeriodInAnyCaseAndMonthlyWhenEmpty()
		Assert.Equal("Weekly", Generator(TestData.Settings("100000", "0", "weekly")).PeriodicResults.SharpeRatioPeriod)
		Assert.Equal("Monthly", Generator(TestData.Settings("100000", "0", "")).PeriodicResults.SharpeRatioPeriod)
	End Sub

	<Fact>
	Public Sub FixedCapitalColumnsNeedANonzeroInitialCapital()
		' With zero initial capital the monthly table loses its percent-of-capital column, leaving
		' four, and the fixed-capital cell of the results table is empty.
		Dim zero As ReportGenerator = Generator(TestData.Settings("0", "0", "Monthly"))
		Assert.Equal(4, zero.MakePeriodTable(PeriodType.Monthly).Columns.Count)
		Assert.Equal("", Row(zero.PeriodicResults.MakeEquityResultsTable(), "Maximum", "Equity Drawdown")(3))

		' A ValueDec column is read in place of the text.
		Dim settings As DataTable = TestData.Settings("100000", "0", "Monthly")
		' The ValueDec of 0 wins over the text "100000", so again there are four columns.
		settings.Columns.Add(ReportGenerator.SETTINGS_COL_VAL_DEC, GetType(Double))
		settings.Rows(0)(ReportGenerator.SETTINGS_COL_VAL_DEC) = 0.0
		Assert.Equal(4, Generator(settings).MakePeriodTable(PeriodType.Monthly).Columns.Count)
	End Sub

	<Fact>
	Public Sub TwelveMonthFiguresNeedTwelveMonths()
		' The bars span ten months, too short for any twelve-month window.
		Dim dates() As Date = {#1/1/2024#, #6/1/2024#, #11/1/2024#}
		Dim equities() As Double = {100000, 90000, 120000}
		Dim per As New ReportPeriodic(TestData.EquityCurve(dates, equities), TestData.RunupsDrawdowns(), TestData.RunupsDrawdowns(),
			100000, 0, PeriodType.Monthly, TestData.Formatter())

		Assert.Equal(0.0, CDbl(per.PeriodBasedResult(PRT.BestTwelveMonthPeriod)))
		Assert.Equal(0.0, CDbl(per.PeriodBasedResult(PRT.WorstTwelveMonthPeriodPct)))
		' The first row after the heading has an empty caption; its value cells are empty strings.
		Assert.Equal({"", "", "", ""}, Row(per.MakeEquityResultsTable(), "", "Best 12-Month Period").ItemArray.Skip(1))
	End Sub

End Class
