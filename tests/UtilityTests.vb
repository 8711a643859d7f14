''' <summary>
''' The formatter, the parameter text, the standard deviation, the captions and the row readers.
''' </summary>
Public Class UtilityTests

	''' <summary>
	''' Currency in en-US, everything else in de-DE.
	''' </summary>
	Private Shared ReadOnly mFormatter As New ReportFormatter(CultureInfo.GetCultureInfo("en-US"), CultureInfo.GetCultureInfo("de-DE"), CultureInfo.GetCultureInfo("en-US"))

	''' <summary>
	''' Numbers and dates follow de-DE: a plain double gets no grouping, while a decimal count or an
	''' integer adds the '.' group separator; the trailing string is what NaN, Date.MinValue or an
	''' empty string turn into.
	''' </summary>
	<Fact>
	Public Sub FormatterFormatsNumbersDatesAndCurrencyInItsCultures()
		Assert.Equal("1234,5", mFormatter.Format(1234.5))
		Assert.Equal("1.234,50", mFormatter.Format(1234.5, 2))
		Assert.Equal("1.234", mFormatter.Format(1234))
		Assert.Equal("n/a", mFormatter.Format(Double.NaN, 2, "n/a"))
		Assert.Equal("02.01.2024", mFormatter.Format(#1/2/2024#))
		Assert.Equal("-", mFormatter.Format(Date.MinValue, "-"))
		Assert.Equal("02.01.2024 15:04", mFormatter.FormatTime(#1/2/2024 3:04:00 PM#))
		Assert.Equal("-", mFormatter.Format("", "-"))
		' FormatInvariant writes a '.' decimal even though numbers otherwise use de-DE.
		Assert.Equal("1234.5", mFormatter.FormatInvariant(1234.5))
		Assert.Equal("$1,234.50", mFormatter.FormatCurrency(1234.5))
		' Percentages are scaled by 100 and shown with two decimals and de-DE spacing, so 0.125
		' becomes 12,50 %.
		Assert.Equal("12,50 %", mFormatter.FormatPercentage(0.125))
		Assert.Equal("$", mFormatter.CurrencySymbol)
	End Sub

	<Fact>
	Public Sub TimeSpansShowHoursMinutesOrSecondsAndPricesTheirDecimals()
		' A day folds into hours, so 1 day 3 h 5 min reads 27 hrs 5 min; shorter spans show
		' minutes and seconds, or seconds alone.
		Assert.Equal("27 hrs 5 min", mFormatter.Format(New TimeSpan(1, 3, 5, 0)))
		Assert.Equal("2 min 5 sec", mFormatter.Format(New TimeSpan(0, 2, 5)))
		Assert.Equal("30 sec", mFormatter.Format(TimeSpan.FromSeconds(30)))

		' GetFormattedPrice puts a negative in parentheses and uses a '.' decimal despite de-DE;
		' the second argument sets the decimals, two for 3 and 99 and six for 13.
		Assert.Equal("($1,234.50)", mFormatter.GetFormattedPrice("$", 3, -1234.5))
		Assert.Equal("EUR1.234560", mFormatter.GetFormattedPrice("EUR", 13, 1.23456))
		Assert.Equal("EUR2.00", mFormatter.GetFormattedPrice("EUR", 99, 2))
	End Sub

	<Fact>
	Public Sub ParameterXmlGivesNameValuePairs()
		Dim xml As String = "<Inputs><Group Name=""G""><Strategy Name=""Breakout""><Parameter Name=""Length"" Value=""20""/>" &
			"<Parameter Name=""Stop"" Value=""2.5""/></Strategy><Strategy Name=""Exit""><Parameter Name=""Bars"" Value=""5""/></Strategy></Group></Inputs>"

		' Parameters of all strategies are joined in document order as Name=Value with '; ' after
		' each one, the last included, and group and strategy names are dropped.
		Assert.Equal("Length=20; Stop=2.5; Bars=5; ", ReportGenerator.ParseParameterXML(xml))
	End Sub

	<Fact>
	Public Sub StdDevIsSampleOrPopulation()
		Dim nums() As Double = {2, 4, 4, 4, 5, 5, 7, 9}

		' The mean is 5 and the squared deviations sum to 32, so the population deviation is
		' sqrt(32 / 8) = 2, while the default divides by 7 for the sample.
		Assert.Equal(2.0, ReportGenerator.StdDev(nums, False), 12)
		Assert.Equal(Math.Sqrt(32 / 7.0), ReportGenerator.StdDev(nums), 12)
		' One value or none yields 0 instead of a division by zero.
		Assert.Equal(0.0, ReportGenerator.StdDev({5.0}))
		Assert.Equal(0.0, ReportGenerator.StdDev({}))
	End Sub

	<Fact>
	Public Sub CaptionsByLabelId()
		Assert.Equal("Sharpe Ratio", pmReportItems.GetLocalizedStr(pmReportItems.ID_REPORT_SHARPE_RATIO))
		Assert.Equal("Longest Time Between Equity Peaks (days)", pmReportItems.GetLocalizedStr(pmReportItems.ID_REPORT_LONGEST_TIME_BETWEEN_EQUITY_PEAKS_DAYS))
		' An id without a caption, such as the blank cell or the next results id, gives an empty
		' string.
		Assert.Equal("", pmReportItems.GetLocalizedStr(pmReportItems.ID_REPORT_BLANK_CELL))
		Assert.Equal("", pmReportItems.GetLocalizedStr(pmReportItems.RPT_EQUITY_RESULTS_MAXIMUM_RUNUP))
	End Sub

	<Fact>
	Public Sub RowReadersTurnDBNullAndBadValuesIntoDefaults()
		Dim tbl As New DataTable
		tbl.Columns.Add("v", GetType(Object))
		Dim good As DataRow = tbl.Rows.Add(10000000.0)
		Dim null As DataRow = tbl.Rows.Add(DBNull.Value)
		Dim bad As DataRow = tbl.Rows.Add("abc")

		' 10000000 read as a TimeSpan is ten million ticks, one second, and a non-zero number
		' reads as True for GetDBBit.
		Assert.Equal(TimeSpan.FromSeconds(1), DataTableCollection.GetDBTimeSpan(good, "v"))
		Assert.Equal(10000000.0, DataTableCollection.GetDBDouble(good, "v"))
		Assert.Equal(10000000, DataTableCollection.GetDBInteger(good, "v"))
		Assert.True(DataTableCollection.GetDBBit(good, "v"))
		Assert.Equal("abc", DataTableCollection.GetDBString(bad, "v"))
		Assert.Equal(#1/2/2024#, DataTableCollection.GetDBDate(tbl.Rows.Add(#1/2/2024#), "v"))
		' DBNull and non-numeric text both give defaults, and a date defaults to Date.Today rather
		' than Date.MinValue.
		For Each r As DataRow In {null, bad}
			Assert.Equal(TimeSpan.Zero, DataTableCollection.GetDBTimeSpan(r, "v"))
			Assert.Equal(0.0, DataTableCollection.GetDBDouble(r, "v"))
			Assert.Equal(0.0, DataTableCollection.GetDBDecimal(r, "v"))
			Assert.Equal(0, DataTableCollection.GetDBInteger(r, "v"))
			Assert.False(DataTableCollection.GetDBBit(r, "v"))
			Assert.Equal(Date.Today, DataTableCollection.GetDBDate(r, "v"))
		Next
		' GetDBString returns an empty string for DBNull but keeps non-numeric text as it is.
		Assert.Equal("", DataTableCollection.GetDBString(null, "v"))
	End Sub

End Class
