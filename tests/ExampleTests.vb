''' <summary>
''' Runs the example program on sample.xml from the test assembly's folder, capturing console output
''' in a StringWriter and restoring the console afterwards, then matches a few of the printed report
''' lines.
''' </summary>
Public Class ExampleTests

	<Fact>
	Public Sub ExamplePrintsTheReportsOfTheSampleDataSet()
		Dim output As New IO.StringWriter
		Dim saved As IO.TextWriter = Console.Out
		Console.SetOut(output)
		Try
			Assert.Equal(0, Example.Example.Main({IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.xml")}))
		Finally
			Console.SetOut(saved)
		End Try

		Dim text As String = output.ToString()
		Assert.Matches("(?m)^Monthly +Date +Equity \(\$\)", text)
		Assert.Matches("(?m)^Maximum Drawdown Date +12/8/2023", text)
		Assert.Matches("(?m)^Net profit +\$7,150\.00$", text)
		Assert.Matches("(?m)^Number of trades +12$", text)
	End Sub

End Class
