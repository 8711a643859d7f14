''' <summary>
''' Checks the monthly period table built from six bars, about two a month from January to March
''' 2024, with the initial capital given as the text "$100,000". Each month gives one row dated by
''' its first bar and closing at its last: February closes at 102000, up 1000 from January's 101000,
''' which is 1000 / 101000 and 0.01 of the capital.
''' </summary>
Public Class PeriodTableTests

	Private Shared Function Generator(ByVal initialCapital As String) As ReportGenerator
		Dim dates() As Date = {#1/1/2024#, #1/15/2024#, #2/1/2024#, #2/15/2024#, #3/1/2024#, #3/29/2024#}
		Dim equities() As Double = {100000, 101000, 103000, 102000, 104000, 106000}
		Return New ReportGenerator(TestData.Formatter(), TestData.EquityCurve(dates, equities), TestData.Instruments(),
			TestData.RunupsDrawdowns(), TestData.RunupsDrawdowns(), TestData.Settings(initialCapital, "5 %", "Monthly"))
	End Function

	<Fact>
	Public Sub MonthlyTableHasOneRowPerMonthWithItsReturns()
		Dim tbl As DataTable = Generator("$100,000").MakePeriodTable(pmStruct.Data.PeriodType.Monthly)

		Assert.Equal("Monthly", tbl.TableName)
		Assert.Equal({"Date", "Equity ($)", "Return ($)", "Return (%)", "Return (% of Initial Capital)"},
			(From c As DataColumn In tbl.Columns Select c.ColumnName).ToArray())
		Assert.Equal(3, tbl.Rows.Count)
		Dim feb As DataRow = tbl.Rows(1)
		Assert.Equal(#2/1/2024#, feb(0))
		Assert.Equal(102000.0, feb(1))
		Assert.Equal(1000.0, feb(2))
		Assert.Equal(1000.0 / 101000.0, CDbl(feb(3)), 12)
		Assert.Equal(0.01, CDbl(feb(4)), 12)
	End Sub

End Class
