' Computes periodic return, risk, runup and drawdown statistics for an equity curve and lays them
' out as five-column report tables. Bar records, from arrays or from a DataTable, are cut by
' CalculatePeriodData into daily, weekly, monthly and annual EquityPeriod lists. CalcPeriodStats,
' CalcBestWorst12Months, CalcDrawdownStats and CalcRunupStats then write their figures into the
' shared mPR record, and CalculateRollingSharpe stores rolling values on the period objects
' themselves. PeriodBasedResult and PeriodRUDDResult read single figures out of mPR and cache
' them, while MakeEquityResultsTable and MakeEquityTableRaw render the whole set. Results exist
' only after CalculatePeriodReturnData has run: the DataTable constructor runs it when given an
' equity curve, and the array constructor leaves it to the caller.
Imports Microsoft.Win32

Public Class ReportPeriodic

    ''' <summary>
    ''' These five names are the columns the DataTable constructor reads from each runup and
    ''' drawdown row. Start and end also serve as column headers in the debug text files written by
    ''' CalcPeriodStats, CalcDrawdownStats and CalcRunupStats, so renaming them changes both the
    ''' expected input schema and the debug layout.
    ''' </summary>
    Public Const RUDD_START As String = "StartDate"
    Public Const RUDD_END As String = "EndDate"
    Public Const RUDD_HIGH As String = "High"
    Public Const RUDD_LOW As String = "Low"
    Public Const RUDD_RECOVERY As String = "RecoveryDate"

    ''' <summary>
    ''' Each value is a key into the PeriodValues cache of PeriodBasedResult and maps to one mPR
    ''' field. Percent variants are fractions of each period's own starting equity. Fixed variants
    ''' are fractions of the first bar's equity, which CalculatePeriodData passes to every
    ''' EquityPeriod as its fixed base.
    ''' </summary>
    Public Enum PeriodResultType
        AverageDailyReturn          'periodly  average daily portfolio return (dollars, profit/loss)
        StdDevDailyReturn           'periodly  standard deviation of average daily portfolio return (dollars, profit/loss)
        AverageMonthlyReturn        'periodly  average monthly portfolio return (dollars, profit/loss)
        StdDevMonthlyReturn         'periodly  standard deviation of average monthly portfolio return (dollars, profit/loss)
        AverageAnnualReturn         'periodly  average annual portfolio return (dollars, profit/loss)
        StdDevAnnualReturn          'periodly  average annual standard deviation of portfolio return (dollars, profit/loss)
        AverageWeeklyReturn        'periodly  average weekly portfolio return (dollars, profit/loss)
        StdDevWeeklyReturn         'periodly  average return weekly standard deviation of portfolio return (dollars, profit/loss)
        AverageDailyReturnPct       'periodly  average daily portfolio return (percent %)
        StdDevDailyReturnPct        'periodly  standard deviation of average daily portfolio return (percent %)
        AverageMonthlyReturnPct     'periodly  average monthly portfolio return (percent %)
        StdDevMonthlyReturnPct      'periodly  standard deviation of average monthly portfolio return (percent %)
        AverageAnnualReturnPct      'periodly  average annual portfolio return (percent %)
        StdDevAnnualReturnPct       'periodly  average annual standard deviation of portfolio return (percent %)
        AverageWeeklyReturnPct     'periodly  average weekly portfolio return (percent %)
        StdDevWeeklyReturnPct      'periodly  average return weekly standard deviation of portfolio return (percent %)
        AverageDailyFixedReturnPct  'periodly  average daily portfolio return (percent %, fixed initial capital)
        StdDevDailyFixedReturnPct   'periodly  standard deviation of average daily portfolio return (percent %, fixed initial capital)
        AverageMonthlyFixedReturnPct    'periodly  average monthly portfolio return (percent %, fixed initial capital)
        StdDevMonthlyFixedReturnPct 'periodly  standard deviation of average monthly portfolio return (percent %,fixed initial capital) 
        AverageAnnualFixedReturnPct 'periodly  average annual portfolio return (percent %, fixed initial capital)
        StdDevAnnualFixedReturnPct  'periodly  average annual standard deviation of portfolio return (percent %, fixed initial capital)
        AverageWeeklyFixedReturnPct 'periodly  average weekly portfolio return (percent %, fixed initial capital)
        StdDevWeeklyFixedReturnPct  'periodly  average return weekly standard deviation of portfolio return (percent %, fixed initial capital)
        PctYearsProfitable          'periodly  percent of years when the portfolio recorded a profit
        PctMonthsProfitable         'periodly  percent of months when the portfolio recorded a profit
        PctWeeksProfitable          'periodly  percent of weeks when the portfolio recorded a profit
        PctDaysProfitable           'periodly  percent of days when the portfolio recorded a profit
        BestTwelveMonthPeriod       'periodly  best 12-month period performance amount
        WorstTwelveMonthPeriod      'periodly  worst 12-month period performance amount
        BestTwelveMonthPeriodPct    'periodly  best 12-month period performance percent
        WorstTwelveMonthPeriodPct   'periodly  worst 12-month period performance percent
        NumMonths                   'periodly  number of months traded 
        NumYears                    'periodly  number of years traded
        CompoundAnnualReturn        'periodly  compounded annual rate of return
        CompoundMonthlyReturn       'periodly  compounded monthly rate of return
        SharpeRatio                 'periodly  sharpe ration = annual rate of return - risk_free rate / annual std dev of returns
        ''' <summary>
        ''' No branch of PeriodBasedResult handles this value, so a request for it finds no key in
        ''' the Hashtable and returns Nothing.
        ''' </summary>
        ReturnNDaysOut
        KRatio                      'periodly  KRatio = auto correlation of the monthly gains and linear regression of the slope of the equity returns
        RRR                         'periodly  RRR = Rate of Return Divided by Root-Mean-Square Retracement (RRR) (http://www.cmtassociation.org/uploads/documents/Publications/2014/RRR-final-forMW.pdf)
    End Enum

    ''' <summary>
    ''' Keys for PeriodRUDDResult, each copied one-to-one from an mPR field filled by
    ''' CalcDrawdownStats or CalcRunupStats. Drawdown amounts and percents are stored as negative
    ''' numbers, so the maximum drawdown is the most negative value; runup values are positive. Date
    ''' members hold the EndDate of the record that set the maximum, and the three time members are
    ''' TimeSpans built from recovery dates.
    ''' </summary>
    Public Enum PeriodRUDDResultType
        'Drawdown
        MaxEquityDrawdown               'periodly  amount of maximum closed equity drawdown
        AvgEquityDrawdown               'periodly  amount of average closed equity drawdown
        StdDevEquityDrawdown            'periodly  amount of std. dev. of closed equity drawdowns
        MaxEquityDrawdownDate           'periodly  date of maximum closed equity drawdown
        MaxEquityPctDrawdown            'periodly  percent of maximum closed equity drawdown
        AvgEquityPctDrawdown            'periodly  percent of average closed equity drawdown
        StdDevEquityPctDrawdown         'periodly  percent of std. dev. of closed equity drawdowns
        MaxEquityPctDrawdownDate        'periodly  date of maximum closed equity percent drawdown
        MaxFixedEquityPctDrawdown       'periodly  percent of maximum closed equity drawdown vs initial capital
        AvgFixedEquityPctDrawdown       'periodly  percent of average closed equity drawdown vs initial capital
        StdDevFixedEquityPctDrawdown    'periodly  percent of standard deviation of closed equity drawdowns vs initial capital
        MaxFixedEquityPctDrawdownDate   'periodly  date of maximum closed equity percent drawdown vs initial capital
        'Runup
        MaxEquityRunup                  'periodly  amount of maximum closed equity runup
        AvgEquityRunup                  'periodly  amount of average closed equity runup
        StdDevEquityRunup               'periodly  amount of std. dev. of closed equity runups
        MaxEquityRunupDate              'periodly  date of maximum closed equity runup
        MaxEquityPctRunup               'periodly  percent of maximum closed equity runup
        AvgEquityPctRunup               'periodly  percent of average closed equity runup
        StdDevEquityPctRunup            'periodly  percent of std. dev. of closed equity runup
        MaxEquityPctRunupDate           'periodly  date of maximum closed equity percent runup
        MaxFixedEquityPctRunup          'periodly  percent of maximum closed equity runup vs initial capital
        AvgFixedEquityPctRunup          'periodly  percent of average closed equity runup vs initial capital
        StdDevFixedEquityPctRunup       'periodly  percent of standard deviation of closed equity runups vs initial capital
        MaxFixedEquityPctRunupDate      'periodly  date of maximum closed equity percent runup vs initial capital

        AverageTimeToRecovery           'periodly  Average duration to recovery
        AverageTimeBetweenEquityPeaks   'periodly  Average duration between closed equity peaks
        LongestTimeBetweenEquityPeaks   'periodly  Maximum duration between closed equity peaks
    End Enum

    ''' <summary>
    ''' Lazily filled caches for PeriodBasedResult and PeriodRUDDResult, keyed by enum value. No
    ''' code in this class clears them, so a value read once stays for the life of the instance,
    ''' even if CalculatePeriodReturnData runs again afterwards.
    ''' </summary>
    Private PeriodValues As New Hashtable
    Private PeriodRUDDValues As New Hashtable
    ''' <summary>
    ''' Period lists in time order, one EquityPeriod for each calendar day, Sunday-to-Saturday week,
    ''' month and year that holds at least one bar. They stay Nothing until CalculatePeriodData has
    ''' run, and each run replaces them with new lists.
    ''' </summary>
    Private mDailyData As List(Of EquityPeriod) = Nothing
    Private mWeeklyData As List(Of EquityPeriod) = Nothing
    Private mMonthlyData As List(Of EquityPeriod) = Nothing
    Private mAnnualData As List(Of EquityPeriod) = Nothing
    ''' <summary>
    ''' Result record that every Calc step writes into and that the lookup functions and both table
    ''' builders only read.
    ''' </summary>
    Private mPR As pmStruct.pmData.PeriodResult = Nothing
    ''' <summary>
    ''' Annual risk-free rate in percent units, so 5 means 5%; every use divides it by the number of
    ''' periods in a year times 100.
    ''' </summary>
    Private mAnnualRiskFreeRate As Double
    ''' <summary>
    ''' Starting capital used for the compound rates, the first rolling-Sharpe window, RRR, the
    ''' first 12-month window and the fixed-capital drawdown and runup percents. When it is zero the
    ''' tables blank their fixed-capital maximum, date and 12-month cells.
    ''' </summary>
    Private mInitialCapital As Double
    ''' <summary>
    ''' The period whose statistics produce SharpeRatio, KRatio, RRR and the rolling Sharpe values,
    ''' and the report section where those rows appear.
    ''' </summary>
    Private mSharpePeriodType As pmStruct.Data.PeriodType
    Private mFormatter As ReportFormatter
    ''' <summary>
    ''' Set by CalculatePeriodReturnData from the last bar's equity and from the first-to-last bar
    ''' span in fractional days, and then read by CalcPeriodStats for the compound rates.
    ''' </summary>
    Private mFinalEquity As Double = 0.0R
    Private mDays As Double = 0.0R
    ''' <summary>
    ''' Bar records in ascending date order. CalculatePeriodData compares each bar only with the one
    ''' before it, so out-of-order dates would open spurious periods.
    ''' </summary>
    Private mEQ() As pmStruct.pmData.EquityCalcRecord = Nothing
    ''' <summary>
    ''' Runup and drawdown records wrapped as RunupDrawdown objects. They stay Nothing when the
    ''' constructor receives Nothing for them.
    ''' </summary>
    Private mRU() As RunupDrawdown = Nothing
    Private mDD() As RunupDrawdown = Nothing

    ''' <summary>
    ''' Builds the report from records that are already in array form. mEQ refers to the caller's
    ''' array rather than a copy, and nothing is calculated here, so the caller must call
    ''' CalculatePeriodReturnData before reading any result or table.
    ''' </summary>
    Public Sub New(ByRef eq() As pmStruct.pmData.EquityCalcRecord,
                   ByVal ru() As pmStruct.pmData.RunupDrawdownCalcRecord,
                   ByVal dd() As pmStruct.pmData.RunupDrawdownCalcRecord,
                   ByVal initCap As Double,
                   ByVal riskFreeRate As Double,
                   ByVal sharpePeriod As pmStruct.Data.PeriodType,
                   ByVal theReportFormatter As ReportFormatter)

        mEQ = eq
        ' Each runup record becomes a RunupDrawdown of type Runup. Its Amount and PctChange are
        ' later derived from the high and low passed here, so the argument order of the
        ' RunupDrawdown constructor must be kept.
        If (ru IsNot Nothing) Then
            ReDim mRU(ru.Length - 1)
            Dim i As Integer = 0
            For i = 0 To ru.Length - 1
                mRU(i) = New RunupDrawdown(ru(i).StartDate, ru(i).High, ru(i).Low, ru(i).EndDate, ru(i).RecoveryDate, RunupDrawdown.Type.Runup)
            Next
        End If
        ' Drawdown records are wrapped the same way. With type Drawdown, Amount becomes Low minus
        ' High, which is negative when the high is above the low.
        If (dd IsNot Nothing) Then
            ReDim mDD(dd.Length - 1)
            Dim i As Integer = 0
            For i = 0 To dd.Length - 1
                mDD(i) = New RunupDrawdown(dd(i).StartDate, dd(i).High, dd(i).Low, dd(i).EndDate, dd(i).RecoveryDate, RunupDrawdown.Type.Drawdown)
            Next
        End If
        ' These four settings are only stored here; they take effect when
        ' CalculatePeriodReturnData runs.
        mInitialCapital = initCap
        mAnnualRiskFreeRate = riskFreeRate
        mSharpePeriodType = sharpePeriod
        mFormatter = theReportFormatter

    End Sub

    ''' <summary>
    ''' Builds the report from DataTables. Unlike the array form, it converts the equity curve and
    ''' runs the full calculation at once when eqCurve is not Nothing, so results are ready on
    ''' return. With eqCurve Nothing, mEQ stays Nothing.
    ''' </summary>
    Public Sub New(ByRef eqCurve As DataTable,
                   ByVal ruTable As DataTable,
                   ByVal ddTable As DataTable,
                   ByVal initCap As Double,
                   ByVal riskFreeRate As Double,
                   ByVal sharpePeriod As pmStruct.Data.PeriodType,
                   ByVal theReportFormatter As ReportFormatter)

        ' Cells are read by the RUDD_ column names and converted implicitly to the DateTime and
        ' Double parameters. A null start, end, high or low cell therefore throws on conversion;
        ' only the recovery date may be missing.
        If (ruTable IsNot Nothing) Then
            ReDim mRU(ruTable.Rows.Count - 1)
            Dim dr As DataRow = Nothing
            For i As Integer = 0 To mRU.Length - 1
                dr = ruTable.Rows(i)
                ' GetDateOrNothing turns a null or unreadable recovery date into
                ' DateTime.MinValue, and RunupDrawdown then returns Nothing for TimeToRecovery and
                ' TimeToNewPeak.
                mRU(i) = New RunupDrawdown(dr(RUDD_START), dr(RUDD_HIGH), dr(RUDD_LOW), dr(RUDD_END), GetDateOrNothing(dr, RUDD_RECOVERY), RunupDrawdown.Type.Runup)
            Next
        End If
        ' The drawdown table has the same columns and follows the same rules as the runup table.
        If (ddTable IsNot Nothing) Then
            ReDim mDD(ddTable.Rows.Count - 1)
            Dim dr As DataRow = Nothing
            For i As Integer = 0 To mDD.Length - 1
                dr = ddTable.Rows(i)
                mDD(i) = New RunupDrawdown(dr(RUDD_START), dr(RUDD_HIGH), dr(RUDD_LOW), dr(RUDD_END), GetDateOrNothing(dr, RUDD_RECOVERY), RunupDrawdown.Type.Drawdown)
            Next
        End If
        mInitialCapital = initCap
        mAnnualRiskFreeRate = riskFreeRate
        mSharpePeriodType = sharpePeriod
        mFormatter = theReportFormatter

        ' The conversion has to come first because CalculatePeriodReturnData works only on mEQ.
        If eqCurve IsNot Nothing Then
            MakeEquityCalcRecords(eqCurve)
            CalculatePeriodReturnData()
        End If

    End Sub


    Private Property MaxEquityDrawdown As Object

    ''' <summary>
    ''' Copies each equity-curve row into mEQ using the column names defined on ReportEquityBased.
    ''' The amount-change column is read as a running total and differenced into a per-bar change.
    ''' For example, cumulative values 0, 50 and 30 give changes of 0, 50 and −20, and the first
    ''' row's change is its cumulative value minus zero.
    ''' </summary>
    Private Sub MakeEquityCalcRecords(ByRef eqCurve As DataTable)

        Dim num As Integer = eqCurve.Rows.Count

        ' For an empty table num - 1 is −1, which gives an empty array, and
        ' CalculatePeriodReturnData then returns without doing any work.
        ReDim mEQ(num - 1)
        Dim dr As DataRow = Nothing
        Dim cumChg As Double = 0.0
        Dim chg As Double = 0.0

        For i As Integer = 0 To num - 1
            dr = eqCurve.Rows(i)
            mEQ(i).BarDate = dr.Item(ReportEquityBased.EQ_DATE)
            mEQ(i).Equity = dr.Item(ReportEquityBased.EQ_EQUITY)
            chg = CDbl(dr.Item(ReportEquityBased.EQ_AMTCHG))
            mEQ(i).Change = chg - cumChg
            ' cumChg is updated only after the subtraction, so the next row is differenced against
            ' this row's running total.
            cumChg = chg
            ' The percent change is taken as stored, not recomputed from the equity values.
            mEQ(i).PctChange = dr.Item(ReportEquityBased.EQ_PCTCHG)
        Next
    End Sub

    ''' <summary>
    ''' Reads a date cell that may hold DBNull or a value that does not convert to a date. Both
    ''' cases give DateTime.MinValue, which the rest of the class treats as no date.
    ''' </summary>
    Public Function GetDateOrNothing(ByVal dr As DataRow, ByVal f As String) As DateTime

        ' The DBNull test comes first because CDate of DBNull throws. The Try then covers values
        ' that are present but do not parse as dates.
        If dr.Item(f).GetType Is GetType(DBNull) Then
            Return DateTime.MinValue
        End If

        Try
            Return CDate(dr.Item(f))
        Catch ex As Exception
            Return DateTime.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Returns one periodic statistic by enum, taking it from mPR on the first request and caching
    ''' it in PeriodValues. It must be called after CalculatePeriodReturnData has filled mPR,
    ''' because an earlier call caches default values that later runs do not replace. Results come
    ''' back boxed: Double for most types and Integer for NumMonths and NumYears.
    ''' </summary>
    Public Function PeriodBasedResult(ByVal type As PeriodResultType) As Object

        ' The test uses Contains rather than the stored value, so a cached zero is returned as it
        ' is and not recomputed.
        If (PeriodValues.Contains(type) = False) Then
            Select Case type
                Case PeriodResultType.AverageAnnualReturn
                    PeriodValues(type) = AveragePeriodicReturn(pmStruct.Data.PeriodType.Annual)
                Case PeriodResultType.AverageMonthlyReturn
                    PeriodValues(type) = AveragePeriodicReturn(pmStruct.Data.PeriodType.Monthly)
                Case PeriodResultType.AverageWeeklyReturn
                    PeriodValues(type) = AveragePeriodicReturn(pmStruct.Data.PeriodType.Weekly)
                Case PeriodResultType.AverageDailyReturn
                    PeriodValues(type) = AveragePeriodicReturn(pmStruct.Data.PeriodType.Daily)
                Case PeriodResultType.AverageAnnualReturnPct
                    PeriodValues(type) = AveragePeriodicPctReturn(pmStruct.Data.PeriodType.Annual)
                Case PeriodResultType.AverageMonthlyReturnPct
                    PeriodValues(type) = AveragePeriodicPctReturn(pmStruct.Data.PeriodType.Monthly)
                Case PeriodResultType.AverageWeeklyReturnPct
                    PeriodValues(type) = AveragePeriodicPctReturn(pmStruct.Data.PeriodType.Weekly)
                Case PeriodResultType.AverageDailyReturnPct
                    PeriodValues(type) = AveragePeriodicPctReturn(pmStruct.Data.PeriodType.Daily)
                Case PeriodResultType.AverageAnnualFixedReturnPct
                    PeriodValues(type) = AveragePeriodicFixedPctReturn(pmStruct.Data.PeriodType.Annual)
                Case PeriodResultType.AverageMonthlyFixedReturnPct
                    PeriodValues(type) = AveragePeriodicFixedPctReturn(pmStruct.Data.PeriodType.Monthly)
                Case PeriodResultType.AverageWeeklyFixedReturnPct
                    PeriodValues(type) = AveragePeriodicFixedPctReturn(pmStruct.Data.PeriodType.Weekly)
                Case PeriodResultType.AverageDailyFixedReturnPct
                    PeriodValues(type) = AveragePeriodicFixedPctReturn(pmStruct.Data.PeriodType.Daily)
                Case PeriodResultType.StdDevAnnualReturn
                    PeriodValues(type) = StdDevPeriodicReturn(pmStruct.Data.PeriodType.Annual)
                Case PeriodResultType.StdDevDailyReturn
                    PeriodValues(type) = StdDevPeriodicReturn(pmStruct.Data.PeriodType.Daily)
                Case PeriodResultType.StdDevMonthlyReturn
                    PeriodValues(type) = StdDevPeriodicReturn(pmStruct.Data.PeriodType.Monthly)
                Case PeriodResultType.StdDevWeeklyReturn
                    PeriodValues(type) = StdDevPeriodicReturn(pmStruct.Data.PeriodType.Weekly)
                Case PeriodResultType.StdDevAnnualReturnPct
                    PeriodValues(type) = StdDevPeriodicPctReturn(pmStruct.Data.PeriodType.Annual)
                Case PeriodResultType.StdDevDailyReturnPct
                    PeriodValues(type) = StdDevPeriodicPctReturn(pmStruct.Data.PeriodType.Daily)
                Case PeriodResultType.StdDevMonthlyReturnPct
                    PeriodValues(type) = StdDevPeriodicPctReturn(pmStruct.Data.PeriodType.Monthly)
                Case PeriodResultType.StdDevWeeklyReturnPct
                    PeriodValues(type) = StdDevPeriodicPctReturn(pmStruct.Data.PeriodType.Weekly)
                Case PeriodResultType.StdDevAnnualFixedReturnPct
                    PeriodValues(type) = StdDevPeriodicFixedPctReturn(pmStruct.Data.PeriodType.Annual)
                Case PeriodResultType.StdDevDailyFixedReturnPct
                    PeriodValues(type) = StdDevPeriodicFixedPctReturn(pmStruct.Data.PeriodType.Daily)
                Case PeriodResultType.StdDevMonthlyFixedReturnPct
                    PeriodValues(type) = StdDevPeriodicFixedPctReturn(pmStruct.Data.PeriodType.Monthly)
                Case PeriodResultType.StdDevWeeklyFixedReturnPct
                    PeriodValues(type) = StdDevPeriodicFixedPctReturn(pmStruct.Data.PeriodType.Weekly)
                Case PeriodResultType.PctDaysProfitable
                    PeriodValues(type) = PctPeriodsProfitable(pmStruct.Data.PeriodType.Daily)
                Case PeriodResultType.PctMonthsProfitable
                    PeriodValues(type) = PctPeriodsProfitable(pmStruct.Data.PeriodType.Monthly)
                Case PeriodResultType.PctWeeksProfitable
                    PeriodValues(type) = PctPeriodsProfitable(pmStruct.Data.PeriodType.Weekly)
                Case PeriodResultType.PctYearsProfitable
                    PeriodValues(type) = PctPeriodsProfitable(pmStruct.Data.PeriodType.Annual)
                Case PeriodResultType.BestTwelveMonthPeriod
                    PeriodValues(type) = Best12MonthsAmt
                Case PeriodResultType.BestTwelveMonthPeriodPct
                    PeriodValues(type) = Best12MonthsPct
                Case PeriodResultType.WorstTwelveMonthPeriod
                    PeriodValues(type) = Worst12MonthsAmt
                Case PeriodResultType.WorstTwelveMonthPeriodPct
                    PeriodValues(type) = Worst12MonthsPct
                Case PeriodResultType.NumMonths
                    PeriodValues(type) = NumPeriods(pmStruct.Data.PeriodType.Monthly)
                Case PeriodResultType.NumYears
                    PeriodValues(type) = NumPeriods(pmStruct.Data.PeriodType.Annual)
                Case PeriodResultType.SharpeRatio
                    PeriodValues(type) = SharpeRatio
                Case PeriodResultType.CompoundAnnualReturn
                    PeriodValues(type) = CompoundReturnRate(pmStruct.Data.PeriodType.Annual)
                Case PeriodResultType.CompoundMonthlyReturn
                    PeriodValues(type) = CompoundReturnRate(pmStruct.Data.PeriodType.Monthly)
                Case PeriodResultType.KRatio
                    PeriodValues(type) = KRatio
                Case PeriodResultType.RRR
                    PeriodValues(type) = RRR
            End Select
        End If

        ' A Hashtable returns Nothing for a key that was never stored, and that is what any enum
        ' value without a case produces.
        Return PeriodValues(type)
    End Function

    ''' <summary>
    ''' Same caching pattern for the drawdown, runup and recovery figures, each copied straight from
    ''' mPR: amounts and percents as Double, dates as DateTime and the three time figures as
    ''' TimeSpan. Call it only after the calculation has run.
    ''' </summary>
    Public Function PeriodRUDDResult(ByVal type As PeriodRUDDResultType) As Object
        If (PeriodRUDDValues.Contains(type) = False) Then
            Select Case type
                Case PeriodRUDDResultType.MaxEquityDrawdown
                    PeriodRUDDValues(type) = mPR.MaxEquityDrawdown
                Case PeriodRUDDResultType.AvgEquityDrawdown
                    PeriodRUDDValues(type) = mPR.AvgEquityDrawdown
                Case PeriodRUDDResultType.StdDevEquityDrawdown
                    PeriodRUDDValues(type) = mPR.StdDevEquityDrawdown
                Case PeriodRUDDResultType.MaxEquityDrawdownDate
                    PeriodRUDDValues(type) = mPR.MaxEquityDrawdownDate
                Case PeriodRUDDResultType.MaxEquityPctDrawdown
                    PeriodRUDDValues(type) = mPR.MaxEquityPctDrawdown
                Case PeriodRUDDResultType.AvgEquityPctDrawdown
                    PeriodRUDDValues(type) = mPR.AvgEquityPctDrawdown
                Case PeriodRUDDResultType.StdDevEquityPctDrawdown
                    PeriodRUDDValues(type) = mPR.StdDevEquityPctDrawdown
                Case PeriodRUDDResultType.MaxEquityPctDrawdownDate
                    PeriodRUDDValues(type) = mPR.MaxEquityPctDrawdownDate
                Case PeriodRUDDResultType.MaxFixedEquityPctDrawdown
                    PeriodRUDDValues(type) = mPR.MaxFixedEquityPctDrawdown
                Case PeriodRUDDResultType.AvgFixedEquityPctDrawdown
                    PeriodRUDDValues(type) = mPR.AvgFixedEquityPctDrawdown
                Case PeriodRUDDResultType.StdDevFixedEquityPctDrawdown
                    PeriodRUDDValues(type) = mPR.StdDevFixedEquityPctDrawdown
                Case PeriodRUDDResultType.MaxFixedEquityPctDrawdownDate
                    PeriodRUDDValues(type) = mPR.MaxFixedEquityPctDrawdownDate
                Case PeriodRUDDResultType.MaxEquityRunup
                    PeriodRUDDValues(type) = mPR.MaxEquityRunup
                Case PeriodRUDDResultType.AvgEquityRunup
                    PeriodRUDDValues(type) = mPR.AvgEquityRunup
                Case PeriodRUDDResultType.StdDevEquityRunup
                    PeriodRUDDValues(type) = mPR.StdDevEquityRunup
                Case PeriodRUDDResultType.MaxEquityRunupDate
                    PeriodRUDDValues(type) = mPR.MaxEquityRunupDate
                Case PeriodRUDDResultType.MaxEquityPctRunup
                    PeriodRUDDValues(type) = mPR.MaxEquityPctRunup
                Case PeriodRUDDResultType.AvgEquityPctRunup
                    PeriodRUDDValues(type) = mPR.AvgEquityPctRunup
                Case PeriodRUDDResultType.StdDevEquityPctRunup
                    PeriodRUDDValues(type) = mPR.StdDevEquityPctRunup
                Case PeriodRUDDResultType.MaxEquityPctRunupDate
                    PeriodRUDDValues(type) = mPR.MaxEquityPctRunupDate
                Case PeriodRUDDResultType.MaxFixedEquityPctRunup
                    PeriodRUDDValues(type) = mPR.MaxFixedEquityPctRunup
                Case PeriodRUDDResultType.AvgFixedEquityPctRunup
                    PeriodRUDDValues(type) = mPR.AvgFixedEquityPctRunup
                Case PeriodRUDDResultType.StdDevFixedEquityPctRunup
                    PeriodRUDDValues(type) = mPR.StdDevFixedEquityPctRunup
                Case PeriodRUDDResultType.MaxFixedEquityPctRunupDate
                    PeriodRUDDValues(type) = mPR.MaxFixedEquityPctRunupDate
                Case PeriodRUDDResultType.AverageTimeToRecovery
                    PeriodRUDDValues(type) = mPR.AverageTimeToRecovery
                Case PeriodRUDDResultType.AverageTimeBetweenEquityPeaks
                    PeriodRUDDValues(type) = mPR.AverageTimeBetweenEquityPeaks
                Case PeriodRUDDResultType.LongestTimeBetweenEquityPeaks
                    PeriodRUDDValues(type) = mPR.LongestTimeBetweenEquityPeaks
            End Select
        End If

        Return PeriodRUDDValues(type)
    End Function

    ''' <summary>
    ''' Maps a period type to one of the four lists; any other value gives Nothing. The list itself
    ''' is returned, not a copy, and it is Nothing until CalculatePeriodData has run.
    ''' </summary>
    Public Function GetPeriodicData(ByVal typ As pmStruct.Data.PeriodType) As List(Of EquityPeriod)

        GetPeriodicData = Nothing
        Select Case typ
            Case pmStruct.Data.PeriodType.Daily
                GetPeriodicData = DailyData
            Case pmStruct.Data.PeriodType.Weekly
                GetPeriodicData = WeeklyData
            Case pmStruct.Data.PeriodType.Monthly
                GetPeriodicData = MonthlyData
            Case pmStruct.Data.PeriodType.Annual
                GetPeriodicData = AnnualData
        End Select

    End Function

    ''' <summary>
    ''' Converts the annual risk-free percent into a per-period fraction. For example, 5 with
    ''' Monthly gives 5 / (12 × 100) ≈ 0.0041667. A period type that is not listed keeps the default
    ''' divisor of 12 periods a year.
    ''' </summary>
    Private Function RiskFreePeriodicRate(ByVal pt As pmStruct.Data.PeriodType) As Double
        RiskFreePeriodicRate = mAnnualRiskFreeRate
        Dim numPeriodsInYear As Double = 12.0R
        Select Case pt
            Case pmStruct.Data.PeriodType.Annual
                numPeriodsInYear = 1.0R
            Case pmStruct.Data.PeriodType.Monthly
                numPeriodsInYear = 12.0R
            Case pmStruct.Data.PeriodType.Weekly
                numPeriodsInYear = 52.0R
            Case pmStruct.Data.PeriodType.Daily
                numPeriodsInYear = 365.0R
        End Select
        RiskFreePeriodicRate = RiskFreePeriodicRate / (numPeriodsInYear * 100.0R)
    End Function

    'compounded annual rate of return
    'AnnualReturn = c2 / c1 (annual return = ending capital for year / beginning capital for year
    Private Function CompoundReturnRate(ByVal typ As pmStruct.Data.PeriodType) As Double
        ' Returns the compound rate that CalcPeriodStats stored for the period. Any type other
        ' than Annual, Monthly or Weekly falls through to the daily rate, and the same fallback
        ' applies in the sibling lookups below.
        Select Case typ
            Case pmStruct.Data.PeriodType.Annual
                CompoundReturnRate = mPR.CompoundAnnualReturn
            Case pmStruct.Data.PeriodType.Monthly
                CompoundReturnRate = mPR.CompoundMonthlyReturn
            Case pmStruct.Data.PeriodType.Weekly
                CompoundReturnRate = mPR.CompoundWeeklyReturn
            Case Else
                CompoundReturnRate = mPR.CompoundDailyReturn
        End Select
    End Function

    ''' <summary>
    ''' The enum name of the period chosen for Sharpe, K ratio and RRR, for example "Monthly",
    ''' returned for labelling.
    ''' </summary>
    Public ReadOnly Property SharpeRatioPeriod As String
        Get
            Return mSharpePeriodType.ToString
        End Get
    End Property

    ''' <summary>
    ''' Computed by CalcPeriodStats from the chosen period's percent average and standard deviation.
    ''' It is NaN when that standard deviation is below 1e-7 in size.
    ''' </summary>
    Private ReadOnly Property SharpeRatio As Double
        Get
            Return mPR.SharpeRatio
        End Get
    End Property

    ''' <summary>
    ''' It is 0 when the chosen period list has fewer than four entries or its equity points lie
    ''' exactly on a straight line.
    ''' </summary>
    Private ReadOnly Property KRatio As Double
        Get
            Return mPR.KRatio
        End Get
    End Property

    ''' <summary>
    ''' It is NaN for an empty period list, and 0 when the ending capital is negative or the curve
    ''' has no retracement at all.
    ''' </summary>
    Private ReadOnly Property RRR As Double
        Get
            Return mPR.RRR
        End Get
    End Property

    'average annual portfolio rate of return
    'AverageAnnualReturn = m1 / n (annualized return = sum of monthly returns / number of months traded)
    Private Function AveragePeriodicReturn(ByVal typ As pmStruct.Data.PeriodType) As Double
        ' The mean dollar change per period, computed in CalcPeriodStats as the summed period
        ' changes divided by the number of entries. Partial first and last periods count as whole
        ' entries because their change is used unscaled.
        Select Case typ
            Case pmStruct.Data.PeriodType.Annual
                AveragePeriodicReturn = mPR.AverageAnnualReturn
            Case pmStruct.Data.PeriodType.Monthly
                AveragePeriodicReturn = mPR.AverageMonthlyReturn
            Case pmStruct.Data.PeriodType.Weekly
                AveragePeriodicReturn = mPR.AverageWeeklyReturn
            Case Else
                AveragePeriodicReturn = mPR.AverageDailyReturn
        End Select
    End Function

    Private Function AveragePeriodicPctReturn(ByVal typ As pmStruct.Data.PeriodType) As Double
        ' The mean of each period's change divided by that period's own starting equity, so large
        ' and small periods weigh equally.
        Select Case typ
            Case pmStruct.Data.PeriodType.Annual
                AveragePeriodicPctReturn = mPR.AverageAnnualReturnPct
            Case pmStruct.Data.PeriodType.Monthly
                AveragePeriodicPctReturn = mPR.AverageMonthlyReturnPct
            Case pmStruct.Data.PeriodType.Weekly
                AveragePeriodicPctReturn = mPR.AverageWeeklyReturnPct
            Case Else
                AveragePeriodicPctReturn = mPR.AverageDailyReturnPct
        End Select
    End Function

    Private Function AveragePeriodicFixedPctReturn(ByVal typ As pmStruct.Data.PeriodType) As Double
        ' The mean of each period's change divided by the first bar's equity, a base that stays
        ' the same for every period.
        Select Case typ
            Case pmStruct.Data.PeriodType.Annual
                AveragePeriodicFixedPctReturn = mPR.AverageAnnualFixedReturnPct
            Case pmStruct.Data.PeriodType.Monthly
                AveragePeriodicFixedPctReturn = mPR.AverageMonthlyFixedReturnPct
            Case pmStruct.Data.PeriodType.Weekly
                AveragePeriodicFixedPctReturn = mPR.AverageWeeklyFixedReturnPct
            Case Else
                AveragePeriodicFixedPctReturn = mPR.AverageDailyFixedReturnPct
        End Select
    End Function

    'average annual standard deviation of portfolio rate of return = s
    'StdDevAnnualReturn = squareroot(n*m2-(m1**2)/(n*(n-1))) (Portfolio Risk (annual volatility) = standard deviation of annual returns)
    Private Function StdDevPeriodicReturn(ByVal typ As pmStruct.Data.PeriodType) As Double
        ' The sample standard deviation, with an n − 1 divisor, of the period dollar changes. With
        ' a single period the divisor is zero and the value is NaN.
        Select Case typ
            Case pmStruct.Data.PeriodType.Annual
                StdDevPeriodicReturn = mPR.StdDevAnnualReturn
            Case pmStruct.Data.PeriodType.Monthly
                StdDevPeriodicReturn = mPR.StdDevMonthlyReturn
            Case pmStruct.Data.PeriodType.Weekly
                StdDevPeriodicReturn = mPR.StdDevWeeklyReturn
            Case Else
                StdDevPeriodicReturn = mPR.StdDevDailyReturn
        End Select
    End Function

    Private Function StdDevPeriodicPctReturn(ByVal typ As pmStruct.Data.PeriodType) As Double
        ' The same sample formula applied to the per-period percent changes; for the chosen period
        ' it is the denominator of the Sharpe ratio.
        Select Case typ
            Case pmStruct.Data.PeriodType.Annual
                StdDevPeriodicPctReturn = mPR.StdDevAnnualReturnPct
            Case pmStruct.Data.PeriodType.Monthly
                StdDevPeriodicPctReturn = mPR.StdDevMonthlyReturnPct
            Case pmStruct.Data.PeriodType.Weekly
                StdDevPeriodicPctReturn = mPR.StdDevWeeklyReturnPct
            Case Else
                StdDevPeriodicPctReturn = mPR.StdDevDailyReturnPct
        End Select
    End Function

    Private Function StdDevPeriodicFixedPctReturn(ByVal typ As pmStruct.Data.PeriodType) As Double
        ' The sample standard deviation of the fixed-base percent changes.
        Select Case typ
            Case pmStruct.Data.PeriodType.Annual
                StdDevPeriodicFixedPctReturn = mPR.StdDevAnnualFixedReturnPct
            Case pmStruct.Data.PeriodType.Monthly
                StdDevPeriodicFixedPctReturn = mPR.StdDevMonthlyFixedReturnPct
            Case pmStruct.Data.PeriodType.Weekly
                StdDevPeriodicFixedPctReturn = mPR.StdDevWeeklyFixedReturnPct
            Case Else
                StdDevPeriodicFixedPctReturn = mPR.StdDevDailyFixedReturnPct
        End Select
    End Function

    Private Function PctPeriodsProfitable(ByVal typ As pmStruct.Data.PeriodType) As Double
        ' The fraction, from 0 to 1, of periods whose summed change is above zero; a period with
        ' exactly zero change counts as unprofitable.
        Select Case typ
            Case pmStruct.Data.PeriodType.Annual
                PctPeriodsProfitable = mPR.PctYearsProfitable
            Case pmStruct.Data.PeriodType.Monthly
                PctPeriodsProfitable = mPR.PctMonthsProfitable
            Case pmStruct.Data.PeriodType.Weekly
                PctPeriodsProfitable = mPR.PctWeeksProfitable
            Case Else
                PctPeriodsProfitable = mPR.PctDaysProfitable
        End Select
    End Function

    ''' <summary>
    ''' Filled by CalcBestWorst12Months only when there are at least 12 monthly entries; otherwise
    ''' it stays 0.
    ''' </summary>
    Private ReadOnly Property Best12MonthsAmt As Double
        Get
            Return mPR.BestTwelveMonthReturn
        End Get
    End Property

    Private ReadOnly Property Best12MonthsPct As Double
        Get
            Return mPR.BestTwelveMonthReturnPct
        End Get
    End Property

    ''' <summary>
    ''' The worst figures are the lowest results among the same 12-entry windows, so they are
    ''' positive when every window made money.
    ''' </summary>
    Private ReadOnly Property Worst12MonthsAmt As Double
        Get
            Return mPR.WorstTwelveMonthReturn
        End Get
    End Property

    Private ReadOnly Property Worst12MonthsPct As Double
        Get
            Return mPR.WorstTwelveMonthReturnPct
        End Get
    End Property

    ''' <summary>
    ''' These counts are the list sizes taken at the start of CalcPeriodStats, so a month holding a
    ''' single bar counts as a full month.
    ''' </summary>
    Private Function NumPeriods(ByVal typ As pmStruct.Data.PeriodType) As Integer
        Select Case typ
            Case pmStruct.Data.PeriodType.Annual
                NumPeriods = mPR.NumYears
            Case pmStruct.Data.PeriodType.Monthly
                NumPeriods = mPR.NumMonths
            Case pmStruct.Data.PeriodType.Weekly
                NumPeriods = mPR.NumWeeks
            Case Else
                NumPeriods = mPR.NumDays
        End Select
    End Function

    ''' <summary>
    ''' Runs the full calculation once and returns the filled result. mEQ must not be Nothing. An
    ''' empty mEQ returns the result unchanged. mPR is reset first, so a second call on the same
    ''' instance gives the same result as the first.
    ''' </summary>
    Public Function CalculatePeriodReturnData() As pmStruct.pmData.PeriodResult
        If mEQ.Length = 0 Then
            Return mPR
        End If
        mPR = Nothing

        ' The registry flag is read once per run and passed down, so every step either writes or
        ' skips its debug files together.
        Dim bWriteDebugInfo As Boolean = WriteTTestDebugInfo()

        ' The four period lists are built first, because every later step reads them or the counts
        ' taken from them.
        CalculatePeriodData(mEQ)

        mFinalEquity = mEQ(mEQ.Length - 1).Equity

        ' The span is taken from ticks, so intraday bars give fractional days. A single bar, or
        ' bars that share one timestamp, give zero and skip the compound rates.
        Dim tDays = New TimeSpan(mEQ(mEQ.Length - 1).BarDate.Ticks - mEQ(0).BarDate.Ticks)
        mDays = tDays.TotalDays
        CalcPeriodStats(mInitialCapital, mFinalEquity, mDays, mSharpePeriodType, mAnnualRiskFreeRate, bWriteDebugInfo)
        ' This step needs mPR.NumMonths, which CalcPeriodStats sets, so it must follow that call.
        CalcBestWorst12Months(mInitialCapital)

        ' Drawdowns run before runups because the drawdown step clears the shared
        ' DrawDownRunup.txt debug file and the runup step appends to it.
        CalcDrawdownStats(bWriteDebugInfo)

        CalcRunupStats(bWriteDebugInfo)

        ' Rolling Sharpe values for 12, 24 and 36 entries of the chosen list are stored on the
        ' EquityPeriod objects, not in mPR. A window longer than the list is skipped.
        CalculateRollingSharpe(mSharpePeriodType, 12)
        CalculateRollingSharpe(mSharpePeriodType, 24)
        CalculateRollingSharpe(mSharpePeriodType, 36)

        Return mPR

    End Function

    ''' <summary>
    ''' Makes a single pass over the bars and cuts them into daily, weekly, monthly and annual
    ''' EquityPeriod entries. A period closes when the next bar falls in a different day, week,
    ''' month or year. The closing entry gets the previous bar's date as its end, the sum of its
    ''' bars' changes, its starting equity and the lowest bar equity seen. Bars must be in ascending
    ''' date order.
    ''' </summary>
    Private Sub CalculatePeriodData(ByRef eq() As pmStruct.pmData.EquityCalcRecord)

        If eq.Length = 0 Then
            Exit Sub
        End If

        ' The bFirst flags mark the first entry of each kind so that EquityPeriod pro-rates it;
        ' each flag is cleared when its first period closes.
        Dim bFirstMonthly As Boolean = True
        Dim bFirstAnnual As Boolean = True
        Dim bFirstWeekly As Boolean = True
        Dim bFirstDaily As Boolean = True
        'periodic variables
        Dim currDate As DateTime = eq(0).BarDate
        Dim dailyStart As DateTime = currDate
        Dim weeklyStart As DateTime = currDate
        Dim monthlyStart As DateTime = currDate
        Dim annualStart As DateTime = currDate
        ' baseEquity, the first bar's equity, is both the fixed base for every period's
        ' PctChangeFixed and the starting equity of the first period of each kind.
        Dim baseEquity As Double = eq(0).Equity
        Dim dailyChg As Double = 0.0
        Dim dailyPrevStart As Double = 1.0
        Dim dailyPrevStartFixed As Double = 1.0

        Dim monthlyChg As Double = 0.0
        Dim monthlyPrevStart As Double = 1.0
        Dim monthlyPrevStartFixed As Double = 1.0

        Dim annualChg As Double = 0.0
        Dim annualPrevStart As Double = 1.0
        Dim annualPrevStartFixed As Double = 1.0

        Dim weeklyChg As Double = 0.0
        Dim weeklyPrevStart As Double = 1.0
        Dim weeklyPrevStartFixed As Double = 1.0

        ' prevEquity holds the previous bar's equity, so a new period's starting equity is the
        ' closing bar equity of the period before it.
        Dim prevEquity As Double = baseEquity
        Dim dailyStartEquity As Double = baseEquity
        Dim monthlyStartEquity As Double = baseEquity
        Dim annualStartEquity As Double = baseEquity
        Dim weeklyStartEquity As Double = baseEquity
        ' Lows start at Double.MaxValue so that the first bar of a period always sets them.
        Dim monthlyLow As Double = Double.MaxValue
        Dim dailyLow As Double = Double.MaxValue
        Dim annualLow As Double = Double.MaxValue
        Dim weeklyLow As Double = Double.MaxValue

        ' The lists are recreated on each call, so a second run replaces the periods instead of
        ' appending to them. The new objects carry no rolling Sharpe values until
        ' CalculateRollingSharpe runs again.
        mDailyData = New List(Of EquityPeriod)
        mWeeklyData = New List(Of EquityPeriod)
        mMonthlyData = New List(Of EquityPeriod)
        mAnnualData = New List(Of EquityPeriod)

        For i = 0 To eq.Length - 1

            Dim barDate As DateTime = eq(i).BarDate
            Dim barEquity As Double = eq(i).Equity

            ' A year change closes the year, the month and the day together, since a new year is
            ' also a new month and a new day. The ElseIf chain means only one branch runs for a
            ' given bar.
            If (currDate.Year <> barDate.Year) Then
                '---end current year/month/day
                mAnnualData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Annual, annualStart, currDate, annualChg, baseEquity,
                                                 annualStartEquity, annualLow, bFirstAnnual, False))
                'record monthly info for easy lookup later
                mMonthlyData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Monthly, monthlyStart, currDate, monthlyChg, baseEquity,
                                                  monthlyStartEquity, monthlyLow, bFirstMonthly, False))
                mDailyData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Daily, dailyStart, currDate, dailyChg, baseEquity, dailyStartEquity, dailyLow,
                                                bFirstDaily, False))
                '---start new year/month/day
                '---daily
                dailyStart = barDate
                bFirstDaily = False
                dailyChg = 0.0
                dailyPrevStart = 1.0
                dailyPrevStartFixed = 1.0
                ' The new period starts from the previous bar's equity rather than this bar's,
                ' because this bar's change is added to it further down.
                dailyStartEquity = prevEquity
                dailyLow = Double.MaxValue
                '---monthly
                monthlyStart = barDate
                bFirstMonthly = False
                monthlyChg = 0.0
                monthlyPrevStart = 1.0
                monthlyPrevStartFixed = 1.0
                monthlyStartEquity = prevEquity
                monthlyLow = Double.MaxValue
                '---annual
                bFirstAnnual = False
                annualStart = barDate
                annualChg = 0.0
                annualPrevStart = 1.0
                annualPrevStartFixed = 1.0
                annualStartEquity = prevEquity
                annualLow = Double.MaxValue
            ElseIf currDate.Month <> barDate.Month Then

                'record monthly info for easy lookup later
                mMonthlyData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Monthly, monthlyStart, currDate, monthlyChg, baseEquity,
                                                  monthlyStartEquity, monthlyLow, bFirstMonthly, False))
                ' A month change within the same year closes the month and the day while the year
                ' stays open.
                mDailyData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Daily, dailyStart, currDate, dailyChg, baseEquity, dailyStartEquity, dailyLow,
                                               bFirstDaily, False))

                '---start new month
                '---daily
                dailyStart = barDate
                bFirstDaily = False
                dailyChg = 0.0
                dailyPrevStart = 1.0
                dailyPrevStartFixed = 1.0
                dailyStartEquity = prevEquity
                dailyLow = Double.MaxValue
                '---monthly
                monthlyStart = barDate
                bFirstMonthly = False
                monthlyChg = 0.0
                monthlyPrevStart = 1.0
                monthlyPrevStartFixed = 1.0
                monthlyStartEquity = prevEquity
                monthlyLow = Double.MaxValue
            ElseIf currDate.Day <> barDate.Day Then

                '---end day
                mDailyData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Daily, dailyStart, currDate, dailyChg, baseEquity, dailyStartEquity, dailyLow,
                                               bFirstDaily, False))
                '---start new day
                '---daily
                dailyStart = barDate
                ' A day change within the same month closes only the daily entry. Comparing the
                ' day of the month is enough here because the month and year tests above have
                ' already failed.
                bFirstDaily = False
                dailyChg = 0.0
                dailyPrevStart = 1.0
                dailyPrevStartFixed = 1.0
                dailyStartEquity = prevEquity
                dailyLow = Double.MaxValue
            End If


            ' Weeks run from Sunday to Saturday. A bar whose weekday number is lower than the
            ' previous bar's has crossed a Sunday, for example Friday (5) to Monday (1). A gap of
            ' seven or more whole days crosses one even when the weekday is the same or higher,
            ' for example Monday to the next Monday. This test is separate from the day, month and
            ' year chain because weeks do not nest inside months.
            If barDate.DayOfWeek < currDate.DayOfWeek Or (barDate.Subtract(currDate).Days >= 7) Then
                '---record weekly info for easy lookup later
                mWeeklyData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Weekly, weeklyStart, currDate, weeklyChg, baseEquity,
                                               weeklyStartEquity, weeklyLow, bFirstWeekly, False))
                '--start new week
                weeklyStart = barDate
                bFirstWeekly = False
                weeklyChg = 0.0
                weeklyPrevStart = 1.0
                weeklyPrevStartFixed = 1.0
                weeklyStartEquity = prevEquity
                weeklyLow = Double.MaxValue
            End If

            '---record cumulative changes
            Dim dChg As Double = eq(i).Change
            Dim dPctChg As Double = eq(i).PctChange
            ' The bar's change is added only after the boundary handling, so the bar that opens a
            ' period counts toward the new period alone.
            dailyChg += dChg
            dailyPrevStart *= dPctChg + 1.0
            dailyPrevStartFixed *= dChg / baseEquity + 1.0
            monthlyChg += dChg
            monthlyPrevStart *= dPctChg + 1.0
            monthlyPrevStartFixed *= dChg / baseEquity + 1.0
            annualChg += dChg
            annualPrevStart *= dPctChg + 1.0
            annualPrevStartFixed *= dChg / baseEquity + 1.0
            weeklyChg += dChg
            weeklyPrevStart *= dPctChg + 1.0
            weeklyPrevStartFixed *= dChg / baseEquity + 1.0

            '---record lows
            If barEquity < monthlyLow Then monthlyLow = barEquity
            ' Each open period tracks its lowest bar equity for EquityPeriod.Drawdown, and the bar
            ' that opened the period is included.
            If barEquity < annualLow Then annualLow = barEquity
            If barEquity < dailyLow Then dailyLow = barEquity
            If barEquity < weeklyLow Then weeklyLow = barEquity

            ' currDate is updated last because every boundary test compares the current bar with
            ' the previous one.
            currDate = barDate
            prevEquity = barEquity
        Next

        '---update data
        currDate = eq(eq.Length - 1).BarDate
        ' After the loop each kind still has one open period. Each is closed with bLastPeriod True
        ' and the last bar's date as its end, so even a single-bar curve yields one entry in every
        ' list. An entry that is both first and last is pro-rated at both ends.
        mAnnualData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Annual, annualStart, currDate, annualChg, baseEquity, annualStartEquity,
                                         annualLow, bFirstAnnual, True))
        'record monthly info for easy lookup later
        mMonthlyData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Monthly, monthlyStart, currDate, monthlyChg,
                                   baseEquity, monthlyStartEquity, monthlyLow, bFirstMonthly, True))
        mDailyData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Daily, dailyStart, currDate, dailyChg, baseEquity,
                                       dailyStartEquity, dailyLow, bFirstDaily, True))
        mWeeklyData.Add(New EquityPeriod(pmStruct.Data.PeriodType.Weekly, weeklyStart, currDate, weeklyChg, baseEquity,
                                                  weeklyStartEquity, weeklyLow, bFirstWeekly, True))
    End Sub

    ''' <summary>
    ''' Returns the live list rather than a copy. It is Nothing until CalculatePeriodData has run.
    ''' </summary>
    Public ReadOnly Property DailyData As List(Of EquityPeriod)
        Get
            Return mDailyData
        End Get
    End Property

    Public ReadOnly Property WeeklyData As List(Of EquityPeriod)
        Get
            Return mWeeklyData
        End Get
    End Property

    Public ReadOnly Property MonthlyData As List(Of EquityPeriod)
        Get
            Return mMonthlyData
        End Get
    End Property

    Public ReadOnly Property AnnualData As List(Of EquityPeriod)
        Get
            Return mAnnualData
        End Get
    End Property

    ''' <summary>
    ''' Fills mPR with the per-frequency averages, sample standard deviations, profitable fractions
    ''' and compound rates, plus the chosen period's Sharpe, K ratio and RRR. Each frequency runs in
    ''' its own Try, so a failure is logged and the others still run. Nothing is computed when the
    ''' period lists were never built.
    ''' </summary>
    Private Sub CalcPeriodStats(ByVal initCap As Double, ByVal finalEquity As Double, ByVal dDays As Double, ByVal sharpePeriod As pmStruct.Data.PeriodType,
                               ByVal annualRiskFreeRate As Double, Optional ByVal bWriteDebugInfo As Boolean = False)

        Dim vals As New List(Of String)
        Dim dailyEquityFile = "DailyEquity.txt"
        ' The peak and trough trackers start at the initial capital and only feed the debug
        ' columns; they change no result.
        Dim dailyPeakEquity = mInitialCapital
        Dim dailyStartTroughEquity = mInitialCapital

        Dim weeklyEquityFile = "WeeklyEquity.txt"
        Dim weeklyPeakEquity = mInitialCapital
        Dim weeklyStartTroughEquity = mInitialCapital

        Dim monthlyEquityFile = "MonthlyEquity.txt"
        Dim monthlyPeakEquity As Double = mInitialCapital
        Dim monthlyStartTroughEquity As Double = mInitialCapital

        Dim annuallyEquityFile = "AnnualEquity.txt"
        Dim annualPeakEquity As Double = mInitialCapital
        Dim annualStartTroughEquity As Double = mInitialCapital

        ' These counts also serve as the loop bounds below, and CalcBestWorst12Months and
        ' NumPeriods read them later.
        If (mDailyData IsNot Nothing) Then
            mPR.NumDays = mDailyData.Count
            mPR.NumWeeks = mWeeklyData.Count
            mPR.NumMonths = mMonthlyData.Count
            mPR.NumYears = mAnnualData.Count

            ' Debug mode clears each per-frequency file and writes one shared header row, so the
            ' data rows below must keep the same column order.
            If bWriteDebugInfo Then
                '------write daily equity
                pmError.PexErrorLog.ClearLog(Nothing, dailyEquityFile)
                pmError.PexErrorLog.ClearLog(Nothing, weeklyEquityFile)
                pmError.PexErrorLog.ClearLog(Nothing, monthlyEquityFile)
                pmError.PexErrorLog.ClearLog(Nothing, annuallyEquityFile)
                vals.Clear()
                vals.Add("Type")
                vals.Add("Bar")
                vals.Add("PeriodDate")
                vals.Add(ReportPeriodic.RUDD_START)
                vals.Add(ReportPeriodic.RUDD_END)
                vals.Add("Equity")
                vals.Add("Change")
                vals.Add("PctChange")
                vals.Add("PctChangeFixed")
                vals.Add("ProRateRatio")
                vals.Add("ProRatedChange")
                vals.Add("ProRatedPctChange")
                vals.Add("ProRatedPctChangeFixed")
                vals.Add("Return - RiskFreeRate")
                vals.Add("SumOfReturn")
                vals.Add("SumOfSqrOfReturn")
                vals.Add("PrevLow")
                vals.Add("Runup")
                vals.Add("PrevHigh")
                vals.Add("Drawdown")
                pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
            End If

            ' The sum variables are shared by all four blocks. The weekly, monthly and annual
            ' blocks reset them at their start, while the daily block relies on their initial
            ' zeros. The per-frequency excess-return sums appear only in the debug rows.
            Dim sumPeriodReturns As Double = 0.0R
            Dim sumPeriodPctReturns As Double = 0.0R
            Dim sumPeriodPctReturnsFixed As Double = 0.0R
            Dim stdDevPeriodReturns As Double = 0.0R
            Dim periodRiskFreeRate = 0.0R
            Dim retMinusRiskFreeRate = 0.0R
            Dim dailySumReturns = 0.0R
            Dim dailySumSqrReturns = 0.0R
            Dim weeklySumReturns = 0.0R
            Dim weeklySumSqrReturns = 0.0R
            Dim monthlySumReturns = 0.0R
            Dim monthlySumSqrReturns = 0.0R
            Dim annualSumReturns = 0.0R
            Dim annualSumSqrReturns = 0.0R
            Try
                '------daily calculations
                If (mPR.NumDays <> 0) Then
                    ' mean = r/n (average daily portfolio return)
                    ' std = square root of n(r2)-(r**2)/(n(n-1)) (standard deviation average daily portfolio return)
                    periodRiskFreeRate = annualRiskFreeRate / (365.0R * 100.0R)
                    ' The first pass sums the dollar, percent and fixed-percent changes and counts
                    ' days with a positive change. A day is one calendar date holding at least one
                    ' bar, so dates without bars are not counted.
                    For i = 0 To mPR.NumDays - 1
                        sumPeriodReturns += mDailyData(i).ProRatedChange
                        sumPeriodPctReturns += mDailyData(i).ProRatedPctChange
                        sumPeriodPctReturnsFixed += mDailyData(i).ProRatedPctChangeFixed
                        ' This is the excess over the per-day risk-free rate; for example, 0.001
                        ' minus 5 / 36500 ≈ 0.000863. It feeds only the debug sums.
                        retMinusRiskFreeRate = mDailyData(i).ProRatedPctChange - periodRiskFreeRate
                        dailySumReturns += retMinusRiskFreeRate
                        dailySumSqrReturns += (retMinusRiskFreeRate * retMinusRiskFreeRate)
                        ' The profitable count is turned into a fraction after the loop.
                        If (mDailyData(i).ProRatedChange > 0) Then mPR.PctDaysProfitable += 1.0R

                        ' The peak and trough only feed the debug runup and drawdown columns.
                        If (mDailyData(i).Equity > dailyPeakEquity) Then dailyPeakEquity = mDailyData(i).Equity
                        If (mDailyData(i).Equity < dailyStartTroughEquity) Then dailyStartTroughEquity = mDailyData(i).Equity

                        If bWriteDebugInfo Then
                            vals.Clear()
                            vals.Add("Daily")
                            vals.Add((i + 1).ToString)
                            vals.Add(mDailyData(i).StartDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mDailyData(i).TradingStartDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mDailyData(i).TradingEndDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mDailyData(i).Equity.ToString("#0.000000000"))
                            vals.Add(mDailyData(i).Change.ToString("#0.000000000"))
                            vals.Add(mDailyData(i).PctChange.ToString("#0.000000000"))
                            vals.Add(mDailyData(i).PctChangeFixed.ToString("#0.000000000"))
                            vals.Add(mDailyData(i).ProRatedRatio.ToString("#0.000000000"))
                            vals.Add(mDailyData(i).ProRatedChange.ToString("#0.000000000"))
                            vals.Add(mDailyData(i).ProRatedPctChange.ToString("#0.000000000"))
                            vals.Add(mDailyData(i).ProRatedPctChangeFixed.ToString("#0.000000000"))
                            vals.Add(retMinusRiskFreeRate.ToString("#0.000000000"))
                            vals.Add(dailySumReturns.ToString("#0.000000000"))
                            vals.Add(dailySumSqrReturns.ToString("#0.000000000"))
                            vals.Add(dailyStartTroughEquity.ToString("#0.000000000"))
                            vals.Add((mDailyData(i).Equity - dailyStartTroughEquity).ToString("#0.000000000"))
                            vals.Add(dailyPeakEquity.ToString("#0.000000000"))
                            vals.Add((mDailyData(i).Equity - dailyPeakEquity).ToString("#0.000000000"))
                            pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                        End If
                    Next
                    ' The averages divide by the number of entries, so a partial first or last day
                    ' weighs the same as a full one.
                    mPR.AverageDailyReturn = sumPeriodReturns / mPR.NumDays
                    mPR.AverageDailyReturnPct = sumPeriodPctReturns / mPR.NumDays
                    mPR.AverageDailyFixedReturnPct = sumPeriodPctReturnsFixed / mPR.NumDays
                    ' For example, 130 positive days out of 250 give 0.52, which the tables then
                    ' format as a percentage.
                    mPR.PctDaysProfitable = mPR.PctDaysProfitable / mPR.NumDays
                    ' The same sum variables are reset and reused to hold the squared deviations
                    ' of the second pass.
                    stdDevPeriodReturns = 0.0
                    sumPeriodPctReturnsFixed = 0.0
                    sumPeriodPctReturns = 0.0
                    ' A second pass is needed because the deviations depend on the means that were
                    ' just computed.
                    For i = 0 To mPR.NumDays - 1
                        stdDevPeriodReturns += System.Math.Pow(mDailyData(i).ProRatedChange - mPR.AverageDailyReturn, 2)
                        sumPeriodPctReturns += System.Math.Pow(mDailyData(i).ProRatedPctChange - mPR.AverageDailyReturnPct, 2)
                        sumPeriodPctReturnsFixed += System.Math.Pow(mDailyData(i).ProRatedPctChangeFixed - mPR.AverageDailyFixedReturnPct, 2)
                    Next
                    ' This is the sample standard deviation with n − 1 in the divisor. With a
                    ' single day the divisor is zero, and floating division gives NaN rather than
                    ' an exception; the square root of NaN is also NaN.
                    mPR.StdDevDailyReturn = System.Math.Sqrt(stdDevPeriodReturns / (mPR.NumDays - 1))
                    mPR.StdDevDailyReturnPct = System.Math.Sqrt(sumPeriodPctReturns / (mPR.NumDays - 1))
                    mPR.StdDevDailyFixedReturnPct = System.Math.Sqrt(sumPeriodPctReturnsFixed / (mPR.NumDays - 1))

                    ' The blank row and the six statistic rows written here fix the row numbers
                    ' that the spreadsheet formulas in the ratio block refer to.
                    If bWriteDebugInfo Then
                        vals.Clear()
                        pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                        vals.Add("Calculations")
                        pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                        vals.Clear()
                        vals.Add("AverageDailyReturn")
                        vals.Add(mPR.AverageDailyReturn.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                        vals.Clear()
                        vals.Add("AverageDailyReturnPct")
                        vals.Add(mPR.AverageDailyReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                        vals.Clear()
                        vals.Add("AverageDailyFixedReturnPct")
                        vals.Add(mPR.AverageDailyFixedReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevDailyReturn")
                        vals.Add(mPR.StdDevDailyReturn.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevDailyReturnPct")
                        vals.Add(mPR.StdDevDailyReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevDailyFixedReturnPct")
                        vals.Add(mPR.StdDevDailyFixedReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)
                    End If
                End If
            Catch ex As Exception
                ' Errors are logged and swallowed, so the weekly, monthly and annual blocks still
                ' run.
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Daily - " + ex.Message)
            End Try

            ' The weekly block repeats the daily steps with 52 periods a year for the risk-free
            ' rate, so a rate of 5 gives 5 / 5200 ≈ 0.000962 per week.
            Try
                '------write weekly equity
                If (mPR.NumWeeks <> 0) Then
                    ' mean = r/n (average weekly portfolio return)
                    ' std = square root of n(r2)-(r**2)/(n(n-1)) (standard deviation average weekly portfolio return)
                    periodRiskFreeRate = annualRiskFreeRate / (52.0R * 100.0R)
                    ' The sums are reset here because the daily block left them holding its
                    ' squared deviations.
                    sumPeriodReturns = 0.0
                    sumPeriodPctReturns = 0.0
                    sumPeriodPctReturnsFixed = 0.0
                    stdDevPeriodReturns = 0.0

                    For i = 0 To mPR.NumWeeks - 1
                        sumPeriodReturns += mWeeklyData(i).ProRatedChange
                        sumPeriodPctReturns += mWeeklyData(i).ProRatedPctChange
                        sumPeriodPctReturnsFixed += mWeeklyData(i).ProRatedPctChangeFixed
                        retMinusRiskFreeRate = mWeeklyData(i).ProRatedPctChange - periodRiskFreeRate
                        weeklySumReturns += retMinusRiskFreeRate
                        weeklySumSqrReturns += (retMinusRiskFreeRate * retMinusRiskFreeRate)
                        ' A week counts as profitable only when its summed change is above zero.
                        If (mWeeklyData(i).ProRatedChange > 0) Then mPR.PctWeeksProfitable += 1.0R

                        If (mWeeklyData(i).Equity > weeklyPeakEquity) Then weeklyPeakEquity = mWeeklyData(i).Equity
                        If (mWeeklyData(i).Equity < weeklyStartTroughEquity) Then weeklyStartTroughEquity = mWeeklyData(i).Equity

                        If bWriteDebugInfo Then
                            vals.Clear()
                            vals.Add("Weekly")
                            vals.Add((i + 1).ToString)
                            vals.Add(mWeeklyData(i).StartDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mWeeklyData(i).TradingStartDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mWeeklyData(i).TradingEndDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mWeeklyData(i).Equity.ToString("#0.000000000"))
                            vals.Add(mWeeklyData(i).Change.ToString("#0.000000000"))
                            vals.Add(mWeeklyData(i).PctChange.ToString("#0.000000000"))
                            vals.Add(mWeeklyData(i).PctChangeFixed.ToString("#0.000000000"))
                            vals.Add(mWeeklyData(i).ProRatedRatio.ToString("#0.000000000"))
                            vals.Add(mWeeklyData(i).ProRatedChange.ToString("#0.000000000"))
                            vals.Add(mWeeklyData(i).ProRatedPctChange.ToString("#0.000000000"))
                            vals.Add(mWeeklyData(i).ProRatedPctChangeFixed.ToString("#0.000000000"))
                            vals.Add(retMinusRiskFreeRate.ToString("#0.000000000"))
                            vals.Add(weeklySumReturns.ToString("#0.000000000"))
                            vals.Add(weeklySumSqrReturns.ToString("#0.000000000"))
                            vals.Add(weeklyStartTroughEquity.ToString("#0.000000000"))
                            vals.Add((mWeeklyData(i).Equity - weeklyStartTroughEquity).ToString("#0.000000000"))
                            vals.Add(weeklyPeakEquity.ToString("#0.000000000"))
                            vals.Add((mWeeklyData(i).Equity - weeklyPeakEquity).ToString("#0.000000000"))
                            pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                        End If
                    Next
                    mPR.AverageWeeklyReturn = sumPeriodReturns / mPR.NumWeeks
                    mPR.AverageWeeklyReturnPct = sumPeriodPctReturns / mPR.NumWeeks
                    mPR.AverageWeeklyFixedReturnPct = sumPeriodPctReturnsFixed / mPR.NumWeeks
                    mPR.PctWeeksProfitable = mPR.PctWeeksProfitable / mPR.NumWeeks
                    stdDevPeriodReturns = 0.0
                    sumPeriodPctReturnsFixed = 0.0
                    sumPeriodPctReturns = 0.0
                    For i = 0 To mPR.NumWeeks - 1
                        stdDevPeriodReturns += System.Math.Pow(mWeeklyData(i).ProRatedChange - mPR.AverageWeeklyReturn, 2)
                        sumPeriodPctReturns += System.Math.Pow(mWeeklyData(i).ProRatedPctChange - mPR.AverageWeeklyReturnPct, 2)
                        sumPeriodPctReturnsFixed += System.Math.Pow(mWeeklyData(i).ProRatedPctChangeFixed - mPR.AverageWeeklyFixedReturnPct, 2)
                    Next
                    ' With a single week the divisor is zero and all three results are NaN.
                    mPR.StdDevWeeklyReturn = System.Math.Sqrt(stdDevPeriodReturns / (mPR.NumWeeks - 1))
                    mPR.StdDevWeeklyReturnPct = System.Math.Sqrt(sumPeriodPctReturns / (mPR.NumWeeks - 1))
                    mPR.StdDevWeeklyFixedReturnPct = System.Math.Sqrt(sumPeriodPctReturnsFixed / (mPR.NumWeeks - 1))

                    If bWriteDebugInfo Then
                        vals.Clear()
                        pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                        vals.Add("Calculations")
                        pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                        vals.Clear()
                        vals.Add("AverageWeeklyReturn")
                        vals.Add(mPR.AverageWeeklyReturn.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                        vals.Clear()
                        vals.Add("AverageWeeklyReturnPct")
                        vals.Add(mPR.AverageWeeklyReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                        vals.Clear()
                        vals.Add("AverageWeeklyFixedReturnPct")
                        vals.Add(mPR.AverageWeeklyFixedReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevWeeklyReturn")
                        vals.Add(mPR.StdDevWeeklyReturn.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevWeeklyReturnPct")
                        vals.Add(mPR.StdDevWeeklyReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevWeeklyFixedReturnPct")
                        vals.Add(mPR.StdDevWeeklyFixedReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)
                    End If
                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Weekly - " + ex.Message)
            End Try

            ' The monthly block uses 12 periods a year, so a rate of 5 gives 5 / 1200 ≈ 0.0041667
            ' per month.
            Try
                '------write monthly equity
                If (mPR.NumMonths <> 0) Then
                    ' mean = r/n (average monthly portfolio return)
                    ' std = square root of n(r2)-(r**2)/(n(n-1)) (standard deviation average monthly portfolio return)
                    periodRiskFreeRate = annualRiskFreeRate / (12.0R * 100.0R)
                    sumPeriodReturns = 0.0
                    sumPeriodPctReturns = 0.0
                    sumPeriodPctReturnsFixed = 0.0
                    stdDevPeriodReturns = 0.0

                    For i = 0 To mPR.NumMonths - 1
                        sumPeriodReturns += mMonthlyData(i).ProRatedChange
                        sumPeriodPctReturns += mMonthlyData(i).ProRatedPctChange
                        sumPeriodPctReturnsFixed += mMonthlyData(i).ProRatedPctChangeFixed
                        retMinusRiskFreeRate = mMonthlyData(i).ProRatedPctChange - periodRiskFreeRate
                        monthlySumReturns += retMinusRiskFreeRate
                        monthlySumSqrReturns += (retMinusRiskFreeRate * retMinusRiskFreeRate)
                        ' Months without a bar are not in the list, so they neither lower the
                        ' profitable fraction nor count toward the average.
                        If (mMonthlyData(i).ProRatedChange > 0) Then mPR.PctMonthsProfitable += 1.0R

                        If (mMonthlyData(i).Equity > monthlyPeakEquity) Then monthlyPeakEquity = mMonthlyData(i).Equity
                        If (mMonthlyData(i).Equity < monthlyStartTroughEquity) Then monthlyStartTroughEquity = mMonthlyData(i).Equity

                        If bWriteDebugInfo Then
                            vals.Clear()
                            vals.Add("Monthly")
                            vals.Add((i + 1).ToString)
                            vals.Add(mMonthlyData(i).StartDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mMonthlyData(i).TradingStartDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mMonthlyData(i).TradingEndDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mMonthlyData(i).Equity.ToString("#0.000000000"))
                            vals.Add(mMonthlyData(i).Change.ToString("#0.000000000"))
                            vals.Add(mMonthlyData(i).PctChange.ToString("#0.000000000"))
                            vals.Add(mMonthlyData(i).PctChangeFixed.ToString("#0.000000000"))
                            vals.Add(mMonthlyData(i).ProRatedRatio.ToString("#0.000000000"))
                            vals.Add(mMonthlyData(i).ProRatedChange.ToString("#0.000000000"))
                            vals.Add(mMonthlyData(i).ProRatedPctChange.ToString("#0.000000000"))
                            vals.Add(mMonthlyData(i).ProRatedPctChangeFixed.ToString("#0.000000000"))
                            vals.Add(retMinusRiskFreeRate.ToString("#0.000000000"))
                            vals.Add(monthlySumReturns.ToString("#0.000000000"))
                            vals.Add(monthlySumSqrReturns.ToString("#0.000000000"))
                            vals.Add(monthlyStartTroughEquity.ToString("#0.000000000"))
                            vals.Add((mMonthlyData(i).Equity - monthlyStartTroughEquity).ToString("#0.000000000"))
                            vals.Add(monthlyPeakEquity.ToString("#0.000000000"))
                            vals.Add((mMonthlyData(i).Equity - monthlyPeakEquity).ToString("#0.000000000"))
                            pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                        End If
                    Next
                    ' For example, changes of 500, −200 and 300 over three months average 200.
                    mPR.AverageMonthlyReturn = sumPeriodReturns / mPR.NumMonths
                    mPR.AverageMonthlyReturnPct = sumPeriodPctReturns / mPR.NumMonths
                    mPR.AverageMonthlyFixedReturnPct = sumPeriodPctReturnsFixed / mPR.NumMonths
                    mPR.PctMonthsProfitable = mPR.PctMonthsProfitable / mPR.NumMonths
                    stdDevPeriodReturns = 0.0
                    sumPeriodPctReturnsFixed = 0.0
                    sumPeriodPctReturns = 0.0
                    For i = 0 To mPR.NumMonths - 1
                        stdDevPeriodReturns += System.Math.Pow(mMonthlyData(i).ProRatedChange - mPR.AverageMonthlyReturn, 2)
                        sumPeriodPctReturns += System.Math.Pow(mMonthlyData(i).ProRatedPctChange - mPR.AverageMonthlyReturnPct, 2)
                        sumPeriodPctReturnsFixed += System.Math.Pow(mMonthlyData(i).ProRatedPctChangeFixed - mPR.AverageMonthlyFixedReturnPct, 2)
                    Next
                    ' Continuing the example, the squared deviations 90000, 160000 and 10000 sum
                    ' to 260000; divided by 2 and rooted, that gives about 360.6.
                    mPR.StdDevMonthlyReturn = System.Math.Sqrt(stdDevPeriodReturns / (mPR.NumMonths - 1))
                    mPR.StdDevMonthlyReturnPct = System.Math.Sqrt(sumPeriodPctReturns / (mPR.NumMonths - 1))
                    mPR.StdDevMonthlyFixedReturnPct = System.Math.Sqrt(sumPeriodPctReturnsFixed / (mPR.NumMonths - 1))

                    If bWriteDebugInfo Then
                        vals.Clear()
                        pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                        vals.Add("Calculations")
                        pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                        vals.Clear()
                        vals.Add("AverageMonthlyReturn")
                        vals.Add(mPR.AverageMonthlyReturn.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                        vals.Clear()
                        vals.Add("AverageMonthlyReturnPct")
                        vals.Add(mPR.AverageMonthlyReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                        vals.Clear()
                        vals.Add("AverageMonthlyFixedReturnPct")
                        vals.Add(mPR.AverageMonthlyFixedReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevMonthlyReturn")
                        vals.Add(mPR.StdDevMonthlyReturn.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevMonthlyReturnPct")
                        vals.Add(mPR.StdDevMonthlyReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevMonthlyFixedReturnPct")
                        vals.Add(mPR.StdDevMonthlyFixedReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)
                    End If
                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Monthly - " + ex.Message)
            End Try
            '------write annual equity
            Try
                ' The annual block divides the rate by 100 only. When the data covers a single
                ' calendar year, the standard deviations are NaN.
                If (mPR.NumYears <> 0) Then
                    ' mean = r/n (average annual portfolio return)
                    ' std = square root of n(r2)-(r**2)/(n(n-1)) (std child average annual portfolio return)
                    periodRiskFreeRate = annualRiskFreeRate / (1.0R * 100.0R)
                    sumPeriodReturns = 0.0
                    sumPeriodPctReturns = 0.0
                    sumPeriodPctReturnsFixed = 0.0
                    stdDevPeriodReturns = 0.0

                    For i = 0 To mPR.NumYears - 1
                        sumPeriodReturns += mAnnualData(i).ProRatedChange
                        sumPeriodPctReturns += mAnnualData(i).ProRatedPctChange
                        sumPeriodPctReturnsFixed += mAnnualData(i).ProRatedPctChangeFixed
                        retMinusRiskFreeRate = mAnnualData(i).ProRatedPctChange - periodRiskFreeRate
                        annualSumReturns += retMinusRiskFreeRate
                        annualSumSqrReturns += (retMinusRiskFreeRate * retMinusRiskFreeRate)
                        ' Partial first and last years are judged on their own summed change, in
                        ' the same way as full years.
                        If (mAnnualData(i).ProRatedChange > 0) Then mPR.PctYearsProfitable += 1.0R

                        If (mAnnualData(i).Equity > annualPeakEquity) Then annualPeakEquity = mAnnualData(i).Equity
                        If (mAnnualData(i).Equity < annualStartTroughEquity) Then annualStartTroughEquity = mAnnualData(i).Equity

                        If bWriteDebugInfo Then
                            vals.Clear()
                            vals.Add("Annual")
                            vals.Add((i + 1).ToString)
                            vals.Add(mAnnualData(i).StartDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mAnnualData(i).TradingStartDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mAnnualData(i).TradingEndDate.ToString("yyyyMMdd HHmm"))
                            vals.Add(mAnnualData(i).Equity.ToString("#0.000000000"))
                            vals.Add(mAnnualData(i).Change.ToString("#0.000000000"))
                            vals.Add(mAnnualData(i).PctChange.ToString("#0.000000000"))
                            vals.Add(mAnnualData(i).PctChangeFixed.ToString("#0.000000000"))
                            vals.Add(mAnnualData(i).ProRatedRatio.ToString("#0.000000000"))
                            vals.Add(mAnnualData(i).ProRatedChange.ToString("#0.000000000"))
                            vals.Add(mAnnualData(i).ProRatedPctChange.ToString("#0.000000000"))
                            vals.Add(mAnnualData(i).ProRatedPctChangeFixed.ToString("#0.000000000"))
                            vals.Add(retMinusRiskFreeRate.ToString("#0.000000000"))
                            vals.Add(annualSumReturns.ToString("#0.000000000"))
                            vals.Add(annualSumSqrReturns.ToString("#0.000000000"))
                            vals.Add(annualStartTroughEquity.ToString("#0.000000000"))
                            vals.Add((mAnnualData(i).Equity - annualStartTroughEquity).ToString("#0.000000000"))
                            vals.Add(annualPeakEquity.ToString("#0.000000000"))
                            vals.Add((mAnnualData(i).Equity - annualPeakEquity).ToString("#0.000000000"))
                            pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
                        End If
                    Next
                    mPR.AverageAnnualReturn = sumPeriodReturns / mPR.NumYears
                    mPR.AverageAnnualReturnPct = sumPeriodPctReturns / mPR.NumYears
                    mPR.AverageAnnualFixedReturnPct = sumPeriodPctReturnsFixed / mPR.NumYears
                    mPR.PctYearsProfitable = mPR.PctYearsProfitable / mPR.NumYears
                    stdDevPeriodReturns = 0.0
                    sumPeriodPctReturnsFixed = 0.0
                    sumPeriodPctReturns = 0.0
                    For i = 0 To mPR.NumYears - 1
                        stdDevPeriodReturns += System.Math.Pow(mAnnualData(i).ProRatedChange - mPR.AverageAnnualReturn, 2)
                        sumPeriodPctReturns += System.Math.Pow(mAnnualData(i).ProRatedPctChange - mPR.AverageAnnualReturnPct, 2)
                        sumPeriodPctReturnsFixed += System.Math.Pow(mAnnualData(i).ProRatedPctChangeFixed - mPR.AverageAnnualFixedReturnPct, 2)
                    Next
                    mPR.StdDevAnnualReturn = System.Math.Sqrt(stdDevPeriodReturns / (mPR.NumYears - 1))
                    mPR.StdDevAnnualReturnPct = System.Math.Sqrt(sumPeriodPctReturns / (mPR.NumYears - 1))
                    mPR.StdDevAnnualFixedReturnPct = System.Math.Sqrt(sumPeriodPctReturnsFixed / (mPR.NumYears - 1))

                    If bWriteDebugInfo Then
                        vals.Clear()
                        pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
                        vals.Add("Calculations")
                        pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
                        vals.Clear()
                        vals.Add("AverageAnnualReturn")
                        vals.Add(mPR.AverageAnnualReturn.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
                        vals.Clear()
                        vals.Add("AverageAnnualReturnPct")
                        vals.Add(mPR.AverageAnnualReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
                        vals.Clear()
                        vals.Add("AverageAnnualFixedReturnPct")
                        vals.Add(mPR.AverageAnnualFixedReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevAnnualReturn")
                        vals.Add(mPR.StdDevAnnualReturn.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevAnnualReturnPct")
                        vals.Add(mPR.StdDevAnnualReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
                        vals.Clear()
                        vals.Add("StdDevAnnualFixedReturnPct")
                        vals.Add(mPR.StdDevAnnualFixedReturnPct.ToString("#0.000000000"))
                        pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)
                    End If
                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Annual - " + ex.Message)
            End Try

            Try
                ' A zero span skips the compound rates and leaves them at 0. Each rate is (final /
                ' initial)^(1 / number of periods) − 1, with weeks counted as days / 7, months as
                ' days / 30 and years as days / 365. For example, 100000 growing to 121000 over
                ' 730 days gives an annual rate of 1.21^(1/2) − 1 = 0.10 and a monthly rate of
                ' about 0.0079.
                If dDays <> 0.0R Then
                    mPR.CompoundDailyReturn = (finalEquity / initCap) ^ (1.0R / dDays) - 1.0R
                    mPR.CompoundWeeklyReturn = (finalEquity / initCap) ^ (1.0R / (dDays / 7.0R)) - 1.0R
                    mPR.CompoundMonthlyReturn = (finalEquity / initCap) ^ (1.0R / (dDays / 30.0R)) - 1.0R
                    mPR.CompoundAnnualReturn = (finalEquity / initCap) ^ (1.0R / (dDays / 365.0R)) - 1.0R
                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - CompoundReturns - " + ex.Message)
            End Try

            '---calculate Periodness Ratios
            Try
                ' Only the period chosen for Sharpe gets K ratio, RRR and Sharpe. They read the
                ' percent averages and standard deviations computed above, so this block must come
                ' after the four frequency blocks. For example, a monthly average of 0.01, a
                ' standard deviation of 0.02 and a 5% annual rate give (0.01 − 0.0041667) / 0.02 ≈
                ' 0.292.
                Select Case mSharpePeriodType
                    Case pmStruct.Data.PeriodType.Daily
                        mPR.KRatio = CalcKRatio("Daily", mDailyData, bWriteDebugInfo)
                        mPR.RRR = CalcRRR("Daily", mDailyData, initCap, bWriteDebugInfo)
                        mPR.SharpeRatio = CalcSharpeRatioOldVersion(mPR.StdDevDailyReturnPct, mPR.AverageDailyReturnPct, annualRiskFreeRate / (365.0R * 100.0R), bWriteDebugInfo)
                    Case pmStruct.Data.PeriodType.Weekly
                        mPR.KRatio = CalcKRatio("Weekly", mWeeklyData, bWriteDebugInfo)
                        mPR.RRR = CalcRRR("Weekly", mWeeklyData, initCap, bWriteDebugInfo)
                        mPR.SharpeRatio = CalcSharpeRatioOldVersion(mPR.StdDevWeeklyReturnPct, mPR.AverageWeeklyReturnPct, annualRiskFreeRate / (52.0R * 100.0R), bWriteDebugInfo)
                    Case pmStruct.Data.PeriodType.Monthly
                        mPR.KRatio = CalcKRatio("Monthly", mMonthlyData, bWriteDebugInfo)
                        mPR.RRR = CalcRRR("Monthly", mMonthlyData, initCap, bWriteDebugInfo)
                        mPR.SharpeRatio = CalcSharpeRatioOldVersion(mPR.StdDevMonthlyReturnPct, mPR.AverageMonthlyReturnPct, annualRiskFreeRate / (12.0R * 100.0R), bWriteDebugInfo)
                    Case pmStruct.Data.PeriodType.Annual
                        mPR.KRatio = CalcKRatio("Annual", mAnnualData, bWriteDebugInfo)
                        mPR.RRR = CalcRRR("Annual", mAnnualData, initCap, bWriteDebugInfo)
                        ' The annual risk-free rate is only divided by 100 because there is one
                        ' period per year.
                        mPR.SharpeRatio = CalcSharpeRatioOldVersion(mPR.StdDevAnnualReturnPct, mPR.AverageAnnualReturnPct, annualRiskFreeRate / (100.0R), bWriteDebugInfo)
                End Select
                ' The annualized Sharpe always uses the annual percent average and standard
                ' deviation, whatever period was chosen, and both tables always show it.
                mPR.AnnualizedSharpeRatio = CalcSharpeRatioOldVersion(mPR.StdDevAnnualReturnPct, mPR.AverageAnnualReturnPct, annualRiskFreeRate / (100.0R), False)

                ' Each frequency file is extended with a compound-rate row, a risk-free row and a
                ' Sharpe formula row. The row numbers assume the layout written above: a header,
                ' one row per period, a blank row, a Calculations row and six statistic rows. That
                ' puts the compound row at count + 10, the risk-free row at count + 11 and the
                ' percent standard deviation row at count + 8.
                If bWriteDebugInfo Then

                    'Each file contains a Row that writes cell formulas used to check calculations of the value in the SharpeRatio or CompoundXYZReturn row
                    vals.Clear()
                    vals.Add("CompoundDailyReturn")
                    vals.Add(mPR.CompoundDailyReturn.ToString("#0.000000000"))
                    vals.Add("")
                    vals.Add(finalEquity.ToString("#0.000000000"))
                    vals.Add(initCap.ToString("#0.000000000"))
                    vals.Add(dDays.ToString("#0.000000000"))
                    ' The check formula divides final equity in column D by initial capital in
                    ' column E and takes the root by the period count in column F, all on the same
                    ' row.
                    vals.Add("=Power(D" + (mDailyData.Count + 10).ToString + "/E" + (mDailyData.Count + 10).ToString + ",1/F" + (mDailyData.Count + 10).ToString + ") - 1")
                    pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)

                    vals.Clear()
                    vals.Add("RiskFreeRate")
                    vals.Add((annualRiskFreeRate / (365.0R * 100.0R)).ToString("#0.000000000"))
                    pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)

                    vals.Clear()
                    vals.Add("DailySharpe")
                    ' This is a spreadsheet check of (compound rate − risk-free rate) / percent
                    ' standard deviation, with all three values read from column B.
                    vals.Add("=(B" + (mDailyData.Count + 10).ToString + "-B" + (mDailyData.Count + 11).ToString + ")/B" + (mDailyData.Count + 8).ToString)
                    pmError.PexErrorLog.WriteTabbedData(vals, dailyEquityFile)

                    vals.Clear()
                    vals.Add("CompoundWeeklyReturn")
                    vals.Add(mPR.CompoundWeeklyReturn.ToString("#0.000000000"))
                    vals.Add("")
                    vals.Add(finalEquity.ToString("#0.000000000"))
                    vals.Add(initCap.ToString("#0.000000000"))
                    vals.Add((dDays / 7.0R).ToString("#0.000000000"))
                    vals.Add("=Power(D" + (mWeeklyData.Count + 10).ToString + "/E" + (mWeeklyData.Count + 10).ToString + ",1/F" + (mWeeklyData.Count + 10).ToString + ") - 1")
                    pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)

                    vals.Clear()
                    vals.Add("RiskFreeRate")
                    vals.Add((annualRiskFreeRate / (52.0R * 100.0R)).ToString("#0.000000000"))
                    pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)

                    vals.Clear()
                    vals.Add("WeeklySharpe")
                    vals.Add("=(B" + (mPR.NumWeeks + 10).ToString + "-B" + (mPR.NumWeeks + 11).ToString + ")/B" + (mPR.NumWeeks + 8).ToString)
                    pmError.PexErrorLog.WriteTabbedData(vals, weeklyEquityFile)

                    vals.Clear()
                    vals.Add("CompoundMonthlyReturn")
                    vals.Add(mPR.CompoundMonthlyReturn.ToString("#0.000000000"))
                    vals.Add("")
                    vals.Add(finalEquity.ToString("#0.000000000"))
                    vals.Add(initCap.ToString("#0.000000000"))
                    vals.Add((dDays / 30.0R).ToString("#0.000000000"))
                    vals.Add("=Power(D" + (mMonthlyData.Count + 10).ToString + "/E" + (mMonthlyData.Count + 10).ToString + ",1/F" + (mMonthlyData.Count + 10).ToString + ") - 1")
                    pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)

                    vals.Clear()
                    vals.Add("RiskFreeRate")
                    vals.Add((annualRiskFreeRate / (12.0R * 100.0R)).ToString("#0.000000000"))
                    pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)

                    vals.Clear()
                    vals.Add("MonthlySharpe")
                    vals.Add("=(B" + (mPR.NumMonths + 10).ToString + "-B" + (mPR.NumMonths + 11).ToString + ")/B" + (mPR.NumMonths + 8).ToString)
                    pmError.PexErrorLog.WriteTabbedData(vals, monthlyEquityFile)

                    vals.Clear()
                    vals.Add("CompoundAnnualReturn")
                    vals.Add(mPR.CompoundAnnualReturn.ToString("#0.000000000"))
                    vals.Add("")
                    vals.Add(finalEquity.ToString("#0.000000000"))
                    vals.Add(initCap.ToString("#0.000000000"))
                    vals.Add((dDays / 365.0R).ToString("#0.000000000"))
                    vals.Add("=Power(D" + (mAnnualData.Count + 10).ToString + "/E" + (mAnnualData.Count + 10).ToString + ",1/F" + (mAnnualData.Count + 10).ToString + ") - 1")
                    pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)

                    vals.Clear()
                    vals.Add("RiskFreeRate")
                    vals.Add((annualRiskFreeRate / (100.0R)).ToString("#0.000000000"))
                    pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)

                    vals.Clear()
                    vals.Add("AnnualSharpe")
                    vals.Add("=(B" + (mPR.NumYears + 10).ToString + "-B" + (mPR.NumYears + 11).ToString + ")/B" + (mPR.NumYears + 8).ToString)
                    pmError.PexErrorLog.WriteTabbedData(vals, annuallyEquityFile)

                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Ratios - " + ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Scans every run of 12 consecutive monthly entries for the best and worst dollar gain,
    ''' percent gain and gain relative to initial capital, recording the first entry's
    ''' TradingStartDate and the last entry's TradingEndDate. It needs at least 12 entries;
    ''' otherwise every twelve-month field stays at its default and the tables show blank dates.
    ''' Months without bars are missing from the list, so a window of 12 entries can span more than
    ''' 12 calendar months.
    ''' </summary>
    Private Sub CalcBestWorst12Months(ByVal initCap As Double)

        ' start is the index of the last entry in the first window.
        Dim start As Integer = 11
        Dim data As List(Of EquityPeriod) = MonthlyData
        If data.Count <= 11 Then Exit Sub

        '---get initial values
        If mPR.NumMonths < 11 Then start = mPR.NumMonths - 1
        ' The first window, entries 0 to 11, is measured from the initial capital, so its percent
        ' and fixed percent both divide by initCap, and it seeds the best and worst fields alike.
        ' For example, 100000 of initial capital and 112000 of equity after the twelfth entry give
        ' 12000 and 0.12.
        mPR.BestTwelveMonthReturn = data(start).Equity - initCap
        mPR.BestTwelveMonthReturnStart = data(0).TradingStartDate
        mPR.BestTwelveMonthReturnEnd = data(start).TradingEndDate
        mPR.BestTwelveMonthReturnPct = (data(start).Equity - initCap) / initCap
        mPR.BestTwelveMonthReturnPctStart = data(0).TradingStartDate
        mPR.BestTwelveMonthReturnPctEnd = data(start).TradingEndDate
        mPR.BestTwelveMonthFixedReturnPct = (data(start).Equity - initCap) / initCap
        mPR.BestTwelveMonthFixedReturnPctStart = data(0).TradingStartDate
        mPR.BestTwelveMonthFixedReturnPctEnd = data(start).TradingEndDate

        mPR.WorstTwelveMonthReturn = data(start).Equity - initCap
        mPR.WorstTwelveMonthReturnStart = data(0).TradingStartDate
        mPR.WorstTwelveMonthReturnEnd = data(start).TradingEndDate
        mPR.WorstTwelveMonthReturnPct = (data(start).Equity - initCap) / initCap
        mPR.WorstTwelveMonthReturnPctStart = data(0).TradingStartDate
        mPR.WorstTwelveMonthReturnPctEnd = data(start).TradingEndDate
        mPR.WorstTwelveMonthFixedReturnPct = (data(start).Equity - initCap) / initCap
        mPR.WorstTwelveMonthFixedReturnPctStart = data(0).TradingStartDate
        mPR.WorstTwelveMonthFixedReturnPctEnd = data(start).TradingEndDate

        '---compare with remaining months
        For i = 12 To mPR.NumMonths - 1

            'best net profit over a 12-month period
            If data(i).Equity - data(i - 11).StartingEquity > mPR.BestTwelveMonthReturn Then
                ' Window i covers entries i − 11 to i and is measured from the starting equity of
                ' its first entry, so i = 12 covers entries 1 to 12. A later window replaces the
                ' stored one only when it is strictly better, so ties keep the earliest.
                mPR.BestTwelveMonthReturn = data(i).Equity - data(i - 11).StartingEquity
                mPR.BestTwelveMonthReturnStart = data(i - 11).TradingStartDate
                mPR.BestTwelveMonthReturnEnd = data(i).TradingEndDate
            End If

            'best percent change over a 12-month period
            If ((data(i).Equity - data(i - 11).StartingEquity) / data(i - 11).StartingEquity) > mPR.BestTwelveMonthReturnPct Then
                ' The percent gain divides by the window's own starting equity. A zero starting
                ' equity gives an infinite or NaN ratio, and NaN never passes the comparison.
                mPR.BestTwelveMonthReturnPct = (data(i).Equity - data(i - 11).StartingEquity) / data(i - 11).StartingEquity
                mPR.BestTwelveMonthReturnPctStart = data(i - 11).TradingStartDate
                mPR.BestTwelveMonthReturnPctEnd = data(i).TradingEndDate
            End If

            'best percent change over a 12-month period vs initial capital
            If (((data(i).Equity - data(i - 11).StartingEquity) / initCap) > mPR.BestTwelveMonthFixedReturnPct) Then
                ' The fixed percent divides by initial capital instead, so every window is
                ' compared on the same base.
                mPR.BestTwelveMonthFixedReturnPct = (data(i).Equity - data(i - 11).StartingEquity) / initCap
                mPR.BestTwelveMonthFixedReturnPctStart = data(i - 11).TradingStartDate
                mPR.BestTwelveMonthFixedReturnPctEnd = data(i).TradingEndDate
            End If

            'worst net profit over a 12-month period
            If (data(i).Equity - data(i - 11).StartingEquity < mPR.WorstTwelveMonthReturn) Then
                ' The worst tests use strict less-than, so ties also keep the earliest window.
                mPR.WorstTwelveMonthReturn = data(i).Equity - data(i - 11).StartingEquity
                mPR.WorstTwelveMonthReturnStart = data(i - 11).TradingStartDate
                mPR.WorstTwelveMonthReturnEnd = data(i).TradingEndDate
            End If

            'worst percent change over a 12-month period
            If (((data(i).Equity - data(i - 11).StartingEquity) / data(i - 11).StartingEquity) < mPR.WorstTwelveMonthReturnPct) Then
                mPR.WorstTwelveMonthReturnPct = (data(i).Equity - data(i - 11).StartingEquity) / data(i - 11).StartingEquity
                mPR.WorstTwelveMonthReturnPctStart = data(i - 11).TradingStartDate
                mPR.WorstTwelveMonthReturnPctEnd = data(i).TradingEndDate
            End If

            'worst percent change over a 12-month period vs initial capital
            If (((data(i).Equity - data(i - 11).StartingEquity) / initCap) < mPR.WorstTwelveMonthFixedReturnPct) Then
                mPR.WorstTwelveMonthFixedReturnPct = (data(i).Equity - data(i - 11).StartingEquity) / initCap
                mPR.WorstTwelveMonthFixedReturnPctStart = data(i - 11).TradingStartDate
                mPR.WorstTwelveMonthFixedReturnPctEnd = data(i).TradingEndDate
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reduces the drawdown records to maximum, average and sample standard deviation in dollars,
    ''' as a fraction of the high and as a fraction of initial capital, and then adds the recovery
    ''' times. Drawdown amounts are negative and mPR starts at zero, so a maximum is recorded only
    ''' for a record below zero and the comparisons use less-than. This step also clears the debug
    ''' file that CalcRunupStats appends to.
    ''' </summary>
    Private Sub CalcDrawdownStats(ByVal bWriteDebugInfo As Boolean)

        Dim runupdrawdownFile As String = "DrawDownRunup.txt"
        Dim vals As New List(Of String)

        If bWriteDebugInfo Then
            pmError.PexErrorLog.ClearLog(Nothing, runupdrawdownFile)
            vals.Clear()
            vals.Add(ReportPeriodic.RUDD_START)
            vals.Add(ReportPeriodic.RUDD_END)
            vals.Add(ReportPeriodic.RUDD_RECOVERY)
            vals.Add("Type")
            vals.Add("PeriodAmt")
            vals.Add("MaxAmount")
            vals.Add("PeriodPct")
            vals.Add("MaxPct")
            vals.Add("PeriodFixedPct")
            vals.Add("MaxFixedPct")
            vals.Add("DaysToRecovery")
            vals.Add("DaysToNewPeak")
            pmError.PexErrorLog.WriteTabbedData(vals, runupdrawdownFile)
        End If

        Dim DDPctFixed = 0.0

        Try
            Try
                '------max equity drawdown
                For i = 0 To mDD.Length - 1
                    ' For example, records of −3000 and −5000 leave −5000 together with the second
                    ' record's EndDate.
                    If mDD(i).Amount < mPR.MaxEquityDrawdown Then
                        mPR.MaxEquityDrawdown = mDD(i).Amount
                        mPR.MaxEquityDrawdownDate = mDD(i).EndDate
                    End If

                    ' The percent drawdown is Amount / High, so a drop from 120 to 90 gives −0.25.
                    ' The largest percent can come from a different record than the largest
                    ' amount, which is why it keeps its own date.
                    If mDD(i).PctChange < mPR.MaxEquityPctDrawdown Then
                        mPR.MaxEquityPctDrawdown = mDD(i).PctChange
                        mPR.MaxEquityPctDrawdownDate = mDD(i).EndDate
                    End If

                    ' The fixed percent is the amount over initial capital, for example −5000 /
                    ' 100000 = −0.05.
                    DDPctFixed = mDD(i).Amount / mInitialCapital

                    If (DDPctFixed < mPR.MaxFixedEquityPctDrawdown) Then
                        mPR.MaxFixedEquityPctDrawdown = DDPctFixed
                        mPR.MaxFixedEquityPctDrawdownDate = mDD(i).EndDate
                    End If

                    ' The Avg fields hold running sums here and are divided further down.
                    mPR.AvgEquityDrawdown += mDD(i).Amount
                    mPR.AvgEquityPctDrawdown += mDD(i).PctChange
                    mPR.AvgFixedEquityPctDrawdown += DDPctFixed

                    If bWriteDebugInfo Then
                        vals.Clear()
                        vals.Add(mDD(i).StartDate.ToString("yyyyMMdd HHmm"))
                        vals.Add(mDD(i).EndDate.ToString("yyyyMMdd HHmm"))
                        vals.Add(mDD(i).RecoveryDate.ToString("yyyyMMdd HHmm"))
                        vals.Add("DD")
                        vals.Add(mDD(i).Amount.ToString("#0.000000000"))
                        vals.Add(mPR.MaxEquityDrawdown.ToString("#0.000000000"))
                        vals.Add(mDD(i).PctChange.ToString("#0.000000000"))
                        vals.Add(mPR.MaxEquityPctDrawdown.ToString("#0.000000000"))
                        vals.Add(DDPctFixed.ToString("#0.000000000"))
                        vals.Add(mPR.MaxFixedEquityPctDrawdown.ToString("#0.000000000"))
                        vals.Add(mDD(i).TimeToRecovery.TotalDays.ToString("#0"))
                        vals.Add(mDD(i).TimeToNewPeak.TotalDays.ToString("#0"))
                        pmError.PexErrorLog.WriteTabbedData(vals, runupdrawdownFile)
                    End If
                Next
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Loop Drawdowns - " + ex.Message)
            End Try

            If bWriteDebugInfo Then
                vals.Clear()
                pmError.PexErrorLog.WriteTabbedData(vals, runupdrawdownFile)
            End If

            Try
                'averages and standard deviations
                If mDD.Length <> 0 Then
                    ' With no drawdowns the division is skipped and the averages stay 0.
                    mPR.AvgEquityDrawdown /= mDD.Length
                    mPR.AvgEquityPctDrawdown /= mDD.Length
                    mPR.AvgFixedEquityPctDrawdown /= mDD.Length
                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Avg Drawdowns/Runups - " + ex.Message)
            End Try

            ' The standard deviations need the finished averages, which is why they use a second
            ' loop.
            Try
                'calculate standard deviation in a separate loop
                For i = 0 To mDD.Length - 1
                    mPR.StdDevEquityDrawdown += System.Math.Pow(mDD(i).Amount - mPR.AvgEquityDrawdown, 2)
                    mPR.StdDevEquityPctDrawdown += System.Math.Pow(mDD(i).PctChange - mPR.AvgEquityPctDrawdown, 2)
                    ' The fixed percent is recomputed here because DDPctFixed holds only the last
                    ' record's value after the first loop; zero initial capital gives 0.
                    DDPctFixed = If(mInitialCapital <> 0, mDD(i).Amount / mInitialCapital, 0.0R)
                    mPR.StdDevFixedEquityPctDrawdown += System.Math.Pow(DDPctFixed - mPR.AvgFixedEquityPctDrawdown, 2)
                Next
                ' With exactly one record the summed squared deviation is zero and is left as it
                ' is, giving 0 instead of a division by zero. With no records the sum is zero, and
                ' zero over −1 rooted is still zero.
                If mDD.Length <> 1 Then
                    mPR.StdDevEquityDrawdown = System.Math.Sqrt(mPR.StdDevEquityDrawdown / (mDD.Length - 1))
                    mPR.StdDevEquityPctDrawdown = System.Math.Sqrt(mPR.StdDevEquityPctDrawdown / (mDD.Length - 1))
                    mPR.StdDevFixedEquityPctDrawdown = System.Math.Sqrt(mPR.StdDevFixedEquityPctDrawdown / (mDD.Length - 1))
                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Drawdown/Runup StdDev - " + ex.Message)
            End Try

        Catch ex As Exception
            pmError.PexErrorLog.Write("Error CalculatePeriodData - Runup/Drawdown - " + ex.Message)
        End Try

        ' The recovery figures run in their own Try, so a failure in the statistics above does not
        ' stop them.
        Try
            mPR.AverageTimeToRecovery = CalcAvgTimeToRecovery()
            mPR.AverageTimeBetweenEquityPeaks = CalcAvgTimeToNewPeak()
            mPR.LongestTimeBetweenEquityPeaks = CalcMaxTimeToNewPeak()
        Catch ex As Exception
            pmError.PexErrorLog.Write("Error CalculatePeriodData - RecoveryTime - " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Longest time from drawdown start to recovery. The loop stops before the last entry, and with
    ''' fewer than two entries TimeSpan.Zero is returned.
    ''' </summary>
    Private Function CalcMaxTimeToNewPeak() As TimeSpan

        Dim nt = TimeSpan.Zero

        For i = 0 To mDD.Length - 2
            Dim t = mDD(i).TimeToNewPeak
            ' A record without a recovery date gives a zero TimeSpan, which never beats the
            ' running maximum.
            If Not IsNothing(t) AndAlso t.CompareTo(nt) > 0 Then
                nt = t
            End If
        Next
        Return nt

    End Function

    ''' <summary>
    ''' Averages TimeToNewPeak, the span from a drawdown's start to its recovery, over every
    ''' drawdown except the last, in whole seconds. For example, 10 and 20 days average to 15 days,
    ''' rebuilt as 1296000 seconds.
    ''' </summary>
    Private Function CalcAvgTimeToNewPeak() As TimeSpan

        Dim nSec As Long = 0
        Dim nValid As Integer = 0

        For i = 0 To mDD.Length - 2
            Dim t = mDD(i).TimeToNewPeak
            If Not IsNothing(t) Then
                nSec += CLng(t.TotalSeconds)
                nValid += 1
            End If
        Next
        If nValid <> 0 Then
            ' nSec / nValid is floating division, and CInt rounds it to the nearest second with
            ' halves going to even. The Integer range caps the average at about 68 years.
            Dim asec As Integer = CInt(nSec / nValid)
            Return New TimeSpan(0, 0, asec)
        Else
            Return TimeSpan.Zero
        End If
    End Function

    ''' <summary>
    ''' Uses the same averaging as CalcAvgTimeToNewPeak, but over TimeToRecovery, the span from each
    ''' drawdown's EndDate to its recovery, again leaving out the last record.
    ''' </summary>
    Private Function CalcAvgTimeToRecovery() As TimeSpan

        Dim nSec As Long = 0
        Dim nValid As Integer = 0

        For i = 0 To mDD.Length - 2
            Dim t = mDD(i).TimeToRecovery
            If Not IsNothing(t) Then
                nSec += CLng(t.TotalSeconds)
                nValid += 1
            End If
        Next
        If nValid <> 0 Then
            Dim asec As Integer = CInt(nSec / nValid)
            Return New TimeSpan(0, 0, asec)
        Else
            Return TimeSpan.Zero
        End If

    End Function

    ''' <summary>
    ''' Mirrors CalcDrawdownStats for runups. Runup amounts are positive, so the maxima use
    ''' greater-than against a zero start. It writes its header into DrawDownRunup.txt without
    ''' clearing the file, so it must run after CalcDrawdownStats. It produces no recovery times.
    ''' </summary>
    Private Sub CalcRunupStats(bWriteDebugInfo As Boolean)
        Dim runupdrawdownFile As String = "DrawDownRunup.txt"
        Dim vals As New List(Of String)

        If bWriteDebugInfo Then
            vals.Clear()
            vals.Add(ReportPeriodic.RUDD_START)
            vals.Add(ReportPeriodic.RUDD_END)
            vals.Add(ReportPeriodic.RUDD_RECOVERY)
            vals.Add("Type")
            vals.Add("PeriodAmt")
            vals.Add("MaxAmount")
            vals.Add("PeriodPct")
            vals.Add("MaxPct")
            vals.Add("PeriodFixedPct")
            vals.Add("MaxFixedPct")
            vals.Add("DaysToRecovery")
            vals.Add("DaysToNewPeak")
            pmError.PexErrorLog.WriteTabbedData(vals, runupdrawdownFile)
        End If

        Dim RUPctFixed = 0.0

        Try
            If bWriteDebugInfo Then
                vals.Clear()
                pmError.PexErrorLog.WriteTabbedData(vals, runupdrawdownFile)
            End If

            Try
                '------max equity runup
                For i = 0 To mRU.Length - 1
                    ' For example, runups of 2000 and 4500 leave 4500 together with that record's
                    ' EndDate.
                    If mRU(i).Amount > mPR.MaxEquityRunup Then
                        mPR.MaxEquityRunup = mRU(i).Amount
                        mPR.MaxEquityRunupDate = mRU(i).EndDate
                    End If

                    ' The runup percent is Amount / Low, so a rise from 90 to 120 gives about
                    ' 0.333.
                    If mRU(i).PctChange > mPR.MaxEquityPctRunup Then
                        mPR.MaxEquityPctRunup = mRU(i).PctChange
                        mPR.MaxEquityPctRunupDate = mRU(i).EndDate
                    End If

                    ' The fixed percent is the amount relative to initial capital, for example
                    ' 4500 / 100000 = 0.045.
                    RUPctFixed = mRU(i).Amount / mInitialCapital
                    If RUPctFixed > mPR.MaxFixedEquityPctRunup Then
                        mPR.MaxFixedEquityPctRunup = RUPctFixed
                        mPR.MaxFixedEquityPctRunupDate = mRU(i).EndDate
                    End If

                    mPR.AvgEquityRunup += mRU(i).Amount
                    mPR.AvgEquityPctRunup += mRU(i).PctChange
                    mPR.AvgFixedEquityPctRunup += RUPctFixed

                    If bWriteDebugInfo Then
                        vals.Clear()
                        vals.Add(mRU(i).StartDate.ToString("yyyyMMdd HHmm"))
                        vals.Add(mRU(i).EndDate.ToString("yyyyMMdd HHmm"))
                        vals.Add(mRU(i).RecoveryDate.ToString("yyyyMMdd HHmm"))
                        vals.Add("RU")
                        vals.Add(mRU(i).Amount.ToString("#0.000000000"))
                        vals.Add(mPR.MaxEquityRunup.ToString("#0.000000000"))
                        vals.Add(mRU(i).PctChange.ToString("#0.000000000"))
                        vals.Add(mPR.MaxEquityPctRunup.ToString("#0.000000000"))
                        vals.Add(RUPctFixed.ToString("#0.000000000"))
                        vals.Add(mPR.MaxFixedEquityPctRunup.ToString("#0.000000000"))
                        vals.Add(mRU(i).TimeToRecovery.TotalDays.ToString("#0"))
                        vals.Add(mRU(i).TimeToNewPeak.TotalDays.ToString("#0"))
                        pmError.PexErrorLog.WriteTabbedData(vals, runupdrawdownFile)
                    End If
                Next
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Loop Runups - " + ex.Message)
            End Try

            Try
                'averages and standard deviations
                If mRU.Length <> 0 Then
                    ' With no runups the division is skipped and the averages stay 0.
                    mPR.AvgEquityRunup /= mRU.Length
                    mPR.AvgEquityPctRunup /= mRU.Length
                    mPR.AvgFixedEquityPctRunup /= mRU.Length
                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Avg Drawdowns/Runups - " + ex.Message)
            End Try

            Try
                'calculate standard deviation in a separate loop
                For i = 0 To mRU.Length - 1
                    mPR.StdDevEquityRunup += System.Math.Pow(mRU(i).Amount - mPR.AvgEquityRunup, 2)
                    mPR.StdDevEquityPctRunup += System.Math.Pow(mRU(i).PctChange - mPR.AvgEquityPctRunup, 2)
                    RUPctFixed = If(mInitialCapital <> 0, mRU(i).Amount / mInitialCapital, 0.0R)
                    mPR.StdDevFixedEquityPctRunup += System.Math.Pow(RUPctFixed - mPR.AvgFixedEquityPctRunup, 2)
                Next
                ' With a single record the deviation stays 0 instead of dividing by zero.
                If mRU.Length <> 1 Then
                    mPR.StdDevEquityRunup = System.Math.Sqrt(mPR.StdDevEquityRunup / (mRU.Length - 1))
                    mPR.StdDevEquityPctRunup = System.Math.Sqrt(mPR.StdDevEquityPctRunup / (mRU.Length - 1))
                    mPR.StdDevFixedEquityPctRunup = System.Math.Sqrt(mPR.StdDevFixedEquityPctRunup / (mRU.Length - 1))
                End If
            Catch ex As Exception
                pmError.PexErrorLog.Write("Error CalculatePeriodData - Drawdown/Runup StdDev - " + ex.Message)
            End Try

        Catch ex As Exception
            pmError.PexErrorLog.Write("Error CalculatePeriodData - Runup/Drawdown - " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fits a least-squares line of period equity against period number 1 to n and returns slope /
    ''' (standard error of slope × n). For example, equities of 100, 110, 115 and 130 give a slope
    ''' of 9.5, residuals of 0.5, 1, −3.5 and 2, a standard error of √(17.5 / 2) / √5 ≈ 1.323 and a
    ''' K of 9.5 / (1.323 × 4) ≈ 1.80.
    ''' </summary>
    Private Function CalcKRatio(ByRef sPeriod As String, ByRef per As List(Of EquityPeriod), ByVal bWriteDebugInfo As Boolean) As Double
        'refer to KRatio.txt
        'N=COUNT(N4:N6)
        'y =G$1*I4
        'y3 =(1+N3)*N3/2
        'sumy =SUM(O4:O6)               --> could also use regular equity 
        'meany =B$1/$N$3              --> average time up to now
        'meanx =M$1/$N$3
        'b =SUM(R4:R6)/SUM(S4:S6)
        'a =M1-(P1*L1)
        'Error =(EqD9^0.5)/((S1)^0.5)
        'K =P1/(Q1*M1)
        'RRR =h/(A1*SQRT(i/A1))

        Dim npds As Integer = 0
        ' A missing list is treated the same as too few periods.
        If per Is Nothing Then Return 0.0
        npds = per.Count
        ' At least four points are required so that the n − 2 divisor of the standard error is at
        ' least 2.
        If npds < 4 Then Return 0.0

        Dim filename = "KRatio" + sPeriod + ".txt"
        Dim vals = New List(Of String)
        ' Holds one residual per period, filled further down.
        Dim residuals(npds - 1) As Double

        If bWriteDebugInfo Then
            pmError.PexErrorLog.ClearLog(Nothing, filename)
            vals.Clear()
            vals.Add("Period")
            vals.Add("Date")
            vals.Add("Equity")
            vals.Add("Equity Chg")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            ' The debug rows follow the layout the spreadsheet formulas expect: the header on row
            ' 1 and period k on row k + 1, with the period number in column A and the equity in
            ' column C.
            For i As Integer = 0 To npds - 1
                vals.Clear()
                vals.Add((i + 1).ToString)
                vals.Add(per(i).StartDate.ToString("yyyyMMdd"))
                vals.Add(per(i).Equity.ToString)
                vals.Add(per(i).Change.ToString)
                pmError.PexErrorLog.WriteTabbedData(vals, filename)
            Next
        End If

        ' The sum of the period numbers 1 to n; VB's / operator yields a Double even though both
        ' factors are Integers.
        Dim sumPeriodNums = (1 + npds) * npds / 2
        Dim sumEquity = 0.0
        For i As Integer = 0 To npds - 1
            sumEquity += per(i).Equity
        Next

        ' For example, with n = 4, sumPeriodNums is 10 and meanPeriodNum is 2.5.
        Dim meanPeriodNum = sumPeriodNums / npds
        Dim meanEquity = sumEquity / npds

        Dim sumCoDeviation = 0.0
        Dim sumPeriodDevSq = 0.0
        ' The sums of the cross deviations and of the squared period deviations give the slope,
        ' and the second sum depends only on n.
        For i As Integer = 0 To npds - 1
            sumCoDeviation += (i + 1 - meanPeriodNum) * (per(i).Equity - meanEquity)
            sumPeriodDevSq += (i + 1 - meanPeriodNum) ^ 2
        Next
        Dim slope = sumCoDeviation / sumPeriodDevSq
        ' The fitted line passes through the point of the two means, which fixes the intercept.
        Dim intercept = meanEquity - slope * meanPeriodNum

        ' The formula rows follow a blank row and a Formulas row, which puts Slope on row n + 4
        ' and its standard error on row n + 5. The K ratio formula refers to both and takes the
        ' last period number from A(n + 1).
        If bWriteDebugInfo Then
            vals.Clear()
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            vals.Add("")
            vals.Add("")
            vals.Add("Formulas")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("")
            vals.Add("Slope")
            vals.Add("=SLOPE(C2:C" + (npds + 1).ToString + ",A2:A" + (npds + 1).ToString + ")")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("")
            vals.Add("StdErr of Slope")
            vals.Add("=STEYX(C2:C" + (npds + 1).ToString + ",A2:A" + (npds + 1).ToString + ") / SQRT(DEVSQ(A2:A" + (npds + 1).ToString + "))")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("")
            vals.Add("KRatio")
            vals.Add("=C" + (npds + 4).ToString + "/(C" + (npds + 5).ToString + "*A" + (npds + 1).ToString + ")")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
        End If

        'Calculate standard error by calculating the points on the
        'regression line corresponding to each x data value, then
        'subtract these points from the y points to get the
        'residual, square the residuals and sum
        Dim sumResiduals = 0.0
        For i As Integer = 0 To npds - 1
            'get value on regression line
            residuals(i) = per(i).Equity - (slope * (i + 1) + intercept)
            sumResiduals += residuals(i)
        Next
        ' The residual mean is subtracted before squaring, so the sum measures the residuals'
        ' spread about their own mean.
        Dim meanResidual As Double = sumResiduals / npds
        Dim sumResidualDevSq As Double = 0.0
        For i As Integer = 0 To npds - 1
            sumResidualDevSq += (residuals(i) - meanResidual) ^ 2
        Next

        ' The standard error of the slope is √(residual sum of squares / (n − 2)) / √(sum of
        ' squared period deviations).
        Dim stdErrSlope As Double = Math.Sqrt(sumResidualDevSq / (npds - 2)) / Math.Sqrt(sumPeriodDevSq)

        ' A zero standard error, which happens when every point lies exactly on the line, returns
        ' 0 instead of dividing by zero.
        If stdErrSlope = 0.0 Then
            Return 0.0
        End If

        If bWriteDebugInfo Then
            vals.Clear()
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            vals.Add("Slope")
            vals.Add("StdErrSlope")
            vals.Add("NumPeriods")
            vals.Add("KRatio=Slope/(StdErrSlope*NumPeriods)")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add(slope.ToString)
            vals.Add(stdErrSlope.ToString)
            vals.Add(npds.ToString)
            vals.Add((slope / (stdErrSlope * npds)).ToString)
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
        End If

        ' Dividing by n as well as by the standard error scales K by the number of periods used.
        Return slope / (stdErrSlope * npds)

    End Function

    Private Function CalcKRatioSkippingNoTradeMonths(ByRef sPeriod As String, ByRef per As List(Of EquityPeriod), ByVal bWriteDebugInfo As Boolean) As Double
        'Count only months when there was a trade, skip months with no trades & valuations
        Dim npds As Integer = 0
        If per Is Nothing Then Return 0.0

        For i As Integer = 0 To per.Count - 1
            If (per(i).Change <> 0.0) Then npds += 1
        Next

        If npds < 4 Then Return 0.0

        Dim filename = "KRatio" + sPeriod + ".txt"
        Dim vals = New List(Of String)

        Dim idx As Integer = 0
        Dim residuals() As Double = New Double(npds - 1) {}
        If bWriteDebugInfo Then
            pmError.PexErrorLog.ClearLog(Nothing, filename)
            vals.Clear()
            vals.Add("Period")
            vals.Add("Date")
            vals.Add("Equity")
            vals.Add("Equity Chg")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            For i As Integer = 0 To per.Count - 1
                If (per(i).Change <> 0.0) Then
                    vals.Clear()
                    vals.Add((idx + 1).ToString)
                    vals.Add(per(i).StartDate.ToString("yyyyMMdd"))
                    vals.Add(per(i).Equity.ToString)
                    vals.Add(per(i).Change.ToString)
                    pmError.PexErrorLog.WriteTabbedData(vals, filename)
                    idx += 1
                End If
            Next
        End If

        Dim sumPeriodNums As Double = (1 + npds) * npds / 2.0R
        Dim sumEquity As Double = 0.0
        For i As Integer = 0 To per.Count - 1
            If (per(i).Change <> 0.0) Then
                sumEquity += per(i).Equity
            End If
        Next

        Dim meanPeriodNum As Double = sumPeriodNums / npds
        Dim meanEquity As Double = sumEquity / npds
        Dim sumCoDeviation As Double = 0.0
        Dim sumPeriodDevSq As Double = 0.0
        idx = 0
        For i As Integer = 0 To per.Count - 1
            If (per(i).Change <> 0.0) Then
                sumCoDeviation += (idx + 1 - meanPeriodNum) * (per(i).Equity - meanEquity)
                sumPeriodDevSq += Math.Pow(idx + 1 - meanPeriodNum, 2.0R)
                idx += 1
            End If
        Next

        Dim slope = sumCoDeviation / sumPeriodDevSq
        Dim intercept = meanEquity - slope * meanPeriodNum

        If bWriteDebugInfo Then
            vals.Clear()
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            vals.Add("")
            vals.Add("")
            vals.Add("Formulas")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("")
            vals.Add("Slope")
            vals.Add("=SLOPE(C2:C" + (npds + 1).ToString + ",A2:A" + (npds + 1).ToString + ")")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("")
            vals.Add("StdErr of Slope")
            vals.Add("=STEYX(C2:C" + (npds + 1).ToString + ",A2:A" + (npds + 1).ToString + ") / SQRT(DEVSQ(A2:A" + (npds + 1).ToString + "))")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("")
            vals.Add("KRatio")
            vals.Add("=C" + (npds + 4).ToString + "/(C" + (npds + 5).ToString + "*A" + (npds + 1).ToString + ")")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
        End If

        Dim sumResiduals As Double = 0.0
        idx = 0
        For i As Integer = 0 To per.Count - 1
            If (per(i).Change <> 0.0) Then
                residuals(idx) = per(i).Equity - (slope * (idx + 1) + intercept)
                sumResiduals += residuals(idx)
                idx += 1
            End If
        Next

        Dim meanResidual As Double = sumResiduals / npds
        Dim sumResidualDevSq As Double = 0.0
        For i As Integer = 0 To npds - 1
            sumResidualDevSq += Math.Pow(residuals(i) - meanResidual, 2.0R)
        Next

        Dim stdErrSlope As Double = Math.Sqrt(sumResidualDevSq / (npds - 2)) / Math.Sqrt(sumPeriodDevSq)
        If stdErrSlope = 0.0 Then
            Return 0.0
        End If

        If bWriteDebugInfo Then
            vals.Clear()
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            vals.Add("Slope")
            vals.Add("StdErrSlope")
            vals.Add("NumPeriods")
            vals.Add("KRatio=Slope/(StdErrSlope*NumPeriods)")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add(slope.ToString)
            vals.Add(stdErrSlope.ToString)
            vals.Add(npds.ToString)
            vals.Add((slope / (stdErrSlope * npds)).ToString)

            pmError.PexErrorLog.WriteTabbedData(vals, filename)
        End If

        Return slope / (stdErrSlope * npds)

    End Function

    ''' <summary>
    ''' The return-to-retracement ratio for one period list: the annualised compound return divided
    ''' by the mean per-period retracement. sPeriod selects the number of periods in a year and also
    ''' names the debug file. An empty or missing list gives NaN, a negative ending capital gives 0,
    ''' and a curve with no retracement reaches the end without a Return, so the function yields
    ''' 0.0.
    ''' </summary>
    Private Function CalcRRR(ByVal sPeriod As String, ByRef per As List(Of EquityPeriod), ByVal ic As Double, ByVal bWriteDebugInfo As Boolean) As Double

        Dim nPeriods As Integer = 0
        Dim periodInYear As Integer = 1
        Dim maxEq As Double
        Dim minEq As Double
        Dim refMaxEq() As Double
        Dim refMinEq() As Double
        Dim EqdevfromMaxEq As Double
        Dim EqdevfromMinEq As Double
        Dim Eqdev As Double
        Dim sumEqdev As Double
        Dim meanEqdev As Double

        ' NaN rather than 0 marks a list that has no periods at all.
        If per Is Nothing Then Return Double.NaN
        nPeriods = per.Count
        If nPeriods = 0 Then Return Double.NaN

        ReDim refMaxEq(nPeriods)
        ReDim refMinEq(nPeriods)

        Dim filename = "RRR" + sPeriod + ".txt"
        Dim vals = New List(Of String)
        If bWriteDebugInfo Then
            pmError.PexErrorLog.ClearLog(Nothing, filename)
            vals.Clear()
            vals.Add("Period")
            vals.Add("Date")
            vals.Add("Equity")
            vals.Add("EquityChange")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
        End If

        ' The summed period changes are the net profit over the whole list, which together with ic
        ' gives the ending capital.
        Dim EquityChangeSum As Double = 0.0
        For i As Integer = 0 To nPeriods - 1
            If bWriteDebugInfo Then
                vals.Clear()
                vals.Add((i + 1).ToString)
                vals.Add(per(i).StartDate.ToString("yyyyMMdd HHmm"))
                vals.Add(per(i).Equity.ToString("#0.000000000"))
                vals.Add(per(i).Change.ToString("#0.000000000"))
                pmError.PexErrorLog.WriteTabbedData(vals, filename)
            End If

            EquityChangeSum += per(i).Change
        Next

        ' An ending capital of exactly zero passes this test and makes the annualised return −1.
        If EquityChangeSum + ic < 0 Then Return 0
        Dim rraa As Double = 0.0

        ' The period string must match the names CalcPeriodStats passes; any other string,
        ' including "Annual", means one period per year.
        Select Case sPeriod
            Case "Daily"
                periodInYear = 365
            Case "Weekly"
                periodInYear = 52
            Case "Monthly"
                periodInYear = 12
            Case Else
                periodInYear = 1
        End Select

        ' For example, 24 monthly periods, ic of 100000 and a net of 21000 give 1.21^(1/(24/12)) −
        ' 1 = 0.10. nPeriods / periodInYear is floating division, so partial years are handled.
        rraa = ((EquityChangeSum + ic) / ic) ^ (1 / (nPeriods / periodInYear)) - 1

        ' The debug rows put np, ic, nPeriods and periodsInYear in column B on rows n + 3 to n +
        ' 6, and the formula row rebuilds the annualised return from those cells.
        If bWriteDebugInfo Then
            vals.Clear()
            vals.Add("raa=")
            vals.Add("(((np + ic) / ic) ^ (1 / (nPeriods / periodsInYear))) - 1")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("np=")
            vals.Add(EquityChangeSum.ToString)
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("ic=")
            vals.Add(ic.ToString)
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("nPeriods=")
            vals.Add(nPeriods.ToString)
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("periodsInYear=")
            vals.Add(periodInYear.ToString)
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("raa=")
            vals.Add(rraa.ToString)
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add("raa=")
            Dim strBase1 = "((B" + (nPeriods + 3).ToString + "+B" + (nPeriods + 4).ToString + ")/B" + (nPeriods + 4).ToString + ")"
            Dim strPower1 = "(1/(B" + (nPeriods + 5).ToString + "/B" + (nPeriods + 6).ToString + "))"
            vals.Add("=Power(" + strBase1 + "," + strPower1 + ") - 1")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
        End If

        ' The peak reference is the running maximum of equity from the start, seeded with the
        ' initial capital, so a curve that opens below it measures its retracement from ic. For
        ' example, ic of 100 and equities of 95, 110 and 104 give peaks of 100, 110 and 110.
        refMaxEq(0) = ic
        maxEq = ic
        For i As Integer = 0 To nPeriods - 1
            If per(i).Equity > maxEq Then
                refMaxEq(i) = per(i).Equity
                maxEq = per(i).Equity
            Else
                refMaxEq(i) = maxEq
            End If
        Next

        ' The trough reference is the minimum equity from each period to the end, found by
        ' scanning backwards. For example, equities of 95, 110 and 104 give troughs of 95, 104 and
        ' 104.
        refMinEq(nPeriods - 1) = per(nPeriods - 1).Equity
        minEq = per(nPeriods - 1).Equity
        For i As Integer = nPeriods - 1 To 0 Step -1
            If per(i).Equity < minEq Then
                refMinEq(i) = per(i).Equity
                minEq = per(i).Equity
            Else
                refMinEq(i) = minEq
            End If
        Next

        If bWriteDebugInfo Then
            vals.Clear()
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            vals.Add("Period")
            vals.Add("Date")
            vals.Add("Peak")
            vals.Add("Valley")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            For i As Integer = 0 To nPeriods - 1
                vals.Clear()
                vals.Add((i + 1).ToString)
                vals.Add(per(i).StartDate.ToString("yyyyMMdd HHmm"))
                vals.Add(refMaxEq(i).ToString("#0.000000000"))
                vals.Add(refMinEq(i).ToString("#0.000000000"))
                pmError.PexErrorLog.WriteTabbedData(vals, filename)
            Next
        End If

        ' sumEqdev accumulates only over periods whose peak and equity are both nonzero.
        sumEqdev = 0
        If bWriteDebugInfo Then
            vals.Clear()
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            vals.Add("Period")
            vals.Add("Date")
            vals.Add("Equity")
            vals.Add("Peak")
            vals.Add("Valley")
            vals.Add("mrpp")
            vals.Add("mrsl")
            vals.Add("mr")
            vals.Add("SumMR")

            pmError.PexErrorLog.WriteTabbedData(vals, filename)
        End If
        ' Each period's retracement is the larger of two values: its drop below the prior peak as
        ' a fraction of that peak, and the further fall still to come as a fraction of its own
        ' equity. For example, a peak of 120, equity of 108 and a later low of 100 give 0.10 and
        ' about 0.074, so 0.10 is used. Periods with a zero peak or zero equity are skipped but
        ' still count in the divisor below.
        For i As Integer = 0 To nPeriods - 1
            If refMaxEq(i) <> 0 And per(i).Equity <> 0 Then
                EqdevfromMaxEq = (refMaxEq(i) - per(i).Equity) / refMaxEq(i)

                EqdevfromMinEq = (per(i).Equity - refMinEq(i)) / per(i).Equity
                Eqdev = Math.Max(EqdevfromMaxEq, EqdevfromMinEq)

                If bWriteDebugInfo Then
                    vals.Clear()
                    vals.Add((i + 1).ToString)
                    vals.Add(per(i).StartDate.ToString("yyyyMMdd HHmm"))
                    vals.Add(per(i).Equity.ToString("#0.000000000"))
                    vals.Add(refMaxEq(i).ToString("#0.000000000"))
                    vals.Add(refMinEq(i).ToString("#0.000000000"))
                    vals.Add(EqdevfromMaxEq.ToString("#0.000000000"))
                    vals.Add(EqdevfromMinEq.ToString("#0.000000000"))
                    vals.Add(Eqdev.ToString("#0.000000000"))
                    vals.Add((sumEqdev + Eqdev).ToString("#0.000000000"))
                    pmError.PexErrorLog.WriteTabbedData(vals, filename)
                End If
                sumEqdev = sumEqdev + Eqdev
            End If
        Next
        ' The 1e-7 floor keeps a flat or steadily rising curve from dividing by a mean of zero.
        If sumEqdev > 1.0E-7 Then
            meanEqdev = sumEqdev / nPeriods
            If bWriteDebugInfo Then
                vals.Clear()
                pmError.PexErrorLog.WriteTabbedData(vals, filename)
                vals.Add("raa")
                vals.Add("SumMR")
                vals.Add("amr")
                vals.Add("RRR")
                pmError.PexErrorLog.WriteTabbedData(vals, filename)

                vals.Clear()
                vals.Add(rraa.ToString("#0.000000000"))
                vals.Add(sumEqdev.ToString("#0.000000000"))
                vals.Add(meanEqdev.ToString("#0.000000000"))
                vals.Add((rraa / meanEqdev).ToString("#0.000000000"))
                pmError.PexErrorLog.WriteTabbedData(vals, filename)
            End If
            ' For example, an annualised return of 0.10 and a mean retracement of 0.04 give an RRR
            ' of 2.5.
            Return rraa / meanEqdev
        End If

    End Function

    Private Function CalcSharpeRatio(ByVal dSumPctReturns As Double, ByVal dSumSqrPctReturns As Double, ByVal dNumPeriods As Double, Optional ByVal bWriteDebugInfo As Boolean = False) As Double
        If (dNumPeriods < 2.0R) Then
            Return Double.NaN
        End If

        Dim avgRetPct = dSumPctReturns / dNumPeriods
        Dim stdDevRetPct = Math.Sqrt(dNumPeriods * dSumSqrPctReturns - dSumPctReturns * dSumPctReturns / (dNumPeriods * (dNumPeriods - 1.0R)))
        Dim sharpe = avgRetPct / stdDevRetPct

        If bWriteDebugInfo Then
            Dim filename = "SharpeRatio.txt"
            Dim vals = New List(Of String)
            vals.Clear()
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            vals.Add("Sum of Pct Returns")
            vals.Add("Sum of Square of Pct Returns")
            vals.Add("Num Periods")
            vals.Add("Avg Ret Pct")
            vals.Add("StdDev Ret Pct")
            vals.Add("Sharpe Ratio")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add(dSumPctReturns.ToString("#0.000000000"))
            vals.Add(dSumSqrPctReturns.ToString("#0.000000000"))
            vals.Add(dNumPeriods.ToString("#0.000000000"))
            vals.Add(avgRetPct.ToString("#0.000000000"))
            vals.Add(stdDevRetPct.ToString("#0.000000000"))
            vals.Add(sharpe.ToString("#0.000000000"))
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
        End If

        Return sharpe

    End Function

    ''' <summary>
    ''' Computes excess return per unit of volatility, (average − risk-free) / standard deviation,
    ''' with all three values per period. It returns NaN when the standard deviation is below 1e-7
    ''' in size, and the division also gives NaN when the deviation is itself NaN, as it is for a
    ''' single period. Both CalcPeriodStats and CalculateRollingSharpe go through this function.
    ''' </summary>
    Private Function CalcSharpeRatioOldVersion(ByVal stddev As Double, ByVal avgretpct As Double, ByVal riskFreeRate As Double, Optional ByVal bWriteDebugInfo As Boolean = False) As Double
        If Math.Abs(stddev) < 1.0E-7 Then
            Return Double.NaN
        End If

        ' The debug rows are appended to SharpeRatio.txt on every call, and the file is never
        ' cleared here.
        If bWriteDebugInfo Then
            Dim filename = "SharpeRatio.txt"
            Dim vals = New List(Of String)
            vals.Clear()
            pmError.PexErrorLog.WriteTabbedData(vals, filename)
            vals.Add("StdDev Pct ")
            vals.Add("Compound Return")
            vals.Add("Risk Free Rate")
            vals.Add("SharpeRatio")
            vals.Add("SharpeRatio")
            pmError.PexErrorLog.WriteTabbedData(vals, filename)

            vals.Clear()
            vals.Add(stddev.ToString("#0.000000000"))
            vals.Add(avgretpct.ToString("#0.000000000"))
            vals.Add(riskFreeRate.ToString("#0.000000000"))
            vals.Add(((avgretpct - riskFreeRate) / stddev).ToString("#0.000000000"))
            vals.Add("=(B6-c6)/A6")

            pmError.PexErrorLog.WriteTabbedData(vals, filename)
        End If

        Return (avgretpct - riskFreeRate) / stddev

    End Function

    ''' <summary>
    ''' Slides a window of lookback consecutive entries over the chosen period list and stores a
    ''' Sharpe value on each window's last entry, keyed by lookback. Entries before index lookback −
    ''' 1 get no value for that lookback, so RollingSharpe throws for them. The period lists must
    ''' already have been built.
    ''' </summary>
    Friend Sub CalculateRollingSharpe(ByVal periodType As pmStruct.Data.PeriodType, ByVal lookback As Integer)

        ' A lookback of 1 or less is rejected because the standard deviation divides by lookback −
        ' 1.
        If lookback <= 1 Then Exit Sub

        Dim data = GetPeriodicData(periodType)
        ' A list shorter than the window gets no values at all.
        If data.Count < lookback Then Exit Sub
        Dim rfr = RiskFreePeriodicRate(periodType)

        ' Window i runs from entry i to entry i + lookback − 1, so 12 monthly entries with a
        ' lookback of 12 form exactly one window.
        For i As Integer = 0 To data.Count - lookback
            Dim retPct(lookback - 1) As Double,
                retPctSum As Double = 0.0,
                equityBegin As Double = 0.0,
                equityEnd As Double = 0.0,
                proRatioSum As Double = 0.0

            ' The first window grows from the initial capital, and each later window starts at the
            ' closing equity of the entry just before it.
            If i = 0 Then
                equityBegin = mInitialCapital
            Else
                equityBegin = data(i - 1).Equity
            End If


            '---collect pct chg for each period and sum to calculate avg
            For j As Integer = 0 To lookback - 1
                retPct(j) = data(i + j).ProRatedPctChange
                retPctSum += retPct(j)
                ' The pro-rate ratios add up to the window's length in periods, with partial first
                ' or last entries counting as fractions.
                proRatioSum += data(i + j).ProRatedRatio
                equityEnd = data(i + j).Equity
            Next

            '---calculate standard deviation
            Dim avgRetPct As Double = retPctSum / lookback
            Dim sumSqr As Double = 0.0R
            For j As Integer = 0 To lookback - 1
                sumSqr += Math.Pow(retPct(j) - avgRetPct, 2.0R)
            Next
            ' The sample standard deviation of the per-entry percent changes.
            Dim stdDevRetPct As Double = Math.Sqrt(sumSqr / (lookback - 1))

            '---calculate geometric compounded rate of return
            Dim rtRatio As Double = 0.0R
            ' The geometric per-period return is (end / begin)^(1 / periods) − 1. For example,
            ' 100000 growing to 112683 over 12 whole months gives about 0.01. With a zero starting
            ' equity or a zero ratio sum it stays 0.
            If (equityBegin <> 0.0R) And proRatioSum <> 0.0R Then
                rtRatio = ((equityEnd / equityBegin) ^ (1.0R / proRatioSum)) - 1.0R
            End If

            '---calculate sharpe ratio
            Dim sharpe As Double = CalcSharpeRatioOldVersion(stdDevRetPct, rtRatio, rfr, False)

            ' Continuing the example with a 0.02 standard deviation and a 5% annual rate, (0.01 −
            ' 0.0041667) / 0.02 ≈ 0.29 is stored on the twelfth entry. A repeat call for the same
            ' lookback replaces the stored value.
            data(i + lookback - 1).SetRollingSharpe(lookback, sharpe)
        Next

    End Sub


    ''' <summary>
    ''' Writes the number as text in the first cell of a title row.
    ''' </summary>
    Private Sub AddTitleRow(ByVal table As DataTable, ByVal titleID As Integer, ByVal columnCount As Integer)
        AddTitleRow(table, Convert.ToString(titleID), columnCount)
    End Sub

    ''' <summary>
    ''' Builds a row with the title in the first cell and empty strings in the rest. The table needs
    ''' at least columnCount columns, otherwise DataRowCollection.Add throws.
    ''' </summary>
    Private Sub AddTitleRow(ByVal table As DataTable, ByVal title As String, ByVal columnCount As Integer)
        Dim vals As New List(Of String)(columnCount)
        vals.Add(title)
        For i As Integer = 1 To columnCount - 1
            vals.Add(String.Empty)
        Next
        table.Rows.Add(vals.ToArray)
    End Sub

    ''' <summary>
    ''' Five cells in column order: label, amount, percent, percent of fixed capital and tooltip.
    ''' Every caller in this class passes String.Empty for the tooltip.
    ''' </summary>
    Private Sub AddDataRow(ByVal table As DataTable, ByVal cell1 As String, ByVal cell2 As String, _
                           ByVal cell3 As String, ByVal cell4 As String, ByVal cell5 As String)
        Dim vals As New List(Of String)(5)
        vals.Add(cell1)
        vals.Add(cell2)
        vals.Add(cell3)
        vals.Add(cell4)
        vals.Add(cell5)
        table.Rows.Add(vals.ToArray)
    End Sub

    ''' <summary>
    ''' Same as above, but with a numeric row ID as the label.
    ''' </summary>
    Private Sub AddDataRow(ByVal table As DataTable, ByVal cell1 As Integer, ByVal cell2 As String, _
                           ByVal cell3 As String, ByVal cell4 As String, ByVal cell5 As String)
        Dim vals As New List(Of String)(5)
        vals.Add(Convert.ToString(cell1))
        vals.Add(cell2)
        vals.Add(cell3)
        vals.Add(cell4)
        vals.Add(cell5)
        table.Rows.Add(vals.ToArray)
    End Sub

    Private Function valueToString(value As Double, formatStr As Globalization.CultureInfo) As String
        If Double.IsNaN(value) Then
            Return pmResources.Properties.Resources.DISPLAY_NOT_AVAILABLE
        End If
        Return value.ToString(formatStr)
    End Function

    ''' <summary>
    ''' Builds the same five-column results table as MakeEquityResultsTable, but labels the rows
    ''' with the ID_REPORT_ constants instead of resource text. It reads mPR directly, so
    ''' CalculatePeriodReturnData must have run first; otherwise every cell shows a default value.
    ''' </summary>
    Public Function MakeEquityTableRaw() As DataTable
        Dim dtEqCurve As New DataTable
        Call initGridEqResults(dtEqCurve)

        dtEqCurve.TableName = "EquityResults"
        ' bDisplayApr blanks the fixed-capital maximum, date and 12-month cells when initial
        ' capital is zero. The fixed average and standard deviation cells are filled either way.
        Dim bDisplayApr As Boolean = mInitialCapital <> 0.0R

        '------Return Analysis - Annual Returns---------------------------------------
        AddTitleRow(dtEqCurve, ID_REPORT_RETURN_ANALYSIS, 5)
        AddTitleRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_ANNUAL_RETURNS, 5)
        AddDataRow(dtEqCurve, ID_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AverageAnnualReturn, ""), _
                    mFormatter.FormatPercentage(mPR.AverageAnnualReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.AverageAnnualFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_STANDARD_DEVIATION, mFormatter.FormatCurrency(mPR.StdDevAnnualReturn, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevAnnualReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevAnnualFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_ANNUALIZED_SHARPE_RATIO, mFormatter.Format(mPR.AnnualizedSharpeRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        ' The Sharpe, K ratio and RRR rows appear only under the section whose period matches
        ' mSharpePeriodType. The annual branch adds only K ratio and RRR, because the annualized
        ' Sharpe row above already covers it.
        If mSharpePeriodType = pmStruct.Data.PeriodType.Annual Then
            AddDataRow(dtEqCurve, ID_REPORT_KRATIO, mFormatter.Format(mPR.KRatio, 4, ""), _
                      String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, ID_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(mPR.RRR, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        End If
        '----Return Analysis - Monthly Returns-----------------------------------------------------
        AddTitleRow(dtEqCurve, ID_REPORT_MONTHLY_RETURNS, 5)
        AddDataRow(dtEqCurve, ID_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AverageMonthlyReturn, ""), _
                    mFormatter.FormatPercentage(mPR.AverageMonthlyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.AverageMonthlyFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevMonthlyReturn, 4, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevMonthlyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevMonthlyFixedReturnPct, ""), _
                    String.Empty)
        If mSharpePeriodType = pmStruct.Data.PeriodType.Monthly Then
            AddDataRow(dtEqCurve, ID_REPORT_SHARPE_RATIO, mFormatter.Format(mPR.SharpeRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, ID_REPORT_KRATIO, mFormatter.Format(mPR.KRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, ID_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(mPR.RRR, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        End If
        '----Return Analysis - Weekly Returns-----------------------------------------------------
        AddTitleRow(dtEqCurve, ID_REPORT_WEEKLY_RETURNS, 5)
        AddDataRow(dtEqCurve, ID_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AverageWeeklyReturn, ""), _
                    mFormatter.FormatPercentage(mPR.AverageWeeklyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.AverageWeeklyFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevWeeklyReturn, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevWeeklyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevWeeklyFixedReturnPct, ""), _
                    String.Empty)
        If mSharpePeriodType = pmStruct.Data.PeriodType.Weekly Then
            AddDataRow(dtEqCurve, ID_REPORT_SHARPE_RATIO, mFormatter.Format(mPR.SharpeRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, ID_REPORT_KRATIO, mFormatter.Format(mPR.KRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, ID_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(mPR.RRR, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        End If
        '----Return Analysis - Daily Returns-----------------------------------------------------
        AddTitleRow(dtEqCurve, ID_REPORT_DAILY_RETURNS, 5)
        AddDataRow(dtEqCurve, ID_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AverageDailyReturn, ""), _
                    mFormatter.FormatPercentage(mPR.AverageDailyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.AverageDailyFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevDailyReturn, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevDailyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevDailyFixedReturnPct, ""), _
                    String.Empty)
        If mSharpePeriodType = pmStruct.Data.PeriodType.Daily Then
            AddDataRow(dtEqCurve, ID_REPORT_SHARPE_RATIO, mFormatter.Format(mPR.SharpeRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, ID_REPORT_KRATIO, mFormatter.Format(mPR.KRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, ID_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(mPR.RRR, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        End If

        'best, worst 12 months
        Dim strdate As String
        Dim strpct As String
        Dim strpctfixed As String
        ' In this table the date row comes first and carries the ID, followed by an unlabelled row
        ' with the amounts; MakeEquityResultsTable puts the amounts first.
        AddTitleRow(dtEqCurve, ID_REPORT_BLANK_CELL, 5)

        ' A start date still at DateTime.MinValue means fewer than 12 monthly entries were found,
        ' and the cell is left empty.
        strdate = If(mPR.BestTwelveMonthReturnStart > DateTime.MinValue, _
            mFormatter.Format(mPR.BestTwelveMonthReturnStart, ""), String.Empty)
        strpct = If(mPR.BestTwelveMonthReturnPctStart > DateTime.MinValue, _
            mFormatter.Format(mPR.BestTwelveMonthReturnPctStart, ""), String.Empty)
        strpctfixed = If(bDisplayApr AndAlso (mPR.BestTwelveMonthFixedReturnPctStart > DateTime.MinValue), _
            mFormatter.Format(mPR.BestTwelveMonthFixedReturnPctStart, ""), String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_BEST_12MONTH_PERIOD_WITH_START_DATE, strdate, strpct, strpctfixed, String.Empty)

        strdate = mFormatter.FormatCurrency(mPR.BestTwelveMonthReturn, "")
        strpct = mFormatter.FormatPercentage(mPR.BestTwelveMonthReturnPct, "")
        strpctfixed = If(bDisplayApr, mFormatter.FormatPercentage(mPR.BestTwelveMonthFixedReturnPct, ""), String.Empty)
        AddDataRow(dtEqCurve, String.Empty, strdate, strpct, strpctfixed, String.Empty)

        strdate = If(mPR.WorstTwelveMonthReturnStart > DateTime.MinValue, _
            mFormatter.Format(mPR.WorstTwelveMonthReturnStart, ""), String.Empty)
        strpct = If(mPR.WorstTwelveMonthReturnPctStart > DateTime.MinValue, _
            mFormatter.Format(mPR.WorstTwelveMonthReturnPctStart, ""), String.Empty)
        strpctfixed = If(bDisplayApr AndAlso (mPR.WorstTwelveMonthFixedReturnPctStart > DateTime.MinValue), _
            mFormatter.Format(mPR.WorstTwelveMonthFixedReturnPctStart, ""), String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_WORST_12MONTH_PERIOD_WITH_START_DATE, strdate, strpct, strpctfixed, String.Empty)

        strdate = mFormatter.FormatCurrency(mPR.WorstTwelveMonthReturn, "")
        strpct = mFormatter.FormatPercentage(mPR.WorstTwelveMonthReturnPct, "")
        strpctfixed = If(bDisplayApr, mFormatter.FormatPercentage(mPR.WorstTwelveMonthFixedReturnPct, ""), String.Empty)
        AddDataRow(dtEqCurve, String.Empty, strdate, strpct, strpctfixed, String.Empty)

        '------Equity Analysis - Equity Drawdown--------------------------------------
        AddTitleRow(dtEqCurve, ID_REPORT_BLANK_CELL, 5)
        AddTitleRow(dtEqCurve, ID_REPORT_EQUITY_ANALYSIS, 5)
        AddTitleRow(dtEqCurve, ID_REPORT_EQUITY_DROPDOWN, 5)
        AddDataRow(dtEqCurve, ID_REPORT_MAXIMUM, mFormatter.FormatCurrency(mPR.MaxEquityDrawdown, ""), _
                mFormatter.FormatPercentage(mPR.MaxEquityPctDrawdown, ""), _
                If(bDisplayApr, mFormatter.FormatPercentage(mPR.MaxFixedEquityPctDrawdown, ""), String.Empty), _
                String.Empty)
        ' The date cells stay empty when no drawdown set a maximum, because the dates are then
        ' still DateTime.MinValue.
        AddDataRow(dtEqCurve, ID_REPORT_MAXIMUM_DRAWDOWN_DATE, If(mPR.MaxEquityDrawdownDate > DateTime.MinValue, mFormatter.Format(mPR.MaxEquityDrawdownDate, ""), String.Empty), _
                    If(mPR.MaxEquityPctDrawdownDate > DateTime.MinValue, mFormatter.Format(mPR.MaxEquityPctDrawdownDate, ""), String.Empty), _
                    If(bDisplayApr AndAlso (mPR.MaxFixedEquityPctDrawdownDate > DateTime.MinValue), _
                    mFormatter.Format(mPR.MaxFixedEquityPctDrawdownDate, ""), String.Empty), _
                    String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AvgEquityDrawdown, ""), _
                    mFormatter.FormatPercentage(mPR.AvgEquityPctDrawdown, ""), _
                    mFormatter.FormatPercentage(mPR.AvgFixedEquityPctDrawdown, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevEquityDrawdown, ""), _
                   mFormatter.FormatPercentage(mPR.StdDevEquityPctDrawdown, ""), _
                   mFormatter.FormatPercentage(mPR.StdDevFixedEquityPctDrawdown, ""), _
                   String.Empty)

        '------Equity Analysis - Equity Runup--------------------------------------
        AddTitleRow(dtEqCurve, ID_REPORT_EQUITY_RUNUP, 5)
        AddDataRow(dtEqCurve, ID_REPORT_MAXIMUM, mFormatter.FormatCurrency(mPR.MaxEquityRunup, ""), _
                    mFormatter.FormatPercentage(mPR.MaxEquityPctRunup, ""), _
                    If(bDisplayApr, mFormatter.FormatPercentage(mPR.MaxFixedEquityPctRunup, ""), String.Empty), _
                    String.Empty)
        ' The runup dates in this table use DateTime.ToShortDateString with the current culture
        ' rather than the formatter.
        AddDataRow(dtEqCurve, ID_REPORT_MAXIMUM_RUNUP_DATE, If(mPR.MaxEquityRunupDate > DateTime.MinValue, mPR.MaxEquityRunupDate.ToShortDateString, String.Empty), _
                    If(mPR.MaxEquityPctRunupDate > DateTime.MinValue, mPR.MaxEquityPctRunupDate.ToShortDateString, String.Empty), _
                    If(bDisplayApr AndAlso (mPR.MaxFixedEquityPctRunupDate > DateTime.MinValue), mPR.MaxFixedEquityPctRunupDate.ToShortDateString, String.Empty), _
                    String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AvgEquityRunup, ""), _
                    mFormatter.FormatPercentage(mPR.AvgEquityPctRunup, ""), _
                    mFormatter.FormatPercentage(mPR.AvgFixedEquityPctRunup, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevEquityRunup, ""), _
                   mFormatter.FormatPercentage(mPR.StdDevEquityPctRunup, ""), _
                   mFormatter.FormatPercentage(mPR.StdDevFixedEquityPctRunup, ""), _
                   String.Empty)

        '-------New recovery data
        '------Equity Analysis - Average Time To Recovery--------------------------------------
        AddDataRow(dtEqCurve, ID_REPORT_AVERAGE_TIME_TO_RECOVERY_DAYS, Convert.ToString(Convert.ToInt32(mPR.AverageTimeToRecovery.TotalDays)), _
                   String.Empty, String.Empty, String.Empty)

        'Average Time Between Equity Peaks
        AddDataRow(dtEqCurve, ID_REPORT_AVERAGE_TIME_BETWEEN_EQUITY_PEAKS_DAYS, Convert.ToString(Convert.ToInt32(mPR.AverageTimeBetweenEquityPeaks.TotalDays)), _
                   String.Empty, String.Empty, String.Empty)

        'Longest Time Between Equity Peaks
        AddDataRow(dtEqCurve, ID_REPORT_LONGEST_TIME_BETWEEN_EQUITY_PEAKS_DAYS, Convert.ToString(Convert.ToInt32(mPR.LongestTimeBetweenEquityPeaks.TotalDays)), _
                   String.Empty, String.Empty, String.Empty)

        '------Equity Analysis - Percent periods traded profitably--------------------------
        AddTitleRow(dtEqCurve, ID_REPORT_BLANK_CELL, 5)
        ' In this table the profitable fractions and the compound rates go into the third column,
        ' the percent column, while MakeEquityResultsTable puts them in the second.
        AddDataRow(dtEqCurve, ID_REPORT_PERCENT_YEARS_PROFITABLE, String.Empty, _
                    mFormatter.FormatPercentage(mPR.PctYearsProfitable, ""), _
                    String.Empty, String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_PERCENT_MONTH_PROFITABLE, String.Empty, _
                    mFormatter.FormatPercentage(mPR.PctMonthsProfitable, ""), _
                    String.Empty, String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_PERCENT_WEEKS_PROFITABLE, String.Empty, _
                    mFormatter.FormatPercentage(mPR.PctWeeksProfitable, ""), _
                    String.Empty, String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_PERCENT_DAYS_PROFITABLE, String.Empty, _
                    mFormatter.FormatPercentage(mPR.PctDaysProfitable, ""), _
                    String.Empty, String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_COMPOUNDED_ANNUAL_RETURN, String.Empty, _
                    mFormatter.FormatPercentage(mPR.CompoundAnnualReturn, ""), _
                    String.Empty, String.Empty)
        AddDataRow(dtEqCurve, ID_REPORT_COMPOUNDED_MONTHLY_RETURN, String.Empty, _
                    mFormatter.FormatPercentage(mPR.CompoundMonthlyReturn, ""), _
                    String.Empty, String.Empty)

        Return dtEqCurve

    End Function

    ''' <summary>
    ''' Builds the display table from mPR with localized labels from the resource strings, in the
    ''' five string columns set up by initGridEqResults. Its sections are the annual, monthly,
    ''' weekly and daily returns, then the best and worst 12-month windows, then drawdown, runup and
    ''' recovery times, and finally the profitable fractions and compound rates. It must be called
    ''' after CalculatePeriodReturnData.
    ''' </summary>
    Public Function MakeEquityResultsTable() As DataTable
        Dim dtEqCurve As New DataTable
        Call initGridEqResults(dtEqCurve)

        dtEqCurve.TableName = "EquityResults"
        ' Initial capital of zero blanks the fixed-capital maximum, date and 12-month cells.
        Dim bDisplayApr As Boolean = mInitialCapital <> 0.0R

        '------Return Analysis -------------------------------------------------------
        AddTitleRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_RETURN_ANALYSIS, 5)

        '------Return Analysis - Annual Returns---------------------------------------
        AddTitleRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_ANNUAL_RETURNS, 5)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AverageAnnualReturn, ""), _
                    mFormatter.FormatPercentage(mPR.AverageAnnualReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.AverageAnnualFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevAnnualReturn, 4, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevAnnualReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevAnnualFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_ANNUALIZED_SHARPE_RATIO, mFormatter.Format(mPR.AnnualizedSharpeRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        If mSharpePeriodType = pmStruct.Data.PeriodType.Annual Then
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_KRATIO, mFormatter.Format(mPR.KRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(mPR.RRR, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        End If
        '----Return Analysis - Monthly Returns-----------------------------------------------------
        AddTitleRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_MONTHLY_RETURNS, 5)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AverageMonthlyReturn, ""), _
                    mFormatter.FormatPercentage(mPR.AverageMonthlyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.AverageMonthlyFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevMonthlyReturn, 4, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevMonthlyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevMonthlyFixedReturnPct, ""), _
                    String.Empty)
        If mSharpePeriodType = pmStruct.Data.PeriodType.Monthly Then
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO, mFormatter.Format(mPR.SharpeRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_KRATIO, mFormatter.Format(mPR.KRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(mPR.RRR, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        End If
        '----Return Analysis - Weekly Returns-----------------------------------------------------
        AddTitleRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_WEEKLY_RETURNS, 5)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AverageWeeklyReturn, ""), _
                    mFormatter.FormatPercentage(mPR.AverageWeeklyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.AverageWeeklyFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevWeeklyReturn, 4, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevWeeklyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevWeeklyFixedReturnPct, ""), _
                    String.Empty)
        If mSharpePeriodType = pmStruct.Data.PeriodType.Weekly Then
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO, mFormatter.Format(mPR.SharpeRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_KRATIO, mFormatter.Format(mPR.KRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(mPR.RRR, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        End If
        '----Return Analysis - Daily Returns-----------------------------------------------------
        AddTitleRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_DAILY_RETURNS, 5)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AverageDailyReturn, ""), _
                    mFormatter.FormatPercentage(mPR.AverageDailyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.AverageDailyFixedReturnPct, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevDailyReturn, 4, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevDailyReturnPct, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevDailyFixedReturnPct, ""), _
                    String.Empty)
        If mSharpePeriodType = pmStruct.Data.PeriodType.Daily Then
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO, mFormatter.Format(mPR.SharpeRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_KRATIO, mFormatter.Format(mPR.KRatio, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
            AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO, mFormatter.Format(mPR.RRR, 4, ""), _
                    String.Empty, String.Empty, String.Empty)
        End If
        '------best, worst 12 months
        Dim strdate As String
        Dim strpct As String
        Dim strpctfixed As String
        AddTitleRow(dtEqCurve, String.Empty, 5)
        ' Each 12-month figure is followed by a row that shows its start date through the resource
        ' format string, and dates still at DateTime.MinValue are left blank.
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_BEST_12MONTH_PERIOD, mFormatter.FormatCurrency(mPR.BestTwelveMonthReturn, ""), _
                    mFormatter.FormatPercentage(mPR.BestTwelveMonthReturnPct, ""), _
                    If(bDisplayApr, mFormatter.FormatPercentage(mPR.BestTwelveMonthFixedReturnPct, ""), String.Empty), _
                    String.Empty)
        strdate = If(mPR.BestTwelveMonthReturnStart > DateTime.MinValue, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_STARTING_DATE, mFormatter.Format(mPR.BestTwelveMonthReturnStart, "")), String.Empty)
        strpct = If(mPR.BestTwelveMonthReturnPctStart > DateTime.MinValue, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_STARTING_DATE, mFormatter.Format(mPR.BestTwelveMonthReturnPctStart, "")), String.Empty)
        strpctfixed = If(bDisplayApr AndAlso (mPR.BestTwelveMonthFixedReturnPctStart > DateTime.MinValue), String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_STARTING_DATE, mFormatter.Format(mPR.BestTwelveMonthFixedReturnPctStart, "")), String.Empty)
        AddDataRow(dtEqCurve, String.Empty, strdate, strpct, strpctfixed, String.Empty)

        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_WORST_12MONTH_PERIOD, mFormatter.FormatCurrency(mPR.WorstTwelveMonthReturn, ""), _
                    mFormatter.FormatPercentage(mPR.WorstTwelveMonthReturnPct, ""), _
                    If(bDisplayApr, mFormatter.FormatPercentage(mPR.WorstTwelveMonthFixedReturnPct, ""), String.Empty), _
                    String.Empty)
        strdate = If(mPR.WorstTwelveMonthReturnStart > DateTime.MinValue, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_STARTING_DATE, mFormatter.Format(mPR.WorstTwelveMonthReturnStart, "")), String.Empty)
        strpct = If(mPR.WorstTwelveMonthReturnPctStart > DateTime.MinValue, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_STARTING_DATE, mFormatter.Format(mPR.WorstTwelveMonthReturnPctStart, "")), String.Empty)
        strpctfixed = If(bDisplayApr AndAlso (mPR.WorstTwelveMonthFixedReturnPctStart > DateTime.MinValue), String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_STARTING_DATE, mFormatter.Format(mPR.WorstTwelveMonthFixedReturnPctStart, "")), String.Empty)
        AddDataRow(dtEqCurve, String.Empty, strdate, strpct, strpctfixed, String.Empty)

        '------Equity Analysis -------------------------------------------------------
        AddTitleRow(dtEqCurve, String.Empty, 5)
        AddTitleRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_EQUITY_ANALYSIS, 5)

        '------Equity Analysis - Equity Drawdown--------------------------------------
        AddTitleRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_EQUITY_DROPDOWN, 5)
        ' Drawdown maxima are shown as stored, as negative numbers, with no change of sign for
        ' display.
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_MAXIMUM, mFormatter.FormatCurrency(mPR.MaxEquityDrawdown, ""), _
                    mFormatter.FormatPercentage(mPR.MaxEquityPctDrawdown, ""), _
                    If(bDisplayApr, mFormatter.FormatPercentage(mPR.MaxFixedEquityPctDrawdown, ""), String.Empty), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_MAXIMUM_DRAWDOWN_DATE, If(mPR.MaxEquityDrawdownDate > DateTime.MinValue, mFormatter.Format(mPR.MaxEquityDrawdownDate, ""), String.Empty), _
                    If(mPR.MaxEquityPctDrawdownDate > DateTime.MinValue, mFormatter.Format(mPR.MaxEquityPctDrawdownDate, ""), String.Empty), _
                    If(bDisplayApr AndAlso (mPR.MaxFixedEquityPctDrawdownDate > DateTime.MinValue), mFormatter.Format(mPR.MaxFixedEquityPctDrawdownDate, ""), String.Empty), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AvgEquityDrawdown, ""), _
                    mFormatter.FormatPercentage(mPR.AvgEquityPctDrawdown, ""), _
                    mFormatter.FormatPercentage(mPR.AvgFixedEquityPctDrawdown, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevEquityDrawdown, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevEquityPctDrawdown, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevFixedEquityPctDrawdown, ""), _
                    String.Empty)

        '------Equity Analysis - Equity Runup--------------------------------------
        AddTitleRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_EQUITY_RUNUP, 5)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_MAXIMUM, mFormatter.FormatCurrency(mPR.MaxEquityRunup, ""), _
                    mFormatter.FormatPercentage(mPR.MaxEquityPctRunup, ""), _
                    If(bDisplayApr, mFormatter.FormatPercentage(mPR.MaxFixedEquityPctRunup, ""), String.Empty), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_MAXIMUM_RUNUP_DATE, If(mPR.MaxEquityRunupDate > DateTime.MinValue, mFormatter.Format(mPR.MaxEquityRunupDate, ""), String.Empty), _
                    If(mPR.MaxEquityPctRunupDate > DateTime.MinValue, mFormatter.Format(mPR.MaxEquityPctRunupDate, ""), String.Empty), _
                    If(bDisplayApr AndAlso (mPR.MaxFixedEquityPctRunupDate > DateTime.MinValue), mFormatter.Format(mPR.MaxFixedEquityPctRunupDate, ""), String.Empty), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_AVERAGE, mFormatter.FormatCurrency(mPR.AvgEquityRunup, ""), _
                    mFormatter.FormatPercentage(mPR.AvgEquityPctRunup, ""), _
                    mFormatter.FormatPercentage(mPR.AvgFixedEquityPctRunup, ""), _
                    String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION, mFormatter.Format(mPR.StdDevEquityRunup, 4, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevEquityPctRunup, ""), _
                    mFormatter.FormatPercentage(mPR.StdDevFixedEquityPctRunup, ""), _
                    String.Empty)

        '------Equity Analysis - Average Time To Recovery--------------------------------------
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_AVERAGE_TIME_TO_RECOVERY, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_DAYS, Convert.ToInt32(mPR.AverageTimeToRecovery.TotalDays)), _
                   String.Empty, String.Empty, String.Empty)

        'Average Time Between Equity Peaks
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_AVERAGE_TIME_BETWEEN_EQUITY_PEAKS, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_DAYS, Convert.ToInt32(mPR.AverageTimeBetweenEquityPeaks.TotalDays)), _
                   String.Empty, String.Empty, String.Empty)

        'Longest Time Between Equity Peaks
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_LONGEST_TIME_BETWEEN_EQUITY_PEAKS, String.Format(pmResources.Properties.Resources.STR_REPORT_PERIOD_DAYS, Convert.ToInt32(mPR.LongestTimeBetweenEquityPeaks.TotalDays)), _
                   String.Empty, String.Empty, String.Empty)


        '------Equity Analysis - Percent periods traded profitably--------------------------
        AddTitleRow(dtEqCurve, String.Empty, 5)
        ' The fractions from CalcPeriodStats, such as 0.52, are passed to FormatPercentage
        ' unchanged.
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_PERCENT_YEARS_PROFITABLE, _
                    mFormatter.FormatPercentage(mPR.PctYearsProfitable, ""), _
                    String.Empty, String.Empty, String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_PERCENT_MONTH_PROFITABLE, _
                    mFormatter.FormatPercentage(mPR.PctMonthsProfitable, ""), _
                    String.Empty, String.Empty, String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_PERCENT_WEEKS_PROFITABLE, _
                    mFormatter.FormatPercentage(mPR.PctWeeksProfitable, ""), _
                    String.Empty, String.Empty, String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_PERCENT_DAYS_PROFITABLE, _
                    mFormatter.FormatPercentage(mPR.PctDaysProfitable, ""), _
                    String.Empty, String.Empty, String.Empty)

        '------Compounded Returns
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_ANNUAL_RETURN, _
                mFormatter.FormatPercentage(mPR.CompoundAnnualReturn, ""), _
                String.Empty, String.Empty, String.Empty)
        AddDataRow(dtEqCurve, pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_MONTHLY_RETURN, _
                mFormatter.FormatPercentage(mPR.CompoundMonthlyReturn, ""), _
                String.Empty, String.Empty, String.Empty)

        Return dtEqCurve

    End Function

    ''' <summary>
    ''' Clears any existing columns and adds five String columns in the order that AddDataRow and
    ''' AddTitleRow fill them. The headings are fixed English text, not resource strings.
    ''' </summary>
    Private Sub initGridEqResults(ByVal dtEqCurve As DataTable)
        Dim COL_VARIABLE As String = "Variables"
        Dim COL_AMT As String = "Amount"                                'heading for amount column
        Dim COL_PCT As String = "Amount (%)"                            'heading for percent column
        Dim COL_PCT_FIXED As String = "Percent of Fixed Capital"        'heading for percent of fixed capital column
        Dim COL_TOOLTIP As String = "TooltipText"                       'heading for tooltip column
        dtEqCurve.Columns.Clear()
        dtEqCurve.Columns.Add(New DataColumn(COL_VARIABLE, GetType(String)))
        dtEqCurve.Columns.Add(New DataColumn(COL_AMT, GetType(String)))
        dtEqCurve.Columns.Add(New DataColumn(COL_PCT, GetType(String)))
        dtEqCurve.Columns.Add(New DataColumn(COL_PCT_FIXED, GetType(String)))
        dtEqCurve.Columns.Add(New DataColumn(COL_TOOLTIP, GetType(String)))
    End Sub

    ''' <summary>
    ''' Reads a per-user registry value that switches the debug text files on; any nonzero number
    ''' enables them. A missing key makes OpenSubKey return Nothing, and the exception from reading
    ''' through it is caught, as is an unconvertible value, so the result stays False.
    ''' </summary>
    Private Function WriteTTestDebugInfo() As Boolean
        WriteTTestDebugInfo = False
        Dim regKey As RegistryKey
        Dim sKey As String = "Software\\QuadaRo Technologies\\QuadaRo\\Versions\\9.05.00\\PortfolioMaestro"
        regKey = Registry.CurrentUser.OpenSubKey(sKey, False)

        Try
            If Convert.ToInt32(regKey.GetValue("WriteTTestDebugInfo", 0)) <> 0 Then
                WriteTTestDebugInfo = True
            End If
        Catch ex As Exception
            'do nothing
        Finally
            ' The key is closed in Finally, so it is released whether or not the read succeeded.
            If regKey IsNot Nothing Then regKey.Close()
        End Try
    End Function

    ''' <summary>
    ''' One calendar day, Sunday-to-Saturday week, month or year of the equity curve, as built by
    ''' CalculatePeriodData. It holds the first and last bar dates, the summed change, the starting
    ''' equity, the lowest bar equity and a pro-rate ratio for partial first and last periods.
    ''' CalculateRollingSharpe attaches rolling Sharpe values to it later.
    ''' </summary>
    Public Class EquityPeriod

        Private mDate As DateTime
        Private mStartDate As DateTime
        Private mEndDate As DateTime
        Private mChange As Double
        Private mPctChange As Double
        Private mPctChangeFixed As Double
        ''' <summary>
        ''' The share of the calendar period covered by bars; it is 1 for every middle period.
        ''' </summary>
        Private mProRateRatio As Double
        Private mLow As Double
        Private mStart As Double
        Private hasDrawdown As Boolean = False
        Private mPeriodType As pmStruct.Data.PeriodType
        ''' <summary>
        ''' Created on the first SetRollingSharpe call and keyed by lookback length.
        ''' </summary>
        Private rollingSharpes As Hashtable

        ''' <summary>
        ''' Any value already stored for the lookback is removed first, because Hashtable.Add throws
        ''' on a duplicate key.
        ''' </summary>
        Friend Sub SetRollingSharpe(ByVal lookback As Integer, ByVal sharpe As Double)
            If rollingSharpes Is Nothing Then
                rollingSharpes = New Hashtable
            ElseIf rollingSharpes.Contains(lookback) Then
                rollingSharpes.Remove(lookback)
            End If
            rollingSharpes.Add(lookback, sharpe)
        End Sub

        ''' <summary>
        ''' Throws when no value was stored for the lookback, which is the case for the first
        ''' lookback − 1 entries of a list and for every entry of a list shorter than the lookback.
        ''' </summary>
        Public Function RollingSharpe(ByVal lookback As Integer) As Double

            If (rollingSharpes Is Nothing) OrElse (rollingSharpes.Contains(lookback) = False) Then
                Throw New Exception("Unable to generate rolling sharpe ratio")
            End If
            Return rollingSharpes(lookback)
        End Function

        ''' <summary>
        ''' The normalised period label set in the constructor: the first of the year or month, the
        ''' Sunday of the week, or the first bar date for a day. TradingStartDate holds the actual
        ''' first bar.
        ''' </summary>
        Public ReadOnly Property StartDate As DateTime
            Get
                Return mDate
            End Get
        End Property

        Public ReadOnly Property TradingStartDate As DateTime
            Get
                Return mStartDate
            End Get
        End Property

        Public ReadOnly Property TradingEndDate As DateTime
            Get
                Return mEndDate
            End Get
        End Property

        ''' <summary>
        ''' The closing equity of the period, computed as starting equity plus summed change rather
        ''' than read from a bar.
        ''' </summary>
        Public ReadOnly Property Equity As Double
            Get
                Return mStart + mChange
            End Get
        End Property

        Public ReadOnly Property StartingEquity As Double
            Get
                Return mStart
            End Get
        End Property

        Public ReadOnly Property Change As Double
            Get
                Return mChange
            End Get
        End Property

        Public ReadOnly Property PctChange As Double
            Get
                Return mPctChange
            End Get
        End Property

        Public ReadOnly Property PctChangeFixed As Double
            Get
                Return mPctChangeFixed
            End Get
        End Property

        Public ReadOnly Property ProRatedRatio As Double
            Get
                Return mProRateRatio
            End Get
        End Property

        ''' <summary>
        ''' Returns the same stored value as Change; ProRatedRatio is kept separately and is not
        ''' applied here. The two ProRatedPct properties below likewise return the stored percent
        ''' values.
        ''' </summary>
        Public ReadOnly Property ProRatedChange As Double
            Get
                Return mChange
            End Get
        End Property

        Public ReadOnly Property ProRatedPctChange As Double
            Get
                Return mPctChange
            End Get
        End Property

        Public ReadOnly Property ProRatedPctChangeFixed As Double
            Get
                Return mPctChangeFixed
            End Get
        End Property

        ''' <summary>
        ''' The fractional fall from the period's starting equity to its lowest bar equity; for
        ''' example, a start of 100000 and a low of 92000 give 0.08. It is 0 when the low is not
        ''' below the start or when the start is zero.
        ''' </summary>
        Public ReadOnly Property Drawdown As Double
            Get
                If hasDrawdown = False Then Return 0.0
                If mStart = 0.0 Then Return 0.0
                If mStart <= mLow Then Return 0.0
                Return (mStart - mLow) / mStart
            End Get
        End Property

        ''' <summary>
        ''' initCap is the fixed base for PctChangeFixed, and CalculatePeriodData passes the first
        ''' bar's equity for it. Only a first or last period gets a computed pro-rate ratio; every
        ''' middle period gets 1.
        ''' </summary>
        Public Sub New(ByVal period As pmStruct.Data.PeriodType, ByVal startdt As DateTime, ByVal enddt As DateTime, ByVal chg As Double, ByVal initCap As Double, ByVal startEqty As Double, ByVal low As Double, ByVal bFirstPeriod As Boolean, ByVal bLastPeriod As Boolean)
            mPeriodType = period
            Select Case period
                Case pmStruct.Data.PeriodType.Annual
                    mDate = New DateTime(startdt.Year, 1, 1)
                Case pmStruct.Data.PeriodType.Monthly
                    mDate = New DateTime(startdt.Year, startdt.Month, 1)
                Case pmStruct.Data.PeriodType.Weekly
                    ' DayOfWeek counts from Sunday as 0, so subtracting it steps back to the
                    ' Sunday of the week; a Wednesday start (3) goes back three days. The time of
                    ' day is kept.
                    mDate = startdt.AddDays(-1 * startdt.DayOfWeek)
                Case Else
                    mDate = startdt
            End Select
            mStartDate = startdt
            mEndDate = enddt
            mChange = chg
            ' A zero starting equity makes this an infinite or NaN ratio rather than an exception,
            ' because Double division does not throw.
            mPctChange = chg / startEqty
            mPctChangeFixed = chg / initCap
            mLow = low
            mStart = startEqty
            hasDrawdown = True
            If bFirstPeriod Or bLastPeriod Then
                mProRateRatio = CalcProRateRatio(period, startdt, enddt, bFirstPeriod, bLastPeriod)
            Else
                mProRateRatio = 1.0
            End If
        End Sub

        ''' <summary>
        ''' Returns the fraction of the calendar period that the data covers. Coverage runs from
        ''' startdt for a first period and from the period's first day otherwise, and to enddt for a
        ''' last period and to the period's last day otherwise, with days counted inclusively. Daily
        ''' periods always get 1.
        ''' </summary>
        Private Function CalcProRateRatio(ByVal period As pmStruct.Data.PeriodType, ByVal startdt As DateTime, ByVal enddt As DateTime, ByVal bFirstPeriod As Boolean, ByVal bLastPeriod As Boolean) As Double
            Dim ratio = 1.0R
            Select Case period
                Case pmStruct.Data.PeriodType.Annual
                    Dim firstOfYear As New DateTime(startdt.Year, 1, 1)
                    ' lastOfYear is the last day of the year, so periodLen is 365 or 366.
                    Dim lastOfYear = firstOfYear.AddYears(1).AddDays(-1)
                    Dim periodLen As Integer = ((lastOfYear - firstOfYear).Days + 1)
                    Dim fromDate As DateTime = startdt
                    ' For example, a first annual period whose first bar is at midnight on day 182
                    ' of a 365-day year, running to the year's end, covers 184 days, a ratio of
                    ' about 0.504.
                    If bFirstPeriod = False Then fromDate = firstOfYear
                    Dim toDate As DateTime = enddt
                    If bLastPeriod = False Then toDate = lastOfYear
                    ' (toDate - fromDate).Days counts whole days only, so the time of day on the
                    ' bar dates does not add a partial day.
                    ratio = ((toDate - fromDate).Days + 1) / periodLen
                Case pmStruct.Data.PeriodType.Monthly
                    Dim firstOfMonth As New DateTime(startdt.Year, startdt.Month, 1)
                    ' lastOfMonth is the last day of the month, so periodLen is the number of days
                    ' in the month (28 to 31). A period that is not the last is taken to run to
                    ' that day.
                    Dim lastOfMonth = firstOfMonth.AddMonths(1).AddDays(-1)
                    Dim periodLen As Integer = ((lastOfMonth - firstOfMonth).Days + 1)
                    Dim fromDate As DateTime = startdt
                    If bFirstPeriod = False Then fromDate = firstOfMonth
                    Dim toDate As DateTime = enddt
                    If bLastPeriod = False Then toDate = lastOfMonth
                    ' For example, a first month whose first bar is at midnight on the 21st of a
                    ' 30-day month covers 10 days, so the ratio is 10 / 30 ≈ 0.333.
                    ratio = ((toDate - fromDate).Days + 1) / periodLen
                Case pmStruct.Data.PeriodType.Weekly
                    ' Weekdays are numbered from Sunday as 0 to Saturday as 6, which matches the
                    ' week boundaries in CalculatePeriodData.
                    Dim dayLow = 0   'DayOfWeek
                    Dim dayHigh = 6
                    Dim fromWeekday As Integer = startdt.DayOfWeek
                    If bFirstPeriod = False Then fromWeekday = dayLow
                    Dim toWeekday As Integer = enddt.DayOfWeek
                    If bLastPeriod = False Then toWeekday = dayHigh
                    ' For example, a first week starting on Wednesday (3) covers Wednesday to
                    ' Saturday, (6 − 3 + 1) / 7 ≈ 0.571, and a last week ending on Tuesday (2)
                    ' gives 3 / 7.
                    ratio = (toWeekday - fromWeekday + 1) / 7.0
                Case Else
            End Select
            ' A result above 1 is capped at 1, and a zero or negative result falls back to a full
            ' period of 1.
            If ratio > 1.0 Then ratio = 1.0
            If ratio <= 0.0 Then ratio = 1.0
            Return ratio
        End Function

    End Class

    ''' <summary>
    ''' One runup or drawdown record, holding a start date, an end date, an optional recovery date
    ''' and the high and low equity. Amount and PctChange are derived from the high and low on each
    ''' read according to the type, so a drawdown's values come out negative and a runup's positive
    ''' whenever the high is above the low.
    ''' </summary>
    Public Class RunupDrawdown
        Private Shared mInitialCapital As Double
        Private mStartDate As DateTime
        Private mEndDate As DateTime
        Private mRecoveryDate As DateTime
        Private mHigh As Double
        Private mLow As Double
        Private mType As Type
        ''' <summary>
        ''' True from construction until High or Low is assigned through its property; UpdateDummy
        ''' does not clear it.
        ''' </summary>
        Private mDummyFlag As Boolean

        Public Enum Type
            Runup
            Drawdown
        End Enum

        Public Shared Sub SetInfo(ByVal mInitCap As Double)
            mInitialCapital = mInitCap
        End Sub

        Public ReadOnly Property StartDate As DateTime
            Get
                Return mStartDate
            End Get
        End Property

        Public ReadOnly Property EndDate As DateTime
            Get
                Return mEndDate
            End Get
        End Property

        Public ReadOnly Property RecoveryDate As DateTime
            Get
                Return mRecoveryDate
            End Get
        End Property

        ''' <summary>
        ''' The span from the record's EndDate to its recovery date. A recovery date of
        ''' DateTime.MinValue means none was recorded, and Nothing then becomes TimeSpan.Zero
        ''' because TimeSpan is a value type.
        ''' </summary>
        Public ReadOnly Property TimeToRecovery As TimeSpan
            Get
                If Me.RecoveryDate = DateTime.MinValue Then Return Nothing
                Return Me.RecoveryDate.Subtract(Me.EndDate)
            End Get
        End Property

        ''' <summary>
        ''' The span from StartDate to the recovery date; it is zero when no recovery was recorded.
        ''' </summary>
        Public ReadOnly Property TimeToNewPeak As TimeSpan
            Get
                If Me.RecoveryDate = DateTime.MinValue Then Return Nothing
                Return Me.RecoveryDate.Subtract(Me.StartDate)
            End Get
        End Property

        ''' <summary>
        ''' A runup is High − Low and a drawdown is Low − High; for example, a high of 120 and a low
        ''' of 90 give 30 for a runup and −30 for a drawdown.
        ''' </summary>
        Public ReadOnly Property Amount As Double
            Get
                Select Case mType
                    Case Type.Runup
                        Return mHigh - mLow
                    Case Type.Drawdown
                        Return mLow - mHigh
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Runups are measured against the low and drawdowns against the high, so the same 120 and
        ''' 90 give about 0.333 and −0.25. A zero base returns NaN instead of dividing by zero.
        ''' </summary>
        Public ReadOnly Property PctChange As Double
            Get
                Select Case mType
                    Case Type.Runup
                        If Me.Low = 0.0 Then Return Double.NaN
                        Return Amount / Low
                    Case Type.Drawdown
                        If Me.High = 0.0 Then Return Double.NaN
                        Return Amount / High
                End Select
            End Get
        End Property


        ''' <summary>
        ''' Stores the values as given, and every new record starts with IsDummy set to True.
        ''' </summary>
        Public Sub New(ByVal stDate As DateTime, ByVal dHigh As Double, ByVal dLow As Double, ByVal eDate As DateTime, ByVal recovDate As DateTime, ByVal typ As Type)
            mStartDate = stDate
            mHigh = dHigh
            mLow = dLow
            mEndDate = eDate
            mRecoveryDate = recovDate
            mDummyFlag = True
            mType = typ
        End Sub

        Public ReadOnly Property IsDummy As Boolean
            Get
                Return mDummyFlag
            End Get
        End Property

        ''' <summary>
        ''' Setting High or Low through these properties marks the record as no longer a dummy.
        ''' </summary>
        Public Property High As Double
            Get
                Return mHigh
            End Get
            Set(ByVal value As Double)
                mHigh = value
                mDummyFlag = False
            End Set
        End Property

        Public Property Low As Double
            Get
                Return mLow
            End Get
            Set(ByVal value As Double)
                mLow = value
                mDummyFlag = False
            End Set
        End Property

        Public Sub UpdateEndDate(ByVal barDate As DateTime)
            mEndDate = barDate
        End Sub

        ''' <summary>
        ''' Resets the start date, high and low to one bar's values, which leaves Amount at zero
        ''' until they change.
        ''' </summary>
        Public Sub UpdateDummy(ByVal bardate As DateTime, ByVal eq As Double)
            mStartDate = bardate
            mHigh = eq
            mLow = eq
        End Sub

        Public Sub UpdateRecoveryDate(ByVal dt As DateTime)
            mRecoveryDate = dt
        End Sub

        ''' <summary>
        ''' Each read returns a new comparer instance.
        ''' </summary>
        Public Shared ReadOnly Property RUDDAmountComparer As AmountComparerDesc
            Get
                Return New AmountComparerDesc()
            End Get
        End Property

        Public Shared ReadOnly Property RUDDPercentComparer As PercentComparerDesc
            Get
                Return New PercentComparerDesc()
            End Get
        End Property

        ''' <summary>
        ''' Orders records by Amount with the largest first, for sorts that take the non-generic
        ''' IComparer. For example, amounts of 30 and 50 compare as 1, so 50 sorts ahead; among
        ''' drawdowns the least negative one, the smallest loss, comes first.
        ''' </summary>
        Public Class AmountComparerDesc
            Implements IComparer

            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
                Dim rux As RunupDrawdown = CType(x, RunupDrawdown)
                Dim ruy As RunupDrawdown = CType(y, RunupDrawdown)
                Dim res As Double = rux.Amount - ruy.Amount
                ' Negating the sign of the difference reverses the natural ascending order.
                Return 0 - Math.Sign(res)
            End Function

        End Class

        ''' <summary>
        ''' Gives the same descending order, by PctChange instead of Amount.
        ''' </summary>
        Public Class PercentComparerDesc
            Implements IComparer

            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
                Dim rux As RunupDrawdown = CType(x, RunupDrawdown)
                Dim ruy As RunupDrawdown = CType(y, RunupDrawdown)
                Dim res As Double = 0.0
                Try
                    res = rux.PctChange - ruy.PctChange
                Catch ex As Exception
                    'do nothing
                End Try
                Return 0 - Math.Sign(res)
            End Function

        End Class
    End Class

End Class
