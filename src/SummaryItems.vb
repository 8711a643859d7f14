''' <summary>
''' Defines integer codes for report labels and report rows, and a lookup that turns a label code
''' into its resource text. The ID_REPORT_ values, from 100 to 132, are the only ones
''' GetLocalizedStr recognises; each maps to one pmResources property, and every other value returns
''' String.Empty, including the blank cell, the RPT_ row codes and 0. The RPT_ constants form one
''' block per report, split by thousands: mostly 1000s for the summary, 2000s for trade analysis,
''' 3000s for equity results and 4000s for settings, with 0 as every block's blank row. A second
''' class holds fixed text keys for equity and position data, and none of its strings repeats
''' another.
''' </summary>
Public Module pmReportItems

    ''' <summary>
    ''' Analysis Details Trade-based report
    ''' </summary>
    Public Const ID_REPORT_RETURN_ANALYSIS As Integer = 100

    ''' <summary>
    ''' Annual Percentage Returns Equity-based report
    ''' </summary>
    Public Const ID_REPORT_ANNUAL_RETURNS As Integer = 101

    ''' <summary>
    ''' Average label
    ''' </summary>
    Public Const ID_REPORT_AVERAGE As Integer = 102

    ''' <summary>
    ''' Standard Deviation label
    ''' </summary>
    Public Const ID_REPORT_STANDARD_DEVIATION As Integer = 103

    ''' <summary>
    ''' Annualized Sharpe Ratio label
    ''' </summary>
    Public Const ID_REPORT_ANNUALIZED_SHARPE_RATIO As Integer = 104

    ''' <summary>
    ''' Kratio label
    ''' </summary>
    Public Const ID_REPORT_KRATIO As Integer = 105

    ''' <summary>
    ''' Return Retracement Ratio label
    ''' </summary>
    Public Const ID_REPORT_RETURN_RETRACEMENT_RATIO As Integer = 106

    ''' <summary>
    ''' Monthly Returns report
    ''' </summary>
    Public Const ID_REPORT_MONTHLY_RETURNS As Integer = 107

    ''' <summary>
    ''' Weekly Returns report
    ''' </summary>
    Public Const ID_REPORT_WEEKLY_RETURNS As Integer = 108

    ''' <summary>
    ''' Sharpe Ratio label
    ''' </summary>
    Public Const ID_REPORT_SHARPE_RATIO As Integer = 109

    ''' <summary>
    ''' Daily Returns report
    ''' </summary>
    Public Const ID_REPORT_DAILY_RETURNS As Integer = 111

    ''' <summary>
    ''' Best 12-Month Period
    ''' </summary>
    Public Const ID_REPORT_BEST_12MONTH_PERIOD As Integer = 112

    ''' <summary>
    ''' Period Starting Date
    ''' </summary>
    Public Const ID_REPORT_PERIOD_STARTING_DATE As Integer = 113

    ''' <summary>
    ''' Worst 12-Month Period
    ''' </summary>
    Public Const ID_REPORT_WORST_12MONTH_PERIOD As Integer = 114

    ''' <summary>
    ''' Blank cell
    ''' </summary>
    Public Const ID_REPORT_BLANK_CELL As Integer = 115

    ''' <summary>
    ''' Equity Analysis
    ''' </summary>
    Public Const ID_REPORT_EQUITY_ANALYSIS As Integer = 116

    ''' <summary>
    ''' Equity Dropdown
    ''' </summary>
    Public Const ID_REPORT_EQUITY_DROPDOWN As Integer = 117

    ''' <summary>
    ''' Maximum
    ''' </summary>
    Public Const ID_REPORT_MAXIMUM As Integer = 118

    ''' <summary>
    ''' Maximum Drawdown Date
    ''' </summary>
    Public Const ID_REPORT_MAXIMUM_DRAWDOWN_DATE As Integer = 119

    ''' <summary>
    ''' Equity Runup
    ''' </summary>
    Public Const ID_REPORT_EQUITY_RUNUP As Integer = 120

    ''' <summary>
    ''' Maximum Runup Date
    ''' </summary>
    Public Const ID_REPORT_MAXIMUM_RUNUP_DATE As Integer = 121

    ''' <summary>
    ''' Average Time to Recovery (days)
    ''' </summary>
    Public Const ID_REPORT_AVERAGE_TIME_TO_RECOVERY_DAYS As Integer = 122

    ''' <summary>
    ''' Average Time Between Equity Peaks (days)
    ''' </summary>
    Public Const ID_REPORT_AVERAGE_TIME_BETWEEN_EQUITY_PEAKS_DAYS As Integer = 123

    ''' <summary>
    ''' % Years Profitable
    ''' </summary>
    Public Const ID_REPORT_PERCENT_YEARS_PROFITABLE As Integer = 124

    ''' <summary>
    ''' % Months Profitable
    ''' </summary>
    Public Const ID_REPORT_PERCENT_MONTH_PROFITABLE As Integer = 125

    ''' <summary>
    ''' % Weeks Profitable
    ''' </summary>
    Public Const ID_REPORT_PERCENT_WEEKS_PROFITABLE As Integer = 126

    ''' <summary>
    ''' % Days Profitable
    ''' </summary>
    Public Const ID_REPORT_PERCENT_DAYS_PROFITABLE As Integer = 127

    ''' <summary>
    ''' Compounded Annual Return
    ''' </summary>
    Public Const ID_REPORT_COMPOUNDED_ANNUAL_RETURN As Integer = 128

    ''' <summary>
    ''' Compounded Monthly Return
    ''' </summary>
    Public Const ID_REPORT_COMPOUNDED_MONTHLY_RETURN As Integer = 129

    ''' <summary>
    ''' Best 12-Month Period
    ''' </summary>
    Public Const ID_REPORT_BEST_12MONTH_PERIOD_WITH_START_DATE As Integer = 130

    ''' <summary>
    ''' Worst 12-Month Period
    ''' </summary>
    Public Const ID_REPORT_WORST_12MONTH_PERIOD_WITH_START_DATE As Integer = 131

    ''' <summary>
    ''' Longest Time Between Equity Peaks
    ''' </summary>
    Public Const ID_REPORT_LONGEST_TIME_BETWEEN_EQUITY_PEAKS_DAYS As Integer = 132

    '''''''''''''''''
    ' SUMMARY REPORT
    '''''''''''''''''
    Public Const RPT_SUMMARY_BLANK_ROW As Integer = 0
    ''' <summary>
    ''' Value 1 lies below the 1000-based block, next to the blank row at 0, so integer division by
    ''' 1000 gives 0 for it rather than the 1 that the summary rows from 1000 up give. The settings
    ''' block has a separate code, 4009, with the same name ending.
    ''' </summary>
    Public Const RPT_SUMMARY_SHARPE_PERIOD As Integer = 1

    ' other Summary report stuff
    Public Const RPT_SUMMARY_TOTAL_RETURN As Integer = 1000
    ''' <summary>
    ''' Summary row codes run consecutively from 1000 (total return) to 1032 with no gaps, which
    ''' makes 33 values; a row added at the end would take 1033 without meeting the trade analysis
    ''' block at 2000.
    ''' </summary>
    Public Const RPT_SUMMARY_TOTAL_REALIZED_RETURN As Integer = 1001
    Public Const RPT_SUMMARY_GROSS_PROFIT As Integer = 1002
    Public Const RPT_SUMMARY_GROSS_LOSS As Integer = 1003
    Public Const RPT_SUMMARY_OPEN_TRADE_PL As Integer = 1004
    Public Const RPT_SUMMARY_NUMBER_OF_TRADES As Integer = 1005
    Public Const RPT_SUMMARY_NUM_WINNING_TRADES As Integer = 1006
    Public Const RPT_SUMMARY_NUM_LOSING_TRADES As Integer = 1007
    Public Const RPT_SUMMARY_PCT_PROFITABLE As Integer = 1008
    ''' <summary>
    ''' Each _PCT constant directly follows its amount form: 1009 average trade then 1010, 1011 then
    ''' 1012, and later 1022/1023 and 1024/1025. So in this block a percentage code is its amount
    ''' code plus 1.
    ''' </summary>
    Public Const RPT_SUMMARY_AVERAGE_TRADE As Integer = 1009
    Public Const RPT_SUMMARY_AVERAGE_TRADE_PCT As Integer = 1010
    Public Const RPT_SUMMARY_STANDARD_DEVIATION As Integer = 1011
    Public Const RPT_SUMMARY_STANDARD_DEVIATION_PCT As Integer = 1012
    Public Const RPT_SUMMARY_LARGEST_WINNING_TRADE As Integer = 1013
    Public Const RPT_SUMMARY_LARGEST_LOSING_TRADE As Integer = 1014
    ''' <summary>
    ''' Rows 1015 to 1019 are the ratio rows. 1017 and 1018 share their names with the label codes
    ''' 109 and 105, but the values differ, so only the ID_REPORT_ forms resolve through
    ''' GetLocalizedStr.
    ''' </summary>
    Public Const RPT_SUMMARY_PROFIT_FACTOR As Integer = 1015
    Public Const RPT_SUMMARY_AVERAGE_WIN_LOSS_RATIO As Integer = 1016
    Public Const RPT_SUMMARY_SHARPE_RATIO As Integer = 1017
    Public Const RPT_SUMMARY_KRATIO As Integer = 1018
    Public Const RPT_SUMMARY_RETURN_RETRACEMENT_RATIO As Integer = 1019
    Public Const RPT_SUMMARY_COMPOUNDED_ANNUAL_RETURN As Integer = 1020
    Public Const RPT_SUMMARY_COMPOUNDED_MONTHLY_RETURN As Integer = 1021
    Public Const RPT_SUMMARY_AVERAGE_ANNUAL_RETURN As Integer = 1022
    Public Const RPT_SUMMARY_AVERAGE_ANNUAL_RETURN_PCT As Integer = 1023
    Public Const RPT_SUMMARY_AVERAGE_MONTHLY_RETURN As Integer = 1024
    Public Const RPT_SUMMARY_AVERAGE_MONTHLY_RETURN_PCT As Integer = 1025
    ''' <summary>
    ''' Percent profitable rows here cover days, months and years (1026 to 1028). The label codes
    ''' 124 to 127 and the equity block at 3043 to 3046 also include weeks.
    ''' </summary>
    Public Const RPT_SUMMARY_PERCENT_DAYS_PROFITABLE As Integer = 1026
    Public Const RPT_SUMMARY_PERCENT_MONTH_PROFITABLE As Integer = 1027
    Public Const RPT_SUMMARY_PERCENT_YEARS_PROFITABLE As Integer = 1028
    ''' <summary>
    ''' Commissions come as three asset class rows and a total, 1029 to 1032. The order here is
    ''' currencies, futures, equities, while the trade analysis block puts futures first (2029, then
    ''' currencies at 2030).
    ''' </summary>
    Public Const RPT_SUMMARY_COMMISSIONS_ON_CURRENCIES As Integer = 1029
    Public Const RPT_SUMMARY_COMMISSIONS_ON_FUTURES As Integer = 1030
    Public Const RPT_SUMMARY_COMMISSIONS_ON_EQUITIES As Integer = 1031
    Public Const RPT_SUMMARY_COMMISSIONS_TOTAL As Integer = 1032

    ''''''''''''''''''''''''
    ' TRADE ANALYSIS REPORT
    ''''''''''''''''''''''''
    Public Const RPT_TRADE_ANALYSIS_BLANK_ROW As Integer = 0
    ''' <summary>
    ''' Trade analysis codes run from 2000 to 2071 without gaps, 72 values. Several carry
    ''' section-style names and are followed by that section's items: 2000 strategy analysis, 2033
    ''' trade analysis, 2045 drawdown, 2054 efficiency analysis and 2069 statistical analysis.
    ''' </summary>
    Public Const RPT_TRADE_ANALYSIS_STRATEGY_ANALYSIS As Integer = 2000
    ''' <summary>
    ''' 2001 to 2005 repeat the names of summary rows 1000 to 1004 but are separate numbers, each
    ''' 1001 higher. For example, total return is 1000 in the summary and 2001 here, so a code from
    ''' one block never matches the other.
    ''' </summary>
    Public Const RPT_TRADE_ANALYSIS_TOTAL_RETURN As Integer = 2001
    Public Const RPT_TRADE_ANALYSIS_TOTAL_REALIZED_RETURN As Integer = 2002
    Public Const RPT_TRADE_ANALYSIS_GROSS_PROFIT As Integer = 2003
    Public Const RPT_TRADE_ANALYSIS_GROSS_LOSS As Integer = 2004
    Public Const RPT_TRADE_ANALYSIS_OPEN_TRADE_PL As Integer = 2005
    Public Const RPT_TRADE_ANALYSIS_NUMBER_OF_TRADES As Integer = 2006
    Public Const RPT_TRADE_ANALYSIS_NUMBER_OF_SYMBOLS_TRADED As Integer = 2007
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_CLOSED_TRADE As Integer = 2008
    Public Const RPT_TRADE_ANALYSIS_STANDARD_DEVIATION_CLOSED_TRADES As Integer = 2009
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_CLOSED_TRADE_PCT As Integer = 2010
    Public Const RPT_TRADE_ANALYSIS_STANDARD_DEVIATION_CLOSED_TRADES_PCT As Integer = 2011
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_CLOSED_TRADE_LENGTH As Integer = 2012
    ''' <summary>
    ''' The winning block 2013 to 2020 and the losing block 2021 to 2028 follow the same order. Each
    ''' losing code equals its winning counterpart plus 8; for example, 2015 average winning trade
    ''' plus 8 gives 2023 average losing trade.
    ''' </summary>
    Public Const RPT_TRADE_ANALYSIS_WINNING_TRADE_PROFIT As Integer = 2013
    Public Const RPT_TRADE_ANALYSIS_NUM_WINNING_TRADES As Integer = 2014
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_WINNING_TRADE As Integer = 2015
    Public Const RPT_TRADE_ANALYSIS_PCT_WINNING_TRADES As Integer = 2016
    Public Const RPT_TRADE_ANALYSIS_MAX_CONSECUTIVE_WINS As Integer = 2017
    Public Const RPT_TRADE_ANALYSIS_LARGEST_WINNING_TRADE As Integer = 2018
    Public Const RPT_TRADE_ANALYSIS_LARGEST_WINNING_TRADE_PCT As Integer = 2019
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_WINNING_TRADE_LENGTH As Integer = 2020
    Public Const RPT_TRADE_ANALYSIS_LOSING_TRADE_LOSS As Integer = 2021
    Public Const RPT_TRADE_ANALYSIS_NUM_LOSING_TRADES As Integer = 2022
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_LOSING_TRADE As Integer = 2023
    Public Const RPT_TRADE_ANALYSIS_PCT_LOSING_TRADES As Integer = 2024
    Public Const RPT_TRADE_ANALYSIS_MAX_CONSECUTIVE_LOSSES As Integer = 2025
    Public Const RPT_TRADE_ANALYSIS_LARGEST_LOSING_TRADE As Integer = 2026
    Public Const RPT_TRADE_ANALYSIS_LARGEST_LOSING_TRADE_PCT As Integer = 2027
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_LOSING_TRADE_LENGTH As Integer = 2028
    Public Const RPT_TRADE_ANALYSIS_COMMISSIONS_ON_FUTURES As Integer = 2029
    Public Const RPT_TRADE_ANALYSIS_COMMISSIONS_ON_CURRENCIES As Integer = 2030
    Public Const RPT_TRADE_ANALYSIS_COMMISSIONS_ON_EQUITIES As Integer = 2031
    Public Const RPT_TRADE_ANALYSIS_COMMISSIONS_TOTAL As Integer = 2032
    Public Const RPT_TRADE_ANALYSIS_TRADE_ANALYSIS As Integer = 2033
    ''' <summary>
    ''' The run-up section has an amount part (heading 2035, items 2036 to 2039) and a percent part
    ''' (heading 2040, items 2041 to 2044). Each percent item is its amount item plus 5; for
    ''' example, 2037 maximum runup date pairs with 2042.
    ''' </summary>
    Public Const RPT_TRADE_ANALYSIS_RUNUPS As Integer = 2034
    Public Const RPT_TRADE_ANALYSIS_BY_AMOUNT As Integer = 2035
    Public Const RPT_TRADE_ANALYSIS_MAXIMUM_RUNUP As Integer = 2036
    Public Const RPT_TRADE_ANALYSIS_MAXIMUM_RUNUP_DATE As Integer = 2037
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_RUNUP As Integer = 2038
    Public Const RPT_TRADE_ANALYSIS_STANDARD_DEVIATION_RUNUP As Integer = 2039
    Public Const RPT_TRADE_ANALYSIS_BY_PERCENT As Integer = 2040
    Public Const RPT_TRADE_ANALYSIS_MAXIMUM_RUNUP_PCT As Integer = 2041
    Public Const RPT_TRADE_ANALYSIS_MAXIMUM_RUNUP_PCT_DATE As Integer = 2042
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_RUNUP_PCT As Integer = 2043
    Public Const RPT_TRADE_ANALYSIS_STANDARD_DEVIATION_RUNUP_PCT As Integer = 2044
    ''' <summary>
    ''' The drawdown section has no by-amount or by-percent heading of its own. The amount items are
    ''' 2046 to 2049 and the percent items 2050 to 2053, so the offset here is 4, not the 5 used for
    ''' run-ups (2047 date pairs with 2051).
    ''' </summary>
    Public Const RPT_TRADE_ANALYSIS_DRAWDOWN As Integer = 2045
    Public Const RPT_TRADE_ANALYSIS_MAXIMUM_DRAWDOWN As Integer = 2046
    Public Const RPT_TRADE_ANALYSIS_MAXIMUM_DRAWDOWN_DATE As Integer = 2047
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_DRAWDOWN As Integer = 2048
    Public Const RPT_TRADE_ANALYSIS_STANDARD_DEVIATION_DRAWDOWN As Integer = 2049
    Public Const RPT_TRADE_ANALYSIS_MAXIMUM_DRAWDOWN_PCT As Integer = 2050
    Public Const RPT_TRADE_ANALYSIS_MAXIMUM_DRAWDOWN_PCT_DATE As Integer = 2051
    Public Const RPT_TRADE_ANALYSIS_AVERAGE_DRAWDOWN_PCT As Integer = 2052
    Public Const RPT_TRADE_ANALYSIS_STANDARD_DEVIATION_DRAWDOWN_PCT As Integer = 2053
    ''' <summary>
    ''' After the 2054 heading and 2055, there are three groups of three in the same order: a name
    ''' row, then average, then standard deviation. These are total (2056), entry (2059) and exit
    ''' (2062), so matching items are 3 apart.
    ''' </summary>
    Public Const RPT_TRADE_ANALYSIS_EFFICIENCY_ANALYSIS As Integer = 2054
    Public Const RPT_TRADE_ANALYSIS_EFFICIENCY As Integer = 2055
    Public Const RPT_TRADE_ANALYSIS_TOTAL_EFFICIENCY As Integer = 2056
    Public Const RPT_TRADE_ANALYSIS_TOTAL_EFFICIENCY_AVERAGE As Integer = 2057
    Public Const RPT_TRADE_ANALYSIS_TOTAL_EFFICIENCY_STANDARD_DEVIATION As Integer = 2058
    Public Const RPT_TRADE_ANALYSIS_ENTRY_EFFICIENCY As Integer = 2059
    Public Const RPT_TRADE_ANALYSIS_ENTRY_EFFICIENCY_AVERAGE As Integer = 2060
    Public Const RPT_TRADE_ANALYSIS_ENTRY_EFFICIENCY_STANDARD_DEVIATION As Integer = 2061
    Public Const RPT_TRADE_ANALYSIS_EXIT_EFFICIENCY As Integer = 2062
    Public Const RPT_TRADE_ANALYSIS_EXIT_EFFICIENCY_AVERAGE As Integer = 2063
    Public Const RPT_TRADE_ANALYSIS_EXIT_EFFICIENCY_STANDARD_DEVIATION As Integer = 2064
    ''' <summary>
    ''' The ratio rows 2065 to 2068 sit between the efficiency and statistical sections. None of
    ''' them has a matching row in the summary block apart from profit factor (1015).
    ''' </summary>
    Public Const RPT_TRADE_ANALYSIS_PROFIT_FACTOR As Integer = 2065
    Public Const RPT_TRADE_ANALYSIS_AVG_WIN_AVG_LOSS As Integer = 2066
    Public Const RPT_TRADE_ANALYSIS_NET_PROFIT_LARGEST_LOSS As Integer = 2067
    Public Const RPT_TRADE_ANALYSIS_NET_PROFIT_MAX_DRAWDOWN As Integer = 2068
    ''' <summary>
    ''' 2071 significance is the highest trade analysis code. A value added after it still stays
    ''' below the equity block at 3000.
    ''' </summary>
    Public Const RPT_TRADE_ANALYSIS_STATISTICAL_ANALYSIS As Integer = 2069
    Public Const RPT_TRADE_ANALYSIS_T_TEST As Integer = 2070
    Public Const RPT_TRADE_ANALYSIS_SIGNIFICANCE As Integer = 2071

    ''''''''''''''''''''''''
    ' EQUITY RESULTS REPORT
    ''''''''''''''''''''''''
    Public Const RPT_EQUITY_RESULTS_BLANK_ROW As Integer = 0
    ''' <summary>
    ''' Equity results codes run from 3000 to 3048, 49 values. Annual, monthly, weekly and daily
    ''' each take six codes in the same order: return, average, standard deviation, Sharpe, Kratio,
    ''' return retracement. A period's code is therefore the annual code plus 6 per step; for
    ''' example, 3004 annualized Sharpe, 3010 monthly, 3016 weekly and 3022 daily.
    ''' </summary>
    Public Const RPT_EQUITY_RESULTS_RETURN_ANALYSIS As Integer = 3000
    Public Const RPT_EQUITY_RESULTS_ANNUAL_RETURN As Integer = 3001
    Public Const RPT_EQUITY_RESULTS_ANNUAL_RETURN_AVERAGE As Integer = 3002
    Public Const RPT_EQUITY_RESULTS_ANNUAL_RETURN_STANDARD_DEVIATION As Integer = 3003
    Public Const RPT_EQUITY_RESULTS_ANNUALIZED_SHARPE_RATIO As Integer = 3004
    Public Const RPT_EQUITY_RESULTS_ANNUALIZED_KRATIO As Integer = 3005
    Public Const RPT_EQUITY_RESULTS_ANNUALIZED_RETURN_RETRACEMENT_RATIO As Integer = 3006
    Public Const RPT_EQUITY_RESULTS_MONTHLY_RETURN As Integer = 3007
    Public Const RPT_EQUITY_RESULTS_MONTHLY_RETURN_AVERAGE As Integer = 3008
    Public Const RPT_EQUITY_RESULTS_MONTHLY_RETURN_STANDARD_DEVIATION As Integer = 3009
    Public Const RPT_EQUITY_RESULTS_MONTHLY_SHARPE_RATIO As Integer = 3010
    Public Const RPT_EQUITY_RESULTS_MONTHLY_KRATIO As Integer = 3011
    Public Const RPT_EQUITY_RESULTS_MONTHLY_RETURN_RETRACEMENT_RATIO As Integer = 3012
    Public Const RPT_EQUITY_RESULTS_WEEKLY_RETURN As Integer = 3013
    Public Const RPT_EQUITY_RESULTS_WEEKLY_RETURN_AVERAGE As Integer = 3014
    Public Const RPT_EQUITY_RESULTS_WEEKLY_RETURN_STANDARD_DEVIATION As Integer = 3015
    Public Const RPT_EQUITY_RESULTS_WEEKLY_SHARPE_RATIO As Integer = 3016
    Public Const RPT_EQUITY_RESULTS_WEEKLY_KRATIO As Integer = 3017
    Public Const RPT_EQUITY_RESULTS_WEEKLY_RETURN_RETRACEMENT_RATIO As Integer = 3018
    Public Const RPT_EQUITY_RESULTS_DAILY_RETURN As Integer = 3019
    Public Const RPT_EQUITY_RESULTS_DAILY_RETURN_AVERAGE As Integer = 3020
    Public Const RPT_EQUITY_RESULTS_DAILY_RETURN_STANDARD_DEVIATION As Integer = 3021
    Public Const RPT_EQUITY_RESULTS_DAILY_SHARPE_RATIO As Integer = 3022
    Public Const RPT_EQUITY_RESULTS_DAILY_KRATIO As Integer = 3023
    Public Const RPT_EQUITY_RESULTS_DAILY_RETURN_RETRACEMENT_RATIO As Integer = 3024
    ''' <summary>
    ''' For the 12-month periods, the date code comes before the value code: 3025 then 3026 for
    ''' best, and 3027 then 3028 for worst.
    ''' </summary>
    Public Const RPT_EQUITY_RESULTS_BEST_12MONTH_PERIOD_DATE As Integer = 3025
    Public Const RPT_EQUITY_RESULTS_BEST_12MONTH_PERIOD As Integer = 3026
    Public Const RPT_EQUITY_RESULTS_WORST_12MONTH_PERIOD_DATE As Integer = 3027
    Public Const RPT_EQUITY_RESULTS_WORST_12MONTH_PERIOD As Integer = 3028
    ''' <summary>
    ''' 3029 starts the equity analysis part. The drawdown items (heading 3030, items 3031 to 3034)
    ''' and the runup items (heading 3035, items 3036 to 3039) share a layout, so a runup code is
    ''' its drawdown code plus 5; for example, 3032 drawdown date pairs with 3037 runup date.
    ''' </summary>
    Public Const RPT_EQUITY_RESULTS_EQUITY_ANALYSIS As Integer = 3029
    Public Const RPT_EQUITY_RESULTS_EQUITY_DRAWDOWN As Integer = 3030
    Public Const RPT_EQUITY_RESULTS_MAXIMUM_DRAWDOWN As Integer = 3031
    Public Const RPT_EQUITY_RESULTS_MAXIMUM_DRAWDOWN_DATE As Integer = 3032
    Public Const RPT_EQUITY_RESULTS_AVERAGE_DRAWDOWN As Integer = 3033
    Public Const RPT_EQUITY_RESULTS_STANDARD_DEVIATION_DRAWDOWN As Integer = 3034
    Public Const RPT_EQUITY_RESULTS_EQUITY_RUNUP As Integer = 3035
    Public Const RPT_EQUITY_RESULTS_MAXIMUM_RUNUP As Integer = 3036
    Public Const RPT_EQUITY_RESULTS_MAXIMUM_RUNUP_DATE As Integer = 3037
    Public Const RPT_EQUITY_RESULTS_AVERAGE_RUNUP As Integer = 3038
    Public Const RPT_EQUITY_RESULTS_STANDARD_DEVIATION_RUNUP As Integer = 3039
    ''' <summary>
    ''' The time statistics take 3040 to 3042, and the percent profitable rows at 3043 to 3046 cover
    ''' years, months, weeks and days, one more than the summary block has.
    ''' </summary>
    Public Const RPT_EQUITY_RESULTS_AVERAGE_TIME_TO_RECOVERY As Integer = 3040
    Public Const RPT_EQUITY_RESULTS_AVERAGE_TIME_BETWEEN_EQUITY_PEAKS As Integer = 3041
    Public Const RPT_EQUITY_RESULTS_LONGEST_TIME_BETWEEN_EQUITY_PEAKS As Integer = 3042
    Public Const RPT_EQUITY_RESULTS_PERCENT_YEARS_PROFITABLE As Integer = 3043
    Public Const RPT_EQUITY_RESULTS_PERCENT_MONTHS_PROFITABLE As Integer = 3044
    Public Const RPT_EQUITY_RESULTS_PERCENT_WEEKS_PROFITABLE As Integer = 3045
    Public Const RPT_EQUITY_RESULTS_PERCENT_DAYS_PROFITABLE As Integer = 3046
    ''' <summary>
    ''' The compounded returns at 3047 and 3048 are the last equity codes and match the summary's
    ''' 1020 and 1021 by name only.
    ''' </summary>
    Public Const RPT_EQUITY_RESULTS_COMPOUNDED_ANNUAL_RETURN As Integer = 3047
    Public Const RPT_EQUITY_RESULTS_COMPOUNDED_MONTHLY_RETURN As Integer = 3048

    ' SETTINGS REPORT
    '
    Public Const RPT_SETTINGS_BLANK_ROW As Integer = 0
    ''' <summary>
    ''' Settings codes run from 4000 to 4049 without gaps, 50 values. Several are headings followed
    ''' by their detail rows: strategy group at 4014 with 4015 to 4020, ranking at 4037 with 4038 to
    ''' 4044, scaling at 4045 with 4046, and excluded instruments at 4047 with 4048.
    ''' </summary>
    Public Const RPT_SETTINGS_PORTFOLIO_NAME As Integer = 4000
    Public Const RPT_SETTINGS_PM_VERSION As Integer = 4001
    Public Const RPT_SETTINGS_START_DATE As Integer = 4002
    Public Const RPT_SETTINGS_END_DATE As Integer = 4003
    Public Const RPT_SETTINGS_INITIAL_CAPITAL As Integer = 4004
    Public Const RPT_SETTINGS_BASE_CURRENCY As Integer = 4005
    Public Const RPT_SETTINGS_LIMIT_AND_STOP_TRIGGERS As Integer = 4006
    Public Const RPT_SETTINGS_REVERSING_TRADES As Integer = 4007
    Public Const RPT_SETTINGS_RISK_FREE_RATE As Integer = 4008
    ''' <summary>
    ''' The settings block has its own Sharpe period code, 4009, apart from the summary's
    ''' RPT_SUMMARY_SHARPE_PERIOD at 1, so the two can't be swapped.
    ''' </summary>
    Public Const RPT_SETTINGS_SHARPE_PERIOD As Integer = 4009
    Public Const RPT_SETTINGS_PORTFOLIO_CONSTRAINTS As Integer = 4010
    Public Const RPT_SETTINGS_PORTFOLIO_CONSTRAINTS_DESC As Integer = 4011
    Public Const RPT_SETTINGS_PORTFOLIO_STOP_STRATEGY As Integer = 4012
    Public Const RPT_SETTINGS_PORTFOLIO_STOP_NAME As Integer = 4013
    Public Const RPT_SETTINGS_STRATEGY_GROUP As Integer = 4014
    Public Const RPT_SETTINGS_STRATEGY_GROUP_NAME As Integer = 4015
    Public Const RPT_SETTINGS_STRATEGY_GROUP_ASSET_CLASS As Integer = 4016
    Public Const RPT_SETTINGS_STRATEGY_GROUP_MAX_BARS As Integer = 4017
    Public Const RPT_SETTINGS_STRATEGY_LOOK_INSIDE_BAR As Integer = 4018
    Public Const RPT_SETTINGS_STRATEGY_GROUP_COMMISSION As Integer = 4019
    Public Const RPT_SETTINGS_STRATEGY_GROUP_SLIPPAGE As Integer = 4020
    Public Const RPT_SETTINGS_PYRAMIDING_MAX_ORDERS As Integer = 4021
    Public Const RPT_SETTINGS_PYRAMIDING_MAX_SIZE As Integer = 4022
    Public Const RPT_SETTINGS_TRADE_SIZE_FIXED_AMOUNT As Integer = 4023
    Public Const RPT_SETTINGS_TRADE_SIZE_DOLLARS_PER_TRADE As Integer = 4024
    ''' <summary>
    ''' Strategy and money management each take a name row followed by a parameter row: 4025 then
    ''' 4026, and 4027 then 4028.
    ''' </summary>
    Public Const RPT_SETTINGS_STRATEGY As Integer = 4025
    Public Const RPT_SETTINGS_STRATEGY_PARAMETER As Integer = 4026
    Public Const RPT_SETTINGS_MONEY_MANAGEMENT As Integer = 4027
    Public Const RPT_SETTINGS_MONEY_MANAGEMENT_PARAMETER As Integer = 4028
    Public Const RPT_SETTINGS_ADDITIONAL_DATA_SERIES As Integer = 4029
    Public Const RPT_SETTINGS_ADDITIONAL_DATA_SERIES_FORMAT As Integer = 4030
    Public Const RPT_SETTINGS_DATA_SERIES_SYMBOL As Integer = 4031
    Public Const RPT_SETTINGS_SYMBOL_LIST As Integer = 4032
    Public Const RPT_SETTINGS_SYMBOL_LIST_NAME As Integer = 4033
    Public Const RPT_SETTINGS_SYMBOL_LIST_SYMBOLS As Integer = 4034
    Public Const RPT_SETTINGS_INTERVAL As Integer = 4035
    Public Const RPT_SETTINGS_TRADE_VOLUME As Integer = 4036
    Public Const RPT_SETTINGS_RANKING As Integer = 4037
    Public Const RPT_SETTINGS_RANKING_NAME As Integer = 4038
    Public Const RPT_SETTINGS_RANKING_FILTER_METHOD As Integer = 4039
    Public Const RPT_SETTINGS_RANKING_DLL_FORMAT As Integer = 4040
    Public Const RPT_SETTINGS_RANKING_CLASS As Integer = 4041
    Public Const RPT_SETTINGS_RANKING_FREQUENCY As Integer = 4042
    Public Const RPT_SETTINGS_RANKING_CALCULATION_BASIS As Integer = 4043
    Public Const RPT_SETTINGS_RANKING_PARAMETER As Integer = 4044
    Public Const RPT_SETTINGS_SCALING As Integer = 4045
    Public Const RPT_SETTINGS_SCALING_ENABLED As Integer = 4046
    Public Const RPT_SETTINGS_EXCLUDED_INSTRUMENTS As Integer = 4047
    Public Const RPT_SETTINGS_EXCLUDED_INSTRUMENT_SYMBOLS As Integer = 4048
    ''' <summary>
    ''' RPT_SETTINGS_ takes 4049, the next value after excluded instrument symbols at 4048, and is
    ''' the highest settings code.
    ''' </summary>
    Public Const RPT_SETTINGS_ As Integer = 4049

    ''' <summary>
    ''' Resolves a label code to display text with a single Select Case. Each recognised ID_REPORT_
    ''' constant takes the matching property of pmResources.Properties.Resources. The result is set
    ''' by assigning to the function name, so exactly one branch runs before End Function returns
    ''' it. RPT_ row codes such as 1000 or 2046 are not handled and fall to Case Else, and no input
    ''' makes the function throw.
    ''' </summary>
    Public Function GetLocalizedStr(ByVal theID As Integer) As String
        Select Case theID
            ' Each Case puts its assignment after a colon, the VB statement separator. Adding a
            ' label means a new constant above and one such line here that reads the resource
            ' property whose name has the same suffix after STR_.
            Case ID_REPORT_RETURN_ANALYSIS : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_RETURN_ANALYSIS
            Case ID_REPORT_ANNUAL_RETURNS : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_ANNUAL_RETURNS
            Case ID_REPORT_AVERAGE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_AVERAGE
            Case ID_REPORT_STANDARD_DEVIATION : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_STANDARD_DEVIATION
            Case ID_REPORT_ANNUALIZED_SHARPE_RATIO : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_ANNUALIZED_SHARPE_RATIO
            Case ID_REPORT_KRATIO : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_KRATIO
            Case ID_REPORT_RETURN_RETRACEMENT_RATIO : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_RETURN_RETRACEMENT_RATIO
            Case ID_REPORT_MONTHLY_RETURNS : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_MONTHLY_RETURNS
            Case ID_REPORT_WEEKLY_RETURNS : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_WEEKLY_RETURNS
            Case ID_REPORT_SHARPE_RATIO : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_SHARPE_RATIO
            Case ID_REPORT_DAILY_RETURNS : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_DAILY_RETURNS
            ' Codes 112 and 130 carry the same summary text but read different properties:
            ' STR_REPORT_BEST_12MONTH_PERIOD here and the _WITH_START_DATE property at 420. The
            ' same holds for the worst-period pair, 114 and 131.
            Case ID_REPORT_BEST_12MONTH_PERIOD : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_BEST_12MONTH_PERIOD
            Case ID_REPORT_PERIOD_STARTING_DATE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_PERIOD_STARTING_DATE
            Case ID_REPORT_WORST_12MONTH_PERIOD : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_WORST_12MONTH_PERIOD
            Case ID_REPORT_EQUITY_ANALYSIS : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_EQUITY_ANALYSIS
            Case ID_REPORT_EQUITY_DROPDOWN : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_EQUITY_DROPDOWN
            Case ID_REPORT_MAXIMUM : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_MAXIMUM
            Case ID_REPORT_MAXIMUM_DRAWDOWN_DATE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_MAXIMUM_DRAWDOWN_DATE
            Case ID_REPORT_EQUITY_RUNUP : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_EQUITY_RUNUP
            Case ID_REPORT_MAXIMUM_RUNUP_DATE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_MAXIMUM_RUNUP_DATE
            Case ID_REPORT_AVERAGE_TIME_TO_RECOVERY_DAYS : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TIME_TO_RECOVERY_DAYS
            Case ID_REPORT_AVERAGE_TIME_BETWEEN_EQUITY_PEAKS_DAYS : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_AVERAGE_TIME_BETWEEN_EQUITY_PEAKS_DAYS
            Case ID_REPORT_PERCENT_YEARS_PROFITABLE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_PERCENT_YEARS_PROFITABLE
            Case ID_REPORT_PERCENT_MONTH_PROFITABLE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_PERCENT_MONTH_PROFITABLE
            Case ID_REPORT_PERCENT_WEEKS_PROFITABLE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_PERCENT_WEEKS_PROFITABLE
            Case ID_REPORT_PERCENT_DAYS_PROFITABLE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_PERCENT_DAYS_PROFITABLE
            Case ID_REPORT_COMPOUNDED_ANNUAL_RETURN : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_ANNUAL_RETURN
            Case ID_REPORT_COMPOUNDED_MONTHLY_RETURN : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_COMPOUNDED_MONTHLY_RETURN
            Case ID_REPORT_BEST_12MONTH_PERIOD_WITH_START_DATE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_BEST_12MONTH_PERIOD_WITH_START_DATE
            Case ID_REPORT_WORST_12MONTH_PERIOD_WITH_START_DATE : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_WORST_12MONTH_PERIOD_WITH_START_DATE
            Case ID_REPORT_LONGEST_TIME_BETWEEN_EQUITY_PEAKS_DAYS : GetLocalizedStr = pmResources.Properties.Resources.STR_REPORT_LONGEST_TIME_BETWEEN_EQUITY_PEAKS_DAYS


            ' The blank cell is matched on its own, but its result is the same String.Empty that
            ' Case Else gives. A caller therefore can't tell a blank cell from a code that has no
            ' label.
            Case ID_REPORT_BLANK_CELL : GetLocalizedStr = String.Empty
            ' Any other value returns String.Empty instead of raising an error; for example 110,
            ' 0, or a row code such as 3031.
            Case Else : GetLocalizedStr = String.Empty
        End Select
    End Function

End Module

''' <summary>
''' equity-based report strings
''' </summary>
Public Class ReportEquityBased

    'DATA-RELATED CONSTANTS
    Public Const EQ_DATE As String = "EquityDate"
    ''' <summary>
    ''' These keys are literal text and are compared as written. Renaming a value changes the text
    ''' that every caller using the constant passes, and data already keyed by the old text would no
    ''' longer match. TABLE_EQUITY_CURVE is the only key here named as a table.
    ''' </summary>
    Public Const EQ_AMTCHG As String = "AmtChg"
    Public Const EQ_PCTCHG As String = "PctChg"
    Public Const EQ_PCTFROMPREV As String = "PctFromPrev"
    Public Const EQ_EQUITY As String = "Equity"
    Public Const EQ_CASH As String = "Cash"
    ''' <summary>
    ''' The four open-equity keys each carry the Eq prefix, which keeps them apart from the position
    ''' keys below. For example, EQ_OPENPROFIT is "EqOpenProfit" while POS_OPENAMT is "OpenProfit".
    ''' </summary>
    Public Const EQ_OPENNET As String = "EqOpenNet"
    Public Const EQ_OPENLONG As String = "EqOpenLong"
    Public Const EQ_OPENSHORT As String = "EqOpenShort"
    Public Const EQ_OPENGROSS As String = "EqOpenGross"
    Public Const EQ_OPENPROFIT As String = "EqOpenProfit"   'NOTE:  EqOpenNet + EQCash should equal EqOpenProfit
    Public Const EQ_ROWID As String = "RowID"
    Public Const TABLE_EQUITY_CURVE As String = "EquityCurve"

    'Position
    Public Const POS_INSTID As String = "InstrumentID"
    ''' <summary>
    ''' The position keys follow the same rule as the equity keys, and none of the 15 position
    ''' strings equals any of the 13 equity strings. Both sets can therefore sit in one lookup
    ''' without a clash.
    ''' </summary>
    Public Const POS_SYMB As String = "Symbol"
    Public Const POS_ENTRYDATE As String = "EntryDate"
    Public Const POS_EXITDATE As String = "ExitDate"
    ''' <summary>
    ''' The constant's name says OPENAMT but its text is "OpenProfit". Code that uses the text
    ''' directly has to match "OpenProfit", not the constant's name.
    ''' </summary>
    Public Const POS_OPENAMT As String = "OpenProfit"
    Public Const POS_ISOPEN As String = "IsOpen"
    Public Const POS_TYPE As String = "Type"
    Public Const POS_PRICE As String = "Price"
    Public Const POS_QUANTITY As String = "Quantity"
    Public Const POS_STRATEGY As String = "Strategy"
    Public Const POS_GROUP As String = "Group"

    ''' <summary>
    ''' CurrentDate, CurrentPrice and RollAmount form a group apart from the entry and exit keys
    ''' above, and nothing in this class ties them to EntryDate or Price.
    ''' </summary>
    Public Const POS_CURRENTDATE As String = "CurrentDate"
    Public Const POS_CURRENTPRICE As String = "CurrentPrice"
    Public Const POS_ROLLAMOUNT As String = "RollAmount"

    ''' <summary>
    ''' "AnalysisID" is the last position key and shares no text with the RowID key used among the
    ''' equity keys.
    ''' </summary>
    Public Const POS_ANALYSISID As String = "AnalysisID"

End Class
