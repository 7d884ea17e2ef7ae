''' <summary>
''' Moves the active drawing to a chosen older version or to the latest version in the vault. Both
''' functions act on the first selected model only. When a version is to be loaded, they write it
''' into that document's fields as a Version field, send a getVersions request built from the
''' document, and reopen the open documents. getVersion takes the version from the reply to a
''' history request, in which the user picks a version. getLatestVersion derives it by comparing the
''' local and latest version fields from the bulk file-detail lookup.
''' </summary>
Module MHistory

    ''' <summary>
    ''' Retrieve the version of current model
    ''' </summary>
    ''' <param name="pInputData"></param>
    ''' <returns>Version of current model file</returns>
    Public Function getVersion(pInputData As CalroTec.IXPlmDocument) As Boolean
        ' Early exits jump to Finalize and leave getVersion False, while Finally still writes
        ' logEnd. Exceptions are logged and rethrown.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            ' If the vault test fails, nothing is done and True is returned.
            If isDocumentInVault(Nothing) Then

                Dim docs As CalroTec.IXPlmDocumentCollection = Nothing

                If connect("") = False Then
                    getVersion = False
                    GoTo Finalize
                End If

                ' Only the AutoCAD selection fills docs. With input data given, docs stays Nothing
                ' and the function returns True without a request.
                If pInputData Is Nothing Then
                    'get model details of this document
                    docs = getSelectedModels_AutoCAD()
                End If

                If docs Is Nothing = False Then

                    'showHistories
                    Dim activeFile As CalroTec.IXPlmDocument = docs.Item(1)

                    ' Only the first selected model is used; any further selected models are
                    ' ignored.
                    Dim parentDoc As New CalroTec.CXPlmDocument
                    ' The showHistories head with a single showHistory child, built from the
                    ' model, forms the history request.
                    parentDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "showHistories", Nothing)
                    If parentDoc.ParameterList Is Nothing Then
                        getVersion = False
                        GoTo Finalize
                    End If
                    log(3, "HEADDOCUMENT", parentDoc)

                    Dim childDoc As New CalroTec.CXPlmDocument
                    childDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "showHistory", activeFile)
                    If childDoc.ParameterList Is Nothing Then
                        getVersion = False
                        GoTo Finalize
                    End If

                    log(3, "CHILDDOCUMENT", childDoc)
                    If parentDoc.Children Is Nothing Then parentDoc.Children = New CalroTec.CXPlmDocumentCollection
                    parentDoc.Children.Add(childDoc)

                    'check if there are files with view level to be opned to full level; for open files the view level 
                    ' cannot be modified
                    If FilterOpenDocuments() = False Then
                        getVersion = False
                        GoTo Finalize
                    End If

                    Dim outDoc As CalroTec.IXPlmDocument
                    outDoc = pdmpConnector.InvokeMethod(parentDoc)
                    log(3, "OUTPUT", outDoc)

                    Dim outField As CalroTec.IField
                    'check if user selected already a version or not
                    outField = outDoc.Children(1).ParameterList.FieldCollection.getItemByName("Version")
                    ' Update2 puts the chosen Version into the model's own fields, so the
                    ' getVersion child built next from activeFile carries it. For example, picking
                    ' version 4 leaves Version=4 in activeFile, and the getVersions request then
                    ' sends that value.
                    If outField Is Nothing = False Then
                        'set version
                        log(3, "Version '" & outField.toString() & "' was selected")

                        'build pdmp call
                        activeFile.ParameterList.FieldCollection.Update2(outField)

                        'select the chosen version
                        parentDoc = New CalroTec.CXPlmDocument
                        parentDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getVersions", Nothing)
                        If parentDoc.ParameterList Is Nothing Then
                            getVersion = False
                            GoTo Finalize
                        End If
                        log(3, "HEADDOCUMENT", parentDoc)

                        childDoc = New CalroTec.CXPlmDocument
                        childDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getVersion", activeFile)
                        If childDoc.ParameterList Is Nothing Then
                            getVersion = False
                            GoTo Finalize
                        End If

                        If parentDoc.Children Is Nothing Then parentDoc.Children = New CalroTec.CXPlmDocumentCollection
                        parentDoc.Children.Add(childDoc)

                        log(3, "HEADDOCUMENT", childDoc)

                        Dim undoDoc As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(parentDoc)
                        log(3, "OUTPUT", undoDoc)
                        ' Only a first child with a parameter list is checked for, and this
                        ' decides just the log lines, not the result.
                        If undoDoc.Children Is Nothing = False AndAlso undoDoc.Children(1) Is Nothing = False AndAlso undoDoc.Children(1).ParameterList Is Nothing = False Then
                            log(3, "model was complete reloaded")
                            log(3, "workspace was updated")
                        End If
                    End If

                    ' The reopen runs whether or not a version was picked, and a failed reopen
                    ' returns False.
                    If ReopenDocuments() = False Then
                        getVersion = False
                        GoTo Finalize
                    End If

                End If
            End If

            getVersion = True

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try

Finalize:

    End Function

    ''' <summary>
    ''' Step to latest version of current model
    ''' </summary>
    ''' <param name="pInputData"></param>
    ''' <returns>The latest version of the current model</returns>
    Public Function getLatestVersion(pInputData As CalroTec.IXPlmDocument) As Boolean
        ' As in getVersion, early exits leave the result False, and exceptions are logged and
        ' rethrown.
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            ' If the vault test fails, nothing is done and True is returned.
            If isDocumentInVault(Nothing) Then

                Dim docs As CalroTec.IXPlmDocumentCollection = Nothing

                If connect("") = False Then
                    getLatestVersion = False
                    GoTo Finalize
                End If

                ' With input data given, docs stays Nothing, the Count test below fails and True
                ' is returned.
                If pInputData Is Nothing Then
                    'get model details of this document
                    docs = getSelectedModels_AutoCAD()
                End If

                'currently only one model can be processed because based by idea pdm explorer do not allow 
                'multiple file selection, currently the hooks are not hooked for this command
                'the fact about hooks are not implemented in the commands is missused in other commands as version

                If docs Is Nothing = False AndAlso docs.Count > 0 Then

                    'function GetFileDetail 
                    Dim activeFile As CalroTec.IXPlmDocument = getFileDetails_Bulk(docs).Item(1)

                    ' getFileDetails_Bulk returns the documents with their vault details, and only
                    ' the first is used. If either version field is missing, nothing is loaded and
                    ' True is returned.
                    Dim localVersion As CalroTec.IField = activeFile.ParameterList.FieldCollection.getItemByName("mlLocalVersion")
                    Dim latestVersion As CalroTec.IField = activeFile.ParameterList.FieldCollection.getItemByName("mlLatestVersion")

                    If localVersion Is Nothing = False AndAlso latestVersion Is Nothing = False Then

                        log(3, "locale version '" & localVersion.toString() & "'")
                        log(3, "latest version '" & latestVersion.toString() & "'")

                        ' Values are compared with =. For example, local 3 and latest 5 differ and
                        ' lead to a request for version 5, while equal values go straight to the
                        ' log line.
                        If Not (localVersion.Value = latestVersion.Value) Then

                            ' The clone is renamed Version, the same field name getVersion writes
                            ' from the history reply, so the getVersion child below is built with
                            ' the latest version.
                            Dim fieldOut As CalroTec.IField = latestVersion.clone()
                            fieldOut.Name = "Version"

                            'write the version
                            activeFile.ParameterList.FieldCollection.Update2(fieldOut)

                            'pdmp call
                            Dim parentDoc As New CalroTec.CXPlmDocument
                            parentDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getVersions", Nothing)
                            If parentDoc.ParameterList Is Nothing Then
                                getLatestVersion = False
                                GoTo Finalize
                            End If
                            log(3, "HEADDOCUMENT", parentDoc)

                            Dim childDoc As New CalroTec.CXPlmDocument
                            childDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getVersion", activeFile)
                            If childDoc.ParameterList Is Nothing Then
                                getLatestVersion = False
                                GoTo Finalize
                            End If
                            If parentDoc.Children Is Nothing Then parentDoc.Children = New CalroTec.CXPlmDocumentCollection
                            parentDoc.Children.Add(childDoc)
                            log(3, "CHILDDOCUMENT3", childDoc)

                            'check if there are files with view level to be opned to full level; for open files the view level 
                            ' cannot be modified
                            If FilterOpenDocuments() = False Then
                                ' A failed filter exits without assigning the result, so the
                                ' function returns False; a failed reopen below ends the same way.
                                GoTo Finalize
                            End If

                            'use pdmplib to get commit result
                            Dim undoDoc As CalroTec.IXPlmDocument = pdmpConnector.InvokeMethod(parentDoc)
                            log(3, "OUTPUT1", undoDoc)

                            ' Here the reopen runs before the reply is examined, unlike in
                            ' getVersion, and only when a version change was requested.
                            If ReopenDocuments() = False Then
                                GoTo Finalize
                            End If

                            If undoDoc.Children Is Nothing = False AndAlso undoDoc.Children(1) Is Nothing = False AndAlso undoDoc.Children(1).ParameterList Is Nothing = False Then
                                log(3, "model was complete reloaded")
                                log(3, "workspace was updated")
                            End If

                        Else
                            ' Equal values mean the latest version is already loaded, so nothing
                            ' is requested or reopened.
                            log(3, "latest version is loaded, '" & latestVersion.toString() & "'")
                        End If
                    End If
                End If
            End If

            ' This is also reached when no model was selected, the vault test failed, or a version
            ' field was missing.
            getLatestVersion = True

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try

' Each GoTo lands here with getLatestVersion False, either assigned or left at its default.
Finalize:

    End Function

End Module
