' Replaces the document selected in the designer with another stored version by asking the PDM
' connector for that version and reloading when needed. Both public functions follow one path:
' find the base directory, collect the selected documents, and add a Version field to the first
' one. They then send a getVersions or getLatestVersions request and reload through MLoad.reload.
' replaceByVersion first lets the user pick the version through a showHistory request, while
' replaceByLatestVersion adds the value "0". Each request is a two-level document whose child
' parameter list is built from the selected document.
Imports CalroTec

Module MHistory

    ''' <summary>
    ''' Replaces selected document by selected version
    ''' </summary>
    ''' <returns></returns>
    Public Function replaceByVersion(ByVal pInput As CParameterList, ByVal reloadMode As ReloadMode) As Boolean
        ' False is returned on any early exit or exception, and also when no reload is needed
        ' because the table is empty and the model is unmodified.
        replaceByVersion = False

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)

            If pInput Is Nothing Then
                Exit Function
            End If

            Dim baseDirectory As String = Nothing

            'Get base directory (needed for traversal)
            If (reloadMode = ReloadMode.Reload3D) Then
                ' For a 3D reload the directory comes from the selection object passed in
                ' ModelSelItemDispatch, otherwise from the MODELFULLNAME attribute read with
                ' GetAttribute. An exception here goes to errorhandler, and the result stays
                ' False.
                baseDirectory = getBaseDirectoryFromDispachPointer(pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value)
            Else
                Dim infoStrModel As String
                log(System.Reflection.MethodBase.GetCurrentMethod(), 3, "SD: calling GetAttribute")
                infoStrModel = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")
                If Not String.IsNullOrEmpty(infoStrModel) Then
                    baseDirectory = utilities.GetPathByFullname(infoStrModel)
                End If

            End If

            ' An empty attribute leaves baseDirectory as Nothing, which shows the error message
            ' and stops. MLoad.reload needs this directory later.
            If baseDirectory Is Nothing Then
                messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("SDE0718"), MsgBoxStyle.Critical)
                replaceByVersion = False
                Exit Function
            End If

            Dim selectedDocuments As IXPlmDocumentCollection = Nothing

            If (reloadMode = ReloadMode.Reload3D) Then
                selectedDocuments = getSelectedDocuments(pInput, baseDirectory, False)
            Else
                selectedDocuments = TraverseDrawingAndModel(pInput.FieldCollection, False, baseDirectory)
            End If

            ' Only the item at index 1 gets a Version field and a version request, though the
            ' whole collection is passed to MLoad.reload.
            If selectedDocuments IsNot Nothing AndAlso selectedDocuments(1) IsNot Nothing Then
                Dim documentToProcess As IXPlmDocument = selectedDocuments(1)
                ' first search in the showHistory given version in ui
                Dim version As IXPlmDocument = getVersionFromShowHistoryUI(documentToProcess)
                ' Nothing means the history request failed or returned nothing, so the function
                ' leaves with False without asking for a version.
                If version Is Nothing Then
                    Exit Function
                End If
                ' make selection in the document itself by sending this version to the document's parameterlist
                Dim selectedVersion As IField = version.Children(1).ParameterList.FieldCollection.getItemByName("Version")
                If selectedVersion Is Nothing Then
                    Exit Function
                End If
                documentToProcess.ParameterList.FieldCollection.Add(selectedVersion)
                Dim result As IXPlmDocument = getVersion(documentToProcess, "getVersions")
                If result IsNot Nothing AndAlso result.Children IsNot Nothing AndAlso
                    result.Children(1) IsNot Nothing AndAlso result.Children(1).ParameterList IsNot Nothing Then
                    ' The Egflf_GetRetrieved table decides the reload. Any rows trigger a reload,
                    ' while zero rows reload only if the ModelModified field reads true. A missing
                    ' table or child skips the reload and leaves False.
                    Dim tmpTable As ITable = result.Children(1).ParameterList.getTable("Egflf_GetRetrieved")
                    If tmpTable IsNot Nothing AndAlso tmpTable.FieldCollectionTable IsNot Nothing Then
                        If tmpTable.FieldCollectionTable.Count > 0 Then
                            'Model needs to be reloaded
                            replaceByVersion = MLoad.reload(selectedDocuments, baseDirectory, Nothing)
                        Else
                            'Check if model is modified
                            If GetBoolFromStringVal(documentToProcess.ParameterList.FieldCollection.getItemByName2("ModelModified")) Then
                                replaceByVersion = MLoad.reload(selectedDocuments, baseDirectory, Nothing)
                            Else
                                'Model is not modified and selected version = version of the model: Nothing is to be done
                            End If
                        End If
                    End If
                End If
            End If
            selectedDocuments = Nothing

        Catch ex As System.Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        End Try

    End Function

    ''' <summary>
    ''' Replaces selected document by latest version
    ''' </summary>
    ''' <returns></returns>
    Public Function replaceByLatestVersion(ByVal pInput As CParameterList, ByVal reloadMode As ReloadMode) As Boolean
        replaceByLatestVersion = False

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)

            If pInput Is Nothing Then
                Exit Function
            End If

            Dim baseDirectory As String = Nothing

            'Get base directory (needed for traversal)
            If (reloadMode = ReloadMode.Reload3D) Then
                ' This is the same lookup as in replaceByVersion. Only the message shown on
                ' failure differs, using SDE0716 instead of SDE0718.
                baseDirectory = getBaseDirectoryFromDispachPointer(pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value)
            Else
                Dim infoStrModel As String
                log(System.Reflection.MethodBase.GetCurrentMethod(), 3, "SD: calling GetAttribute")
                infoStrModel = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")
                If Not String.IsNullOrEmpty(infoStrModel) Then
                    baseDirectory = utilities.GetPathByFullname(infoStrModel)
                End If
            End If

            If baseDirectory Is Nothing Then
                messageboxhandler(app.GetMessage("SDE0713"), app.GetMessage("SDE0716"), MsgBoxStyle.Critical)
                replaceByLatestVersion = False
                Exit Function
            End If

            Dim selectedDocuments As IXPlmDocumentCollection = Nothing
            If (reloadMode = ReloadMode.Reload3D) Then
                selectedDocuments = getSelectedDocuments(pInput, baseDirectory, False)
            Else
                selectedDocuments = TraverseDrawingAndModel(pInput.FieldCollection, False, baseDirectory)
            End If

            If selectedDocuments IsNot Nothing AndAlso selectedDocuments(1) IsNot Nothing Then
                Dim documentToProcess As IXPlmDocument = selectedDocuments(1)
                ' No history dialog runs here. A Version field with value "0" is added to the
                ' document before the getLatestVersions request, and the reply is judged by the
                ' same table rule as in replaceByVersion.
                Dim version As CField = New CFieldClass()
                version.Name = "Version"
                version.Value = "0"
                documentToProcess.ParameterList.FieldCollection.Add(version)
                Dim result As IXPlmDocument = getVersion(documentToProcess, "getLatestVersions")
                If result IsNot Nothing AndAlso result.Children IsNot Nothing AndAlso
                    result.Children(1) IsNot Nothing AndAlso result.Children(1).ParameterList IsNot Nothing Then
                    Dim tmpTable As ITable = result.Children(1).ParameterList.getTable("Egflf_GetRetrieved")
                    If tmpTable IsNot Nothing AndAlso tmpTable.FieldCollectionTable IsNot Nothing Then
                        If tmpTable.FieldCollectionTable.Count > 0 Then
                            'Model needs to be reloaded
                            replaceByLatestVersion = MLoad.reload(selectedDocuments, baseDirectory, Nothing)
                        Else
                            'Check if model is modified
                            If GetBoolFromStringVal(documentToProcess.ParameterList.FieldCollection.getItemByName2("ModelModified")) Then
                                replaceByLatestVersion = MLoad.reload(selectedDocuments, baseDirectory, Nothing)
                            Else
                                'Model is not modified and selected version = version of the model: Nothing is to be done
                            End If
                        End If
                    End If
                End If

            End If
            selectedDocuments = Nothing

        Catch ex As System.Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        End Try

    End Function

    Private Function getVersionFromShowHistoryUI(ByVal doc As IXPlmDocument) As IXPlmDocument
        getVersionFromShowHistoryUI = Nothing

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

            ' The outer document takes its parameters from the showHistories transaction and
            ' carries one child built from the showHistory transaction and doc. Both lists must
            ' load, or Nothing is returned without contacting the connector.
            Dim document As IXPlmDocument = New CXPlmDocumentClass
            document.ParameterList = utilities.GetXmlParameterList(transactionFile, "showHistories", Nothing)

            If document.ParameterList Is Nothing Then
                getVersionFromShowHistoryUI = Nothing
                Exit Function
            End If

            Dim doc1 As IXPlmDocument = New CXPlmDocumentClass
            doc1.ParameterList = utilities.GetXmlParameterList(transactionFile, "showHistory", doc)
            If doc1.ParameterList Is Nothing Then
                getVersionFromShowHistoryUI = Nothing
                Exit Function
            End If
            If document.Children Is Nothing Then
                document.Children = New CXPlmDocumentCollection
            End If
            document.Children.Add(doc1)
            ' The connector's reply is returned as it is, and replaceByVersion reads the chosen
            ' Version from its first child.
            Dim result As IXPlmDocument = pdmpConnectorInvoke(document)
            document = Nothing
            getVersionFromShowHistoryUI = result
        Catch ex As System.Exception
            ' Errors are reported through errorhandler and turned into Nothing, so the caller
            ' exits instead of seeing an exception.
            errorhandler(ex)
            getVersionFromShowHistoryUI = Nothing
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 3)
        End Try
    End Function

    ''' <summary>
    ''' Gets a version of the selected document (previous version -> "getVersions", latest version -> "getLatestVersions")
    ''' </summary>
    ''' <param name="doc"> selected document </param>
    ''' <returns></returns>
    Public Function getVersion(ByVal doc As IXPlmDocument, ByVal getVersionTransaction As String) As IXPlmDocument
        getVersion = Nothing

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

            Dim document As IXPlmDocument = New CXPlmDocumentClass
            ' This uses the same two-level layout as getVersionFromShowHistoryUI. The outer list
            ' comes from the transaction named by getVersionTransaction, and the child comes from
            ' the "getVersion" transaction filled from doc, which by then holds the added Version
            ' field.
            document.ParameterList = utilities.GetXmlParameterList(transactionFile, getVersionTransaction, Nothing)

            If document.ParameterList Is Nothing Then
                getVersion = Nothing
                Exit Function
            End If

            Dim doc1 As CXPlmDocument = New CXPlmDocumentClass
            doc1.ParameterList = utilities.GetXmlParameterList(transactionFile, "getVersion", doc)
            If doc1.ParameterList Is Nothing Then
                getVersion = Nothing
                Exit Function
            End If
            If document.Children Is Nothing Then
                document.Children = New CXPlmDocumentCollection
            End If
            document.Children.Add(doc1)
            ' Callers look for the Egflf_GetRetrieved table on the first child of this reply and
            ' return False when it is missing.
            Dim result As IXPlmDocument = pdmpConnectorInvoke(document)
            document = Nothing
            getVersion = result
        Catch ex As System.Exception
            errorhandler(ex)
            getVersion = Nothing
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 3)
        End Try
    End Function
End Module
