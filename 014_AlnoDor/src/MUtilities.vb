''' <summary>
''' Sets up the shared host objects and the debug log that the other files use. initApplication
''' creates Application only once through the factory, replaces Utilities on every call, then runs
''' PrepareLogging. Logging turns on only when NXUtilities_Logging equals "true" in any letter case;
''' the log path then comes from NXUtilities_LogFile, the old log is deleted, and its folder is
''' created. Any exception during setup is swallowed. WriteDebugLog opens, appends one time-stamped
''' line and closes the file on each call. errorhandler logs the pending error and then clears it.
''' </summary>
Module MUtilities

    Public Sub initApplication()

        Try
            If (Application Is Nothing) Then
                Dim factory As SolmeTro.CXPlmClassFactory

                factory = New SolmeTro.CXPlmClassFactory
                Application = factory.Create

            End If

            Utilities = New SolmeTro.CXPlmUtilities
            PrepareLogging()

        Catch ex As Exception

        End Try
    End Sub

    Public Sub WriteDebugLog(ByVal message As String, Optional ByVal loglevel As Integer = 0)
        Try

            If Not isDebugMode Then
                Return
            End If

            Dim fileName As String = LogFileName

            Dim sWriter As IO.StreamWriter
            Dim s As String

            If fileName = "" Then
                Return
            End If

            If Not IO.File.Exists(fileName) Then
                sWriter = New IO.StreamWriter(fileName)
            Else
                sWriter = New IO.StreamWriter(fileName, True)
            End If

            If Not sWriter Is Nothing Then
                s = Format(Now(), "M/d/yyyy H:mm:ss ")
                sWriter.WriteLine(s & message)
                sWriter.Flush()
                sWriter.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub PrepareLogging()

        Dim configValue As String = Application.GetProperty("NXUtilities_Logging")

        isDebugMode = False

        If (configValue Is Nothing OrElse configValue.Trim.Length = 0) Then
            isDebugMode = False
            Return
        End If

        If configValue.ToLower = "true" Then
            isDebugMode = True

            LogFileName = Application.GetProperty("NXUtilities_LogFile")

            If IO.File.Exists(LogFileName) Then
                IO.File.Delete(LogFileName)
            End If

            If Not String.IsNullOrEmpty(LogFileName) Then
                Dim logDirectory As String = System.IO.Path.GetDirectoryName(LogFileName)
                If logDirectory <> "" AndAlso Not (System.IO.Directory.Exists(logDirectory)) Then
                    System.IO.Directory.CreateDirectory(logDirectory)
                End If
            End If

        End If

    End Sub

    Public Sub errorhandler()
        If Err.Number <> 0 Then
            WriteDebugLog(Err.Description, 0)
            Err.Clear()
        End If
    End Sub

End Module
