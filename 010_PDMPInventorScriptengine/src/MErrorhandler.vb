' Appends timestamped critical messages to an init log named after the script engine assembly, in
' an XPLM folder resolved relative to the appdata environment variable. Any failure while writing
' is swallowed.
Imports System.IO
Imports System.Reflection
Module MErrorHandler

	Sub HandleCritical(ex As Exception)
		HandleCritical(ex.ToString)
	End Sub

	Sub HandleCritical(message As String)
		Dim logFolder As String
		Dim logFile As String

		Try
			logFolder = $"{Environment.GetEnvironmentVariable("appdata")}\\..\\XPLM"
			logFile = System.IO.Path.Combine(logFolder, $"xplm_{Assembly.GetAssembly(GetType(CScriptEngine)).GetName().Name}.init.log")

			Directory.CreateDirectory(logFolder)
			File.AppendAllText(logFile,
				$"{DateTime.Now} - {message}" & Environment.NewLine)
		Catch ex As Exception
		End Try
	End Sub
End Module
