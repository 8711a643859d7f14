Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' The error log and the debug files, all in the temp folder.
''' </summary>
Public Class ErrorLogTests

	''' <summary>
	''' This registry value turns the debug files on; the test sets it to 1 and then deletes it.
	''' </summary>
	Private Const SWITCH As String = "WriteTTestDebugInfo"

	Private Shared Function LogFile(ByVal name As String) As String
		Return Path.Combine(Path.GetTempPath(), name)
	End Function

	''' <summary>
	''' The registry key that ReportPeriodic.WriteTTestDebugInfo opens: the first string literal
	''' its code loads (ldstr, whose token's top byte is 0x70).
	''' </summary>
	Private Shared Function DebugSwitchKey() As String
		Dim m As MethodInfo = GetType(ReportPeriodic).GetMethod("WriteTTestDebugInfo", BindingFlags.NonPublic Or BindingFlags.Instance)
		Dim il() As Byte = m.GetMethodBody().GetILAsByteArray()
		' The scan stops five bytes before the end, so the four bytes that follow the opcode stay
		' in range.
		For i As Integer = 0 To il.Length - 5
			If il(i) = &H72 AndAlso il(i + 4) = &H70 Then Return m.Module.ResolveString(BitConverter.ToInt32(il, i + 1))
		Next
		Throw New InvalidOperationException("no key")
	End Function

	<Fact>
	Public Sub CaughtErrorsGoToTheErrorLog()
		' Emptying the log first lets the assertions see only this test's entry.
		pmError.PexErrorLog.ClearLog(Nothing, "PexErrorLog.txt")

		' The truncated XML makes ParseParameterXML catch the parse error, log it and return "".
		Assert.Equal("", ReportGenerator.ParseParameterXML("<Inputs><Group"))

		Dim log As String = File.ReadAllText(LogFile("PexErrorLog.txt"))
		' Each log line is a time stamp, a tab and the message, and the exception text includes
		' its type name.
		Assert.Contains(vbTab & "ReportGenerator.ParseParameterXML - Exception:", log)
		Assert.Contains("System.Xml.XmlException", log)
	End Sub

	<Fact>
	Public Sub CalculationsWriteTheDebugFilesWhenTheRegistrySwitchIsOn()
		Dim dates() As Date = {#1/1/2024#, #2/1/2024#, #3/1/2024#, #4/1/2024#, #5/1/2024#}
		Dim equities() As Double = {100000, 101000, 99000, 102000, 104000}
		Dim files() As String = {"DailyEquity.txt", "WeeklyEquity.txt", "AnnualEquity.txt", "DrawDownRunup.txt", "KRatioMonthly.txt", "RRRMonthly.txt", "SharpeRatio.txt"}
		For Each name As String In files
			File.Delete(LogFile(name))
		Next
		File.WriteAllText(LogFile("MonthlyEquity.txt"), "left from an earlier run" & vbLf)
		Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(DebugSwitchKey())
		key.SetValue(SWITCH, 1)
		Try
			' Constructing the analysis alone runs the calculations that write the files.
			Dim per As New ReportPeriodic(TestData.EquityCurve(dates, equities), TestData.RunupsDrawdowns(), TestData.RunupsDrawdowns(),
				100000, 0, pmStruct.Data.PeriodType.Monthly, TestData.Formatter())
		Finally
			' The value is removed even if construction throws, so later tests run with the switch
			' off.
			key.DeleteValue(SWITCH)
			key.Close()
		End Try

		For Each name As String In files
			Assert.True(File.Exists(LogFile(name)), name)
		Next
		Dim lines() As String = File.ReadAllLines(LogFile("MonthlyEquity.txt"))
		Assert.StartsWith("Type" & vbTab & "Bar" & vbTab & "PeriodDate" & vbTab, lines(0))
		Assert.StartsWith("Monthly" & vbTab & "3" & vbTab & "20240301 0000" & vbTab, lines(3))
	End Sub

End Class
