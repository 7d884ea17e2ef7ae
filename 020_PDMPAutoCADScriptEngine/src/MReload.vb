' Closes AutoCAD drawings that are about to be written and later reopens them. Either
' FilterOpenDocuments overload resets two module fields and records every drawing it closes,
' together with the drawing that was active. ReopenDocuments reads those fields to open the
' drawings again and reactivate the former active one. The fields are shared by all callers, so
' each filter call must be paired with a ReopenDocuments call before the next filter call replaces
' the list. Before anything is closed, the user is warned if a drawing comes from a read-only
' location and may cancel.
Imports CalroTec

Module MReload

    ''' <summary>
    ''' Full names in the order they were closed. The field is Nothing until the first filter call,
    ''' which ReopenDocuments treats as nothing to reopen.
    ''' </summary>
    Private m_modelFullNamesToReopen As List(Of String)
    ''' <summary>
    ''' Full name of the drawing that was active at filter time. It may be a drawing that was not
    ''' closed; it is still reactivated if open.
    ''' </summary>
    Private m_activeDocModelFullName As String

    ''' <summary>
    ''' Closes only the open drawings that appear in aFlatDocumentList. A list entry without a
    ''' ModelFullName uses its first child's name, and entries with neither are skipped. Each open
    ''' drawing matches at most one entry. A Nothing list skips everything, including the reset of
    ''' the fields, and returns True.
    ''' </summary>
    Public Function FilterOpenDocuments(ByVal aFlatDocumentList As IXPlmDocumentCollection) As Boolean
        Dim openDocsFieldColl As IFieldCollection = Nothing
        Dim openDoc As Object = Nothing
        Dim activeDocFromAutoCAD As IXPlmDocument = Nothing
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)

            If Not aFlatDocumentList Is Nothing Then
                If Not CheckOnReadOnlyDocuments(aFlatDocumentList) Then
                    Return False
                End If
                m_modelFullNamesToReopen = New List(Of String)
                m_activeDocModelFullName = Nothing
                openDocsFieldColl = AutoCADConnector.GetOpenDocuments()
                activeDocFromAutoCAD = AutoCADConnector.GetActiveDocument2()
                If activeDocFromAutoCAD IsNot Nothing Then
                    m_activeDocModelFullName = activeDocFromAutoCAD.ParameterList.getFieldFromFieldCollection("ModelFullName").StringValue
                End If
                For Each openDocField As IField In openDocsFieldColl
                    Dim modelFullName As String = openDocField.StringValue
                    For Each doc As IXPlmDocument In aFlatDocumentList
                        Dim plmModelFullName As IField = doc.ParameterList.getFieldFromFieldCollection("ModelFullName")
                        If plmModelFullName Is Nothing AndAlso doc.Children IsNot Nothing AndAlso doc.Children.Count >= 1 Then
                            plmModelFullName = doc.Children(1).ParameterList.getFieldFromFieldCollection("ModelFullName")
                        End If
                        If plmModelFullName Is Nothing Then
                            Continue For
                        End If
                        Dim attribute As String = plmModelFullName.StringValue
                        ' The comparison ignores case, so an open "C:\Vault\A.dwg" matches the
                        ' entry "c:\vault\a.DWG".
                        If modelFullName.ToLower.Equals(attribute.ToLower) Then
                            ' The name is recorded before GetDocument is called, so it is reopened
                            ' later even if no document object is found for it.
                            m_modelFullNamesToReopen.Add(modelFullName)
                            openDoc = AutoCADConnector.GetDocument(modelFullName)
                            If openDoc Is Nothing Then
                                Exit For
                            Else
                                Dim doc2 As IXPlmDocument = AutoCADConnector.CreateDocument(openDoc, 1)
                                Dim readOnlyFlag As String = doc2.ParameterList.getFieldFromFieldCollection("ModelAccess").StringValue
                                ' The ModelAccess value selects the second argument of Close: True
                                ' for the codes "06" and "02", False for any other code.
                                If readOnlyFlag.Equals("06") OrElse readOnlyFlag.Equals("02") Then
                                    AutoCADConnector.Close(openDoc, True)
                                Else
                                    AutoCADConnector.Close(openDoc, False)
                                End If
                                Exit For
                            End If
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
        ' Reached only after the Try finishes; the Return False from the read-only check skips it.
        Return True
    End Function

    ''' <summary>
    ''' Opens every recorded name in the order it was closed, then makes the remembered drawing
    ''' active again if it is open. The list is not cleared, so another call without a new filter
    ''' reopens the same names. The method returns True or throws.
    ''' </summary>
    Public Function ReopenDocuments() As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)
            If m_modelFullNamesToReopen IsNot Nothing Then
                For Each modelFullname As String In m_modelFullNamesToReopen
                    AutoCADConnector.Open(modelFullname)
                Next
            End If
            If Not String.IsNullOrEmpty(m_activeDocModelFullName) Then
                Dim objDoc As Object = AutoCADConnector.GetDocument(m_activeDocModelFullName)
                If objDoc IsNot Nothing Then
                    AutoCADConnector.SetActiveDocument(objDoc)
                End If
            End If
        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Closes every open drawing whose full name starts with VaultFullPath; this test is
    ''' case-sensitive, unlike the list overload. The fields are reset before the read-only prompt,
    ''' so cancelling leaves nothing to reopen.
    ''' </summary>
    Public Function FilterOpenDocuments() As Boolean
        Dim openDocsFieldColl As IFieldCollection = Nothing
        Dim modelFullName As String = Nothing
        Dim openDoc As Object = Nothing
        Dim activeDocFromAutoCAD As IXPlmDocument = Nothing
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)
            m_modelFullNamesToReopen = New List(Of String)
            m_activeDocModelFullName = Nothing
            openDocsFieldColl = AutoCADConnector.GetOpenDocuments()
            activeDocFromAutoCAD = AutoCADConnector.GetActiveDocument2()
            ' The prompt covers all open drawings, including those outside the vault path.
            If Not CheckOnReadOnlyDocuments(openDocsFieldColl) Then
                Return False
            End If
            If activeDocFromAutoCAD IsNot Nothing Then
                m_activeDocModelFullName = activeDocFromAutoCAD.ParameterList.getFieldFromFieldCollection("ModelFullName").StringValue
            End If
            If openDocsFieldColl IsNot Nothing Then
                For Each openDocField As IField In openDocsFieldColl
                    modelFullName = openDocField.StringValue
                    If modelFullName.StartsWith(VaultFullPath) Then
                        m_modelFullNamesToReopen.Add(modelFullName)
                        openDoc = AutoCADConnector.GetDocument(modelFullName)
                        If openDoc IsNot Nothing Then
                            Dim doc As IXPlmDocument = AutoCADConnector.CreateDocument(openDoc, 1)
                            Dim readOnlyFlag As String = doc.ParameterList.getFieldFromFieldCollection("ModelAccess").StringValue
                            If readOnlyFlag.Equals("06") OrElse readOnlyFlag.Equals("02") Then
                                AutoCADConnector.Close(openDoc, True)
                            Else
                                AutoCADConnector.Close(openDoc, False)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Stops at the first document that IsOpenedReadonly reports and asks a single yes/no question,
    ''' so one prompt covers the whole list. Only the answer No returns False.
    ''' </summary>
    Private Function CheckOnReadOnlyDocuments(aFlatDocumentList As IXPlmDocumentCollection) As Boolean
        ' It Is Not possible, to reload a document from a read-only directory. therefore we inform the user
        ' about it.

        Dim readOnlyDirFound As Boolean = False

        For Each doc As IXPlmDocument In aFlatDocumentList
            If IsOpenedReadonly(doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")) Then
                readOnlyDirFound = True
                Exit For
            End If
        Next

        If readOnlyDirFound Then
            If MsgBox(utilities.GetMessage("PDMP0124"), vbYesNo, utilities.GetMessage("PDMP0023")) = vbNo Then
                ' So we leave the methode according to the users decision.
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same check over plain full names, as returned by GetOpenDocuments.
    ''' </summary>
    Private Function CheckOnReadOnlyDocuments(aFieldCollection As IFieldCollection) As Boolean
        ' It Is Not possible, to reload a document from a read-only directory. therefore we inform the user
        ' about it.

        Dim readOnlyDirFound As Boolean = False

        For Each field As IField In aFieldCollection
            If IsOpenedReadonly(field.StringValue) Then
                readOnlyDirFound = True
                Exit For
            End If
        Next

        If readOnlyDirFound Then
            If MsgBox(utilities.GetMessage("PDMP0124"), vbYesNo, utilities.GetMessage("PDMP0023")) = vbNo Then
                ' So we leave the methode according to the users decision.
                Return False
            End If
        End If

        Return True
    End Function

End Module
