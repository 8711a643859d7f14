' Builds report data from a run's result tables. The constructors wrap trades and open positions
' in ReportTrades and the instrument table in ReportInstruments, which receives this generator.
' They then either compute a ReportPeriodic from the equity curve, run-up and drawdown tables or
' take a ready one. Settings such as initial capital, risk-free rate and Sharpe period are looked
' up by name in the settings table on every access, and numbers are parsed with the formatter's
' user culture. MakePeriodTable turns one period type's results into a display table, and shared
' helpers flatten parameter XML and compute a standard deviation.
Imports System.Globalization
Imports pmResources

Public Class ReportGenerator

	''' <summary>
	''' Row and column names of the settings table; SETTINGS_COL_NAME and SETTINGS_COL_VAL are also
	''' the attribute names ParseParameterXML reads.
	''' </summary>
	Public Const SETTINGS_PMVERSION As String = "Created using"
	Public Const SETTINGS_INTICAP As String = "Initial Capital"
	Public Const SETTINGS_RISKFREERATE As String = "Risk Free Rate"
	Public Const SETTINGS_SHARPEPERIOD As String = "Sharpe Period"
	Public Const SETTINGS_PORTFOLIONAME As String = "Portfolio Name"
	Public Const SETTINGS_BASECURRENCY As String = "Base Currency"
	Public Const SETTINGS_STARTDATE As String = "Start Date"
	Public Const SETTINGS_ENDDATE As String = "End Date"
	Public Const SETTINGS_BARSREFERENCED As String = "Bars Referenced"
	Public Const SETTINGS_PARAMS As String = "Inputs"
	Public Const SETTINGS_MMPARAMS As String = "Money Management Inputs"
	Public Const SETTINGS_CONSTRAINTS As String = "Constraints"
	Public Const SETTINGS_PORTFOLIOSTOP As String = "Portfolio Stop Strategy"
	Public Const SETTINGS_PORTFOLIOSTOP_PARMS As String = " Inputs"
	Public Const SETTINGS_COMMISSIONS As String = "Commissions"
	Public Const SETTINGS_SLIPPAGE As String = "Slippage"
	Public Const SETTINGS_COL_NAME As String = "Name"
	Public Const SETTINGS_COL_VAL As String = "Value"
	Public Const SETTINGS_COL_VAL_DEC As String = "ValueDec"
	Public Const TABLE_SETTINGS As String = "Settings"


	Private mdtEqCurve As DataTable
	Private mInstruments As ReportInstruments
	Private mTrades As ReportTrades
	Private mPeriodicResults As ReportPeriodic
	Private mEquityResults As ReportEquityBased
	''' <summary>
	''' Must hold the Name and Value columns, because every setting lookup filters on Name and reads
	''' Value.
	''' </summary>
	Private mSettingsTable As DataTable
	Private mReportFormatter As ReportFormatter

	Public ReadOnly Property Trades() As ReportTrades
		Get
			Return mTrades
		End Get
	End Property
	Public ReadOnly Property PeriodicResults() As ReportPeriodic
		Get
			Return mPeriodicResults
		End Get
	End Property

	Private ReadOnly Property Instruments() As ReportInstruments
		Get
			Return mInstruments
		End Get
	End Property

	Public ReadOnly Property TotalResults() As ReportInstruments.Instrument.InstrumentResult
		Get
			Return Me.Instruments.Totals
		End Get
	End Property

	''' <summary>
	''' trades and positions are the trades and open-positions tables; without them every trade
	''' figure is 0.
	''' </summary>
	Public Sub New(ByVal theReportFormatter As ReportFormatter, ByVal eqCurve As DataTable, ByVal instruments As DataTable, ByVal ruTable As DataTable, ByVal ddTable As DataTable, ByVal settingsTable As DataTable, Optional ByVal trades As DataTable = Nothing, Optional ByVal positions As DataTable = Nothing)
		If IsNothing(settingsTable) OrElse settingsTable.Rows.Count = 0 Then
			Throw New System.ArgumentException("settingsTable argument is Null or empty")
		End If
		Me.mReportFormatter = theReportFormatter
		Me.mdtEqCurve = eqCurve
		' ReportInstruments reads Trades when it is built, so the trades come first.
		mTrades = New ReportTrades(trades, positions)
		mInstruments = New ReportInstruments(instruments, Me)
		mSettingsTable = settingsTable
		' The settings table has to be stored before this point, because InitialCapital,
		' RiskFreeRate and SharpePeriod query it while the periodic results are built.
		mPeriodicResults = New ReportPeriodic(eqCurve, ruTable, ddTable, Me.InitialCapital, Me.RiskFreeRate, Me.SharpePeriod, mReportFormatter)
	End Sub


	''' <summary>
	''' Takes ready periodic results, so it does not check the settings table and leaves the
	''' equity-curve field unset.
	''' </summary>
	Public Sub New(ByVal theReportFormatter As ReportFormatter, ByVal perRes As ReportPeriodic, ByVal instruments As DataTable, ByVal settingsTable As DataTable, Optional ByVal trades As DataTable = Nothing, Optional ByVal positions As DataTable = Nothing)
		Me.mReportFormatter = theReportFormatter
		mTrades = New ReportTrades(trades, positions)
		mInstruments = New ReportInstruments(instruments, Me)
		mSettingsTable = settingsTable
		mPeriodicResults = perRes
	End Sub

	''' <summary>
	''' The clone is writable, so the shared current culture stays untouched. The copy keeps the
	''' user's number and date conventions but takes the symbol, decimal digits and sign patterns of
	''' the named culture. GetCultureInfo throws for an unknown culture name.
	''' </summary>
	Private Function GetCurrencyCultureInfo(ByRef sCulture As String) As CultureInfo
		Dim newCI As CultureInfo = CType(CultureInfo.CurrentCulture.Clone, CultureInfo)
		Dim orgCI As CultureInfo = CultureInfo.GetCultureInfo(sCulture)
		newCI.NumberFormat.CurrencySymbol = orgCI.NumberFormat.CurrencySymbol
		newCI.NumberFormat.CurrencyDecimalDigits = orgCI.NumberFormat.CurrencyDecimalDigits
		newCI.NumberFormat.CurrencyPositivePattern = orgCI.NumberFormat.CurrencyPositivePattern
		newCI.NumberFormat.CurrencyNegativePattern = orgCI.NumberFormat.CurrencyNegativePattern

		Return newCI
	End Function

	Public Function MakePeriodTable(ByVal typ As pmStruct.Data.PeriodType) As DataTable

		Dim tableName = typ.ToLocalizedString()
		Dim rtrn As New DataTable(tableName)

		Dim periodResult = Me.PeriodicResults.GetPeriodicData(typ)
		Dim colDate = Properties.Resources.DISPLAY_COLUMN_DATE
		' The equity and return headers are resource patterns with the formatter's currency symbol
		' filled in.
		Dim colEquity = String.Format(Properties.Resources.DISPLAY_COLUMN_EQUITY_SYMBOL, Me.mReportFormatter.CurrencySymbol)
		Dim colChange = String.Format(Properties.Resources.DISPLAY_COLUMN_RETURN_SYMBOL, Me.mReportFormatter.CurrencySymbol)
		Dim colPctChange = Properties.Resources.DISPLAY_COLUMN_RETURN_PCT
		Dim colPctChangeFixed = Properties.Resources.DISPLAY_COLUMN_RETURN_FIXED_PCT

		rtrn.Columns.Add(colDate, GetType(Date))
		rtrn.Columns.Add(colEquity, GetType(Double))
		rtrn.Columns.Add(colChange, GetType(Double))
		rtrn.Columns.Add(colPctChange, GetType(Double))
		' The fixed-percentage column exists only for non-zero initial capital, and the row loop
		' checks the same condition. Both checks must stay in step, because writing to a missing
		' column throws. Each check re-queries the settings table.
		If Not Me.InitialCapital = 0 Then
			rtrn.Columns.Add(colPctChangeFixed, GetType(Double))
		End If

		For Each per In periodResult
			Dim dr As DataRow = rtrn.NewRow
			dr(colDate) = per.StartDate
			dr(colEquity) = per.Equity
			dr(colChange) = per.Change
			dr(colPctChange) = per.ProRatedPctChange
			If Not Me.InitialCapital = 0 Then
				dr(colPctChangeFixed) = per.ProRatedPctChangeFixed
			End If
			rtrn.Rows.Add(dr)
		Next

		Return rtrn

	End Function

	''' <summary>
	''' Collects the Name and Value attributes of Parameter elements found under Strategy elements
	''' inside Group elements as "name=value; " pairs, so Name="Len" Value="14" adds "Len=14; ".
	''' Setting XmlResolver to Nothing stops external resources from being resolved. Any exception
	''' is logged and returns an empty string, discarding pairs already gathered.
	''' </summary>
	Public Shared Function ParseParameterXML(ByVal xmlstr As String) As String
		Try
			Dim reader As New Xml.XmlTextReader(New System.IO.StringReader(xmlstr))
			reader.XmlResolver = Nothing

			Dim allOutput As String = ""
			While reader.Read
				If reader.NodeType = Xml.XmlNodeType.Element And _
					reader.Name = "Group" Then
					Dim groupName As String = reader.GetAttribute(ReportGenerator.SETTINGS_COL_NAME)
					While reader.Read
						' And binds tighter than OrElse, so the inner scan stops at any node named
						' Group or at a Strategy end tag.
						If reader.Name = "Group" OrElse _
						   reader.NodeType = Xml.XmlNodeType.EndElement And reader.Name = "Strategy" Then
							Exit While
						ElseIf reader.Name = "Strategy" Then
							Dim strategyName As String = reader.GetAttribute(ReportGenerator.SETTINGS_COL_NAME)
							' Skip the text
							reader.Read()
							' Now at first Parameter node
							While reader.NodeType = Xml.XmlNodeType.Element And _
								reader.Name = "Parameter"
								Dim paramName As String = reader.GetAttribute(ReportGenerator.SETTINGS_COL_NAME)
								Dim paramVal As String = reader.GetAttribute(ReportGenerator.SETTINGS_COL_VAL)
								allOutput &= paramName & "=" & paramVal & "; "
								' Move to the end elem
								reader.Read()
								' Move to the next Parameter - if there is one
								reader.MoveToContent()
							End While
						End If

					End While
				End If

			End While

			Return allOutput


		Catch ex As Exception
			pmError.PexErrorLog.Write("ReportGenerator.ParseParameterXML - Exception:")
			pmError.PexErrorLog.Write(ex)
			Return String.Empty

		End Try
	End Function

	Private Function SettingValue(ByVal valName As String) As Double
		' Doubling single quotes keeps a name containing an apostrophe from breaking the Select
		' filter expression.
		Dim foundRows() As DataRow = mSettingsTable.Select(SETTINGS_COL_NAME & "='" & Replace(valName, "'", "''") & "'")

		' Zero or several matching rows both give 0, so a duplicated setting name reads as 0.
		If IsNothing(foundRows) OrElse foundRows.Length <> 1 Then
			Return 0.0#
		End If
		Dim rtrn As Double = 0.0

		Try
			Dim strRtrn As String = foundRows(0)(SETTINGS_COL_VAL)
			' A ValueDec column is taken as the number directly. Otherwise the Value text is
			' parsed, so "$100,000" with symbol "$" and a comma-grouping culture gives 100000, and
			' "5 %" gives 5, not 0.05.
			If mSettingsTable.Columns.Contains(SETTINGS_COL_VAL_DEC) Then
				rtrn = foundRows(0)(SETTINGS_COL_VAL_DEC)
			Else
				' removes any %, spaces or currency symbols 
				If Not String.IsNullOrEmpty(strRtrn) Then
					Dim trimChars() As Char = {"%", " ", mReportFormatter.CurrencySymbol(0)}
					Dim trimmed As String = strRtrn.Trim(trimChars)
					' if it does not change the string, because formatting is different
					If Not Double.TryParse(trimmed, Globalization.NumberStyles.Number, mReportFormatter.UserCulture(), rtrn) Then
						rtrn = 0
					End If
					Return rtrn
				End If
			End If

		Catch ex As Exception
			pmError.PexErrorLog.Write("ReportGenerator.SettingValue - Exception:")
			pmError.PexErrorLog.Write(ex)

		End Try
		Return rtrn
	End Function

	Private Function SettingStrValue(ByVal valName As String) As String
		Dim foundRows() As DataRow = mSettingsTable.Select(SETTINGS_COL_NAME & "='" & Replace(valName, "'", "''") & "'")

		If IsNothing(foundRows) OrElse foundRows.Length <> 1 Then
			Return String.Empty
		End If
		' Convert.ToString turns a DBNull cell into an empty string.
		Return Convert.ToString(foundRows(0)(SETTINGS_COL_VAL))

	End Function

	Private ReadOnly Property InitialCapital() As Double
		Get
			' The key is a resource string, not the SETTINGS_INTICAP constant, and every read runs
			' a new Select on the settings table.
			Return SettingValue(Properties.Resources.STR_INITIAL_CAPITAL)
		End Get

	End Property

	Private ReadOnly Property RiskFreeRate() As Double
		Get
			Return SettingValue(Properties.Resources.STR_RISK_FREE_RATE)
		End Get
	End Property

	Private ReadOnly Property SharpePeriod() As pmStruct.Data.PeriodType
		Get
			Return pmStruct.Data.PeriodType.FromString(SettingStrValue(Properties.Resources.STR_SHARPE_PERIOD))
		End Get
	End Property

	Private ReadOnly Property Commissions() As String
		Get
			Return SettingStrValue(Properties.Resources.STR_COMMISSIONS)
		End Get
	End Property

	Private ReadOnly Property Slippage() As String
		Get
			Return SettingStrValue(Properties.Resources.STR_SLIPPAGE)
		End Get
	End Property

	''' <summary>
	''' Takes the mean, sums the squared deviations, divides by N minus 1 for a sample (the default)
	''' or by N, and takes the square root. For {2,4,4,4,5,5,7,9} the mean is 5 and the sum is 32,
	''' giving 2 as a population value or about 2.138 as a sample. An empty array or a single value
	''' in sample mode returns 0.
	''' </summary>
	Public Shared Function StdDev(ByVal nums() As Double, Optional ByVal sampleStdDev As Boolean = True) As Double
		If nums.Length = 0 Then
			Return 0
		End If
		Dim N As Integer = nums.Length
		Dim Expectation As Double = 0
		For Each d As Double In nums
			Expectation += d
		Next
		Expectation /= N
		Dim SumOfSquaresOfDifferences As Double = 0
		For Each val As Double In nums
			SumOfSquaresOfDifferences += (val - Expectation) ^ 2
		Next
		Dim dev As Integer = N
		If sampleStdDev Then dev -= 1
		If dev = 0 Then Return 0
		Return Math.Sqrt((1 / dev) * SumOfSquaresOfDifferences)

	End Function
End Class
