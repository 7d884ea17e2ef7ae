Imports CalroTec
Imports XPlmComLog

''' <summary>
''' Start, logging and error handling of the file-format plug-in engine. It shows no dialogs: an
''' error is logged and kept in errorMessage for the caller.
''' </summary>
Module MUtilities

    ''' <summary>
    ''' Each engine constructor calls this; the utilities and the logger are created only on the
    ''' first call and kept in the module's fields, and the result is always True.
    ''' </summary>
    Friend Function initApplication() As Boolean
        If utilities Is Nothing Then
            utilities = New SolmeTro.CXPlmUtilities
            ' The configuration files are read once here, before any GetProperty call below.
            utilities.ReadXmlConfigurationFiles()
        End If
        If comLog Is Nothing Then
            comLog = New LogManager
            Dim logFile As String = utilities.GetProperty("PDMPLogFile")
            ' Logging starts only when EnablePDMPLogging is "true" in any case (so "TRUE" counts)
            ' and PDMPLogFile is set; otherwise the LogManager exists but Create is not called
            ' here.
            If String.Equals(utilities.GetProperty("EnablePDMPLogging"), "true", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrEmpty(logFile) Then
                Dim lParam As IFieldCollection = New CFieldCollection
                lParam.AddField("File", logFile)
                ' The default type applies only when the property returns Nothing; an empty string
                ' is passed on as it is.
                lParam.AddField("Type", If(utilities.GetProperty("PDMPLogType"), "SharedXMLAppendLog"))
                ' Val takes the leading number, so "3" and "3 (trace)" both give level 3, and text
                ' without leading digits gives 0.
                lParam.AddField("LogLevel", CInt(Val(utilities.GetProperty("PDMPLogLevel"))))
                lParam.AddField("IncludeDate", utilities.GetProperty("PDMPLogIncludeDate"))
                lParam.AddField("Title", System.Reflection.Assembly.GetExecutingAssembly().FullName)
                comLog.RegisterName(pdmpLoggingTagName, pdmpLoggingTagName)
                comLog.Create(lParam)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only the latest message is kept in errorMessage; the log gets the full exception text at
    ''' level 1.
    ''' </summary>
    Friend Sub errorhandler(ByVal ex As Exception)
        errorMessage = ex.Message
        If comLog?.Enabled Then comLog.WriteError(pdmpLoggingTagName, 1, ex.ToString())
    End Sub

    ''' <summary>
    ''' A script engine reports a failed macro in the ErrorMessage field of its output; that ends the
    ''' job here.
    ''' </summary>
    Friend Sub checkResult(ByVal pResult As IXPlmDocument)
        ' Any missing link in the chain gives Nothing, so a result without a parameter list passes
        ' as success.
        Dim msg As String = pResult?.ParameterList?.FieldCollection?.getItemByName2("ErrorMessage")
        If Not String.IsNullOrEmpty(msg) Then Throw New Exception(msg)
    End Sub

    Friend Sub logStart(ByVal method As System.Reflection.MethodBase, ByVal level As Integer)
        If comLog?.Enabled Then comLog.Enter(pdmpLoggingTagName, level, method.Name)
    End Sub

    Friend Sub logEnd(ByVal level As Integer)
        If comLog?.Enabled Then comLog.Leave(pdmpLoggingTagName, level)
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal message As String)
        If comLog?.Enabled Then comLog.WriteInfo(pdmpLoggingTagName, level, message)
    End Sub

    Friend Sub log(ByVal level As Integer, ByVal message As String, ByVal paramList As IParameterList)
        If comLog?.Enabled Then
            comLog.WriteInfo(pdmpLoggingTagName, level, message)
            comLog.WriteParameterList(pdmpLoggingTagName, level, paramList, True)
        End If
    End Sub

End Module
