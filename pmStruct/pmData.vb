Namespace pmData

	''' <summary>
	''' One bar of the equity curve: its date, closing equity, the change since the previous bar
	''' and that change as a fraction.
	''' </summary>
	Public Structure EquityCalcRecord
		Public BarDate As DateTime
		Public Equity As Double
		''' <summary>
		''' Change is the amount since the previous bar; the first bar has no previous bar, and
		''' records built that way in the tests get 0.
		''' </summary>
		Public Change As Double
		''' <summary>
		''' PctChange is Change over the previous bar's equity, so a move from 102000 to 104000
		''' gives 2000 / 102000.
		''' </summary>
		Public PctChange As Double
	End Structure

	''' <summary>
	''' One run-up or drawdown: its start, end and recovery dates (DateTime.MinValue when it never
	''' recovered) and its high and low equity.
	''' </summary>
	Public Structure RunupDrawdownCalcRecord
		Public StartDate As DateTime
		Public EndDate As DateTime
		Public RecoveryDate As DateTime
		Public High As Double
		Public Low As Double
	End Structure

	''' <summary>
	''' The equity statistics that ReportPeriodic computes. Amounts are in currency, Pct values
	''' fractions, Fixed values fractions of the initial capital.
	''' </summary>
	Public Structure PeriodResult
		''' <summary>
		''' These are the entry counts of the period lists: fourteen monthly bars give NumMonths 14
		''' and NumYears 2.
		''' </summary>
		Public NumDays As Integer
		Public NumWeeks As Integer
		Public NumMonths As Integer
		Public NumYears As Integer

		Public AverageDailyReturn As Double
		Public AverageDailyReturnPct As Double
		Public AverageDailyFixedReturnPct As Double
		''' <summary>
		''' Standard deviations divide by n - 1: fourteen changes whose squared deviations sum to
		''' 28000000 give the square root of 28000000 / 13.
		''' </summary>
		Public StdDevDailyReturn As Double
		Public StdDevDailyReturnPct As Double
		Public StdDevDailyFixedReturnPct As Double
		''' <summary>
		''' A period counts as profitable only when its change is above zero: a flat first month
		''' plus one losing month out of fourteen give 12 / 14.
		''' </summary>
		Public PctDaysProfitable As Double

		Public AverageWeeklyReturn As Double
		Public AverageWeeklyReturnPct As Double
		Public AverageWeeklyFixedReturnPct As Double
		Public StdDevWeeklyReturn As Double
		Public StdDevWeeklyReturnPct As Double
		Public StdDevWeeklyFixedReturnPct As Double
		Public PctWeeksProfitable As Double

		Public AverageMonthlyReturn As Double
		Public AverageMonthlyReturnPct As Double
		Public AverageMonthlyFixedReturnPct As Double
		Public StdDevMonthlyReturn As Double
		Public StdDevMonthlyReturnPct As Double
		Public StdDevMonthlyFixedReturnPct As Double
		Public PctMonthsProfitable As Double

		Public AverageAnnualReturn As Double
		Public AverageAnnualReturnPct As Double
		Public AverageAnnualFixedReturnPct As Double
		Public StdDevAnnualReturn As Double
		Public StdDevAnnualReturnPct As Double
		Public StdDevAnnualFixedReturnPct As Double
		Public PctYearsProfitable As Double

		Public CompoundDailyReturn As Double
		Public CompoundWeeklyReturn As Double
		Public CompoundMonthlyReturn As Double
		''' <summary>
		''' The compound annual figure spreads total growth over calendar days: 100000 to 114000
		''' from 1/1/2023 to 2/1/2024, 396 days, gives 1.14 ^ (365 / 396) - 1.
		''' </summary>
		Public CompoundAnnualReturn As Double

		''' <summary>
		''' Mean PctChange of the Sharpe period less the risk-free rate per period (5 % / 12 when
		''' monthly), over the standard deviation of PctChange; with an annual Sharpe period
		''' AnnualizedSharpeRatio equals it.
		''' </summary>
		Public SharpeRatio As Double
		Public AnnualizedSharpeRatio As Double
		Public KRatio As Double
		Public RRR As Double

		''' <summary>
		''' The twelve-month figures stay 0 when the curve spans fewer than twelve months.
		''' </summary>
		Public BestTwelveMonthReturn As Double
		Public BestTwelveMonthReturnStart As DateTime
		Public BestTwelveMonthReturnEnd As DateTime
		Public BestTwelveMonthReturnPct As Double
		Public BestTwelveMonthReturnPctStart As DateTime
		Public BestTwelveMonthReturnPctEnd As DateTime
		Public BestTwelveMonthFixedReturnPct As Double
		Public BestTwelveMonthFixedReturnPctStart As DateTime
		Public BestTwelveMonthFixedReturnPctEnd As DateTime
		Public WorstTwelveMonthReturn As Double
		Public WorstTwelveMonthReturnStart As DateTime
		Public WorstTwelveMonthReturnEnd As DateTime
		Public WorstTwelveMonthReturnPct As Double
		Public WorstTwelveMonthReturnPctStart As DateTime
		Public WorstTwelveMonthReturnPctEnd As DateTime
		Public WorstTwelveMonthFixedReturnPct As Double
		Public WorstTwelveMonthFixedReturnPctStart As DateTime
		Public WorstTwelveMonthFixedReturnPctEnd As DateTime

		''' <summary>
		''' Drawdowns are negative and dated at their end: a 113000 high falling to 109000 by
		''' 1/20/2024 gives -4000 on that date, -4000 / 113000 as Pct and -0.04 as Fixed on 100000.
		''' </summary>
		Public MaxEquityDrawdown As Double
		Public MaxEquityDrawdownDate As DateTime
		Public AvgEquityDrawdown As Double
		Public StdDevEquityDrawdown As Double
		Public MaxEquityPctDrawdown As Double
		Public MaxEquityPctDrawdownDate As DateTime
		Public AvgEquityPctDrawdown As Double
		Public StdDevEquityPctDrawdown As Double
		Public MaxFixedEquityPctDrawdown As Double
		Public MaxFixedEquityPctDrawdownDate As DateTime
		Public AvgFixedEquityPctDrawdown As Double
		Public StdDevFixedEquityPctDrawdown As Double

		''' <summary>
		''' A run-up is High minus Low with its Pct over the Low: 101000 rising to 114000 gives
		''' 13000 and 13000 / 101000.
		''' </summary>
		Public MaxEquityRunup As Double
		Public MaxEquityRunupDate As DateTime
		Public AvgEquityRunup As Double
		Public StdDevEquityRunup As Double
		Public MaxEquityPctRunup As Double
		Public MaxEquityPctRunupDate As DateTime
		Public AvgEquityPctRunup As Double
		Public StdDevEquityPctRunup As Double
		Public MaxFixedEquityPctRunup As Double
		Public MaxFixedEquityPctRunupDate As DateTime
		Public AvgFixedEquityPctRunup As Double
		Public StdDevFixedEquityPctRunup As Double

		''' <summary>
		''' Only drawdowns with a recovery date enter these. Time to recovery runs from the end date
		''' and time between peaks from the start, so a drawdown from 3/1 to 4/1 that recovers 5/1
		''' gives 30 and 61 days.
		''' </summary>
		Public AverageTimeToRecovery As TimeSpan
		Public AverageTimeBetweenEquityPeaks As TimeSpan
		Public LongestTimeBetweenEquityPeaks As TimeSpan
	End Structure

End Namespace
