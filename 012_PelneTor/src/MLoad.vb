' Asks PLM for a file through the browseFiles transaction and opens the returned model.
Imports System.Runtime.InteropServices


Module MLoad
    ''' <summary>
    ''' modelFullName is ByRef: it receives ModelFullName from the reply, keeps the caller's value
    ''' when the reply is Nothing, and a blank result opens nothing yet still returns True.
    ''' </summary>
    Public Function OpenFile(ByRef modelFullName As String) As Boolean
        OpenFile = False

        Try
            logStart()
            If Not connect(Nothing) Then Exit Function

            Dim objUtility As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
            Dim loadOptions As CalroTec.CFieldCollection = Nothing

            Dim request As CalroTec.CXPlmDocument = New CalroTec.CXPlmDocument
            request.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "browseFiles", Nothing)
            ' A missing browseFiles entry returns False; the Finally still calls logEnd.
            If request.ParameterList Is Nothing Then Exit Function
            Dim reply As CalroTec.CXPlmDocument = xplmPLM.InvokeMethod(request)

            If Not reply Is Nothing Then
                modelFullName = reply.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            End If

            If modelFullName.Trim.Length > 0 Then
                open(modelFullName, loadOptions)

            End If
            OpenFile = True
            Exit Function
        Catch ex As Exception

            ' error handling
            errorhandler(ex)
        Finally
            logEnd()
        End Try

    End Function

End Module
