''' <summary>
''' The error log and the tab-separated debug files. Every file lives in one log folder, the
''' system temp folder, and each write appends one line.
''' </summary>
Public NotInheritable Class PexErrorLog

	Private Const ERROR_LOG_FILE As String = "PexErrorLog.txt"

	''' <summary>
	''' Appends one line, stamped with the local time, to the error log.
	''' </summary>
	Public Shared Sub Write(ByVal message As String)
		AppendLine(ERROR_LOG_FILE, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & message)
	End Sub

	''' <summary>
	''' Logs the exception's full text: type, message, inner exceptions and stack trace.
	''' </summary>
	Public Shared Sub Write(ByVal ex As Exception)
		Write(ex.ToString())
	End Sub

	''' <summary>
	''' Empties the named file, creating it when missing. A folder of Nothing or "" means the log
	''' folder.
	''' </summary>
	Public Shared Sub ClearLog(ByVal folder As String, ByVal fileName As String)
		File.WriteAllText(LogPath(folder, fileName), String.Empty)
	End Sub

	''' <summary>
	''' Appends the values, joined by tabs, as one line of the named file. An empty list writes an
	''' empty line.
	''' </summary>
	Public Shared Sub WriteTabbedData(ByVal values As List(Of String), ByVal fileName As String)
		AppendLine(fileName, String.Join(vbTab, values))
	End Sub

	Private Shared Function LogPath(ByVal folder As String, ByVal fileName As String) As String
		If String.IsNullOrEmpty(folder) Then folder = Path.GetTempPath()
		Return Path.Combine(folder, fileName)
	End Function

	Private Shared Sub AppendLine(ByVal fileName As String, ByVal line As String)
		File.AppendAllText(LogPath(Nothing, fileName), line & Environment.NewLine)
	End Sub

End Class
