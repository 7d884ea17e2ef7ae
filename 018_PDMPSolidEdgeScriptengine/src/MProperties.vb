''' <summary>
''' Reads and writes model properties and asks the PDM vault for file data on behalf of a Solid Edge
''' model. Vault calls share one pattern. A parent document gets its parameter list from a named
''' transaction template in transactionFile. It gets one child per request. pdmpConnectorInvoke
''' sends it under a context identifier, and the result children's fields are merged back into the
''' caller's documents. Property access goes through xplmSolidEdge and picks the live Solid Edge
''' instance or the RevisionManager, depending on whether Solid Edge is running and the file is
''' locked. Most functions log exceptions and return False or Nothing, but AttribGet and AttribSet
''' rethrow them.
''' </summary>
Module MProperties

    ''' <summary>
    ''' showCard
    ''' </summary>
    Public Function showProperties(pDoc As CalroTec.IXPlmDocument) As Boolean
        ' Paired with logEnd(2) in the Finally block, so the end is logged on every exit,
        ' including each Exit Try below.
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
        Dim aRetValue As Boolean = False
        Try
            If pDoc IsNot Nothing Then
                log(2, pDoc.ParameterList)
                ' connect to server if not
                Dim aModelFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                ' Models outside the vault stop here, and aRetValue stays False, so the caller
                ' sees False rather than an exception.
                If modelInVault(aModelFullName) = False Then
                    log(2, "Open of (" & aModelFullName & ") from outside SW PDM")
                    Exit Try
                End If

                ' A failing ShowDataCard is only logged and the method still reaches aRetValue =
                ' True, so the return value reflects only the input check, the vault check and the
                ' connection.
                If connect(aModelFullName) Then
                    If ShowDataCard(pDoc) = False Then
                        log(2, "ShowDataCard() failed")
                    End If

                Else
                    log(2, "connect failed")
                    Exit Try
                End If
            Else
                log(2, "Input is Nothing")
                Exit Try
            End If
            ' Reached only when pDoc is set, the model is in the vault and connect succeeded.
            aRetValue = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
        Return aRetValue
    End Function

    ''' <summary>
    ''' ShowDataCard from SolidWorks
    ''' </summary>
    Friend Function ShowDataCard(xplmDocument As CalroTec.IXPlmDocument) As Boolean
        ' There is no Try here, so an exception from the template lookup or the connector goes to
        ' the caller; showProperties catches it in its own handler.
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

        Dim aShowFileCardsDoc As New CalroTec.CXPlmDocument
        aShowFileCardsDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "showFileCards", Nothing)

        Dim aShowFileCardDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
        ' The inner request is filled from the "showFileCard" template with the caller's document
        ' as the source, so its values come from that document's parameters.
        aShowFileCardDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "showFileCard", xplmDocument)
        ' A missing inner template returns False before anything is sent to the connector.
        If aShowFileCardDoc.ParameterList Is Nothing Then
            logEnd(2)
            Return False
        End If
        ' Children is created lazily because a new document may not have a collection yet.
        If aShowFileCardsDoc.Children Is Nothing Then
            aShowFileCardsDoc.Children = New CalroTec.CXPlmDocumentCollection
        End If
        aShowFileCardsDoc.Children.Add(aShowFileCardDoc)
        ' Only whether a result comes back is checked; its content is not read.
        Dim aResult As CalroTec.IXPlmDocument = pdmpConnectorInvoke(aShowFileCardsDoc, g_ContextIdentifierEnum.showFileCardContext)
        aShowFileCardsDoc = Nothing
        If aResult Is Nothing Then
            ' The value is assigned to the function name, which VB returns when the function ends.
            ShowDataCard = False
        Else
            ShowDataCard = True
        End If
        logEnd(2)
    End Function

    ''' <summary>
    ''' GetFileDetails
    ''' </summary>
    Friend Function getFileDetails(docColl As CalroTec.IXPlmDocumentCollection) As Boolean
        Dim aRetValue As Boolean = False
        Try
            ' logStart sits inside the Try, and each Return False below also runs the Finally
            ' block, so logEnd(3) always balances it.
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
            Dim aInputDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            aInputDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileDetails", Nothing)
            If aInputDoc.ParameterList Is Nothing Then
                Return False
            End If
            ' Builds one request child per input document, in collection order. One template
            ' failure returns False for the whole batch before anything is sent.
            For Each aDocument As CalroTec.IXPlmDocument In docColl
                Dim aRequestItem As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                aRequestItem.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileDetail", aDocument)
                If aRequestItem.ParameterList Is Nothing Then
                    Return False
                End If
                If aInputDoc.Children Is Nothing Then
                    aInputDoc.Children = New CalroTec.CXPlmDocumentCollection
                End If
                aInputDoc.Children.Add(aRequestItem)
            Next
            ' The whole collection goes in one connector round trip under the file detail context.
            Dim aResult As CalroTec.IXPlmDocument = pdmpConnectorInvoke(aInputDoc, g_ContextIdentifierEnum.getFileDetailContext)
            aInputDoc = Nothing
            If aResult Is Nothing Then
                log(2, "pdmpConnectorInvoke(getFileDetails) failed")
                Return False
            Else
                ' Parsed as (Children Is Nothing) = False, which is the same as IsNot Nothing; an
                ' answer with no children still counts as success.
                If aResult.Children Is Nothing = False Then
                    Dim aCount As Integer = aResult.Children.Count
                    ' Results are matched to inputs by position, both 1-based, so the i-th result
                    ' child is merged into the i-th document of docColl; for example result child
                    ' 2 updates docColl item 2.
                    For i = 1 To aCount
                        Dim aResultItem As CalroTec.IXPlmDocument = aResult.Children.Item(i)
                        Dim aDocument As CalroTec.IXPlmDocument = docColl.Item(i)
                        ' The returned fields are merged into the caller's own document through
                        ' Update, so the caller sees the details on its objects with no separate
                        ' return value.
                        aDocument.ParameterList.FieldCollection.Update(aResultItem.ParameterList.FieldCollection)
                        log(2, "after Invoke getFileDetail:", aDocument.ParameterList, True)
                    Next
                End If
            End If
            ' Also reached when the result had no children and nothing was updated.
            aRetValue = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(3)
        End Try
        Return aRetValue
    End Function


    ''' <summary>
    ''' GetFileDetails
    ''' </summary>
    Public Function getFileDetailsBulk(docColl As CalroTec.IXPlmDocumentCollection) As Boolean
        Dim aRetValue As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
            Dim aInputDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            aInputDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileDetailsBulk", Nothing)
            If aInputDoc.ParameterList Is Nothing Then
                Return False
            End If
            For Each aDocument As CalroTec.IXPlmDocument In docColl
                Dim aRequestItem As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                aRequestItem.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getFileDetailBulk", aDocument)
                If aRequestItem.ParameterList Is Nothing Then
                    Return False
                End If
                If aInputDoc.Children Is Nothing Then
                    aInputDoc.Children = New CalroTec.CXPlmDocumentCollection
                End If
                aInputDoc.Children.Add(aRequestItem)
            Next
            ' Uses the same context identifier as getFileDetails; only the transaction template
            ' names differ. Failures here are not logged.
            Dim aResult As CalroTec.IXPlmDocument = pdmpConnectorInvoke(aInputDoc, g_ContextIdentifierEnum.getFileDetailContext)
            aInputDoc = Nothing
            If aResult Is Nothing Then
                Return False
            End If
            If aResult.Children Is Nothing = False Then
                Dim aCount As Integer = aResult.Children.Count
                For i = 1 To aCount
                    Dim aResultItem As CalroTec.IXPlmDocument = aResult.Children.Item(i)
                    ' Results are matched by position, as in getFileDetails: result child i
                    ' updates docColl item i.
                    docColl.Item(i).ParameterList.FieldCollection.Update(aResultItem.ParameterList.FieldCollection)
                Next
            End If
            aRetValue = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(5)
        End Try
        Return aRetValue
    End Function

    ''' <summary>
    ''' imcludes revision, iteration infos
    ''' </summary>
    Public Function getLocalVersions(docColl As CalroTec.IXPlmDocumentCollection) As Boolean
        Dim aRetValue As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
            Dim aInputDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            aInputDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getLocalVersions", Nothing)
            If aInputDoc.ParameterList Is Nothing Then
                Return False
            End If

            ' Only one request child is sent, built without a source document, so the items of
            ' docColl are not part of the request.
            Dim aRequestItem As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            aRequestItem.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getLocalVersion", Nothing)
            If aRequestItem.ParameterList Is Nothing Then
                Return False
            End If
            If aInputDoc.Children Is Nothing Then
                aInputDoc.Children = New CalroTec.CXPlmDocumentCollection
            End If
            aInputDoc.Children.Add(aRequestItem)

            ' Indexes the caller's documents by "FolderID:FileID", so that results can be matched
            ' by identity rather than by position; for example folder "12" and file "345" give the
            ' key "12:345".
            Dim aDictionary As New Dictionary(Of String, CalroTec.IXPlmDocument)
            For Each aDocument As CalroTec.IXPlmDocument In docColl
                Dim aFileID As String = aDocument.ParameterList.FieldCollection.getItemByName2("FileID")
                Dim aFolderID As String = aDocument.ParameterList.FieldCollection.getItemByName2("FolderID")
                ' A second document with the same folder and file is skipped, so only the first
                ' one receives the result.
                If aDictionary.ContainsKey(aFolderID & ":" & aFileID) = False Then
                    aDictionary.Add(aFolderID & ":" & aFileID, aDocument)
                End If
            Next
            Dim aResult As CalroTec.IXPlmDocument = pdmpConnectorInvoke(aInputDoc, g_ContextIdentifierEnum.getLocalVersionContext)
            aInputDoc = Nothing
            If aResult Is Nothing Then
                Return False
            End If
            If aResult.Children Is Nothing = False Then
                ' Results may come in any order and any number. Results whose key matches no input
                ' document are ignored, and inputs with no matching result stay unchanged.
                For Each aChildResult As CalroTec.IXPlmDocument In aResult.Children
                    Dim aResultFileID As String = aChildResult.ParameterList.FieldCollection.getItemByName2("FileID")
                    Dim aResultFolderID As String = aChildResult.ParameterList.FieldCollection.getItemByName2("FolderID")
                    If aDictionary.ContainsKey(aResultFolderID & ":" & aResultFileID) Then
                        Dim pOutputDoc As CalroTec.IXPlmDocument = aDictionary(aResultFolderID & ":" & aResultFileID)
                        If pOutputDoc IsNot Nothing Then
                            pOutputDoc.ParameterList.FieldCollection.Update(aChildResult.ParameterList.FieldCollection)
                        End If
                    End If
                Next
            End If
            aRetValue = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(5)
        End Try
        Return aRetValue
    End Function

    ''' <summary>
    ''' Fills each document in docColl with variable values from the vault in one batched call,
    ''' matching result children to inputs by position as getFileDetails does, and returns False on
    ''' a missing template, no result or an exception.
    ''' </summary>
    Public Function getFileVariables(docColl As CalroTec.IXPlmDocumentCollection) As Boolean
        Dim aRetValue As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
            Dim aInputDoc As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
            aInputDoc.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVariables", Nothing)
            If aInputDoc.ParameterList Is Nothing Then
                Return False
            End If
            For Each aDocument As CalroTec.IXPlmDocument In docColl
                Dim aRequestItem As CalroTec.IXPlmDocument = New CalroTec.CXPlmDocument
                aRequestItem.ParameterList = pUtilities.GetXmlParameterList(transactionFile, "getVariable", aDocument)
                If aRequestItem.ParameterList Is Nothing Then
                    Return False
                End If
                If aInputDoc.Children Is Nothing Then
                    aInputDoc.Children = New CalroTec.CXPlmDocumentCollection
                End If
                aInputDoc.Children.Add(aRequestItem)
            Next
            ' Sent under the variable context; the templates used are "getVariables" and
            ' "getVariable".
            Dim aResult As CalroTec.IXPlmDocument = pdmpConnectorInvoke(aInputDoc, g_ContextIdentifierEnum.getVariableContext)
            aInputDoc = Nothing
            If aResult Is Nothing Then
                Return False
            End If
            If aResult.Children Is Nothing = False Then
                Dim aCount As Integer = aResult.Children.Count
                For i = 1 To aCount
                    Dim aResultItem As CalroTec.IXPlmDocument = aResult.Children.Item(i)
                    docColl.Item(i).ParameterList.FieldCollection.Update(aResultItem.ParameterList.FieldCollection)
                Next
            End If
            aRetValue = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(3)
        End Try
        Return aRetValue
    End Function

    ''' <summary>
    ''' get complete Property collection
    ''' </summary>
    Friend Function getAttributes(aModelFullName As String) As CalroTec.IXPlmDocument
        ' Stays Nothing when no property sets could be read or an exception occurs; callers must
        ' check for Nothing.
        Dim pOutDoc As CalroTec.IXPlmDocument = Nothing

        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)

        Try
            Dim aPropertySets As CalroTec.IStructureCollection
            Dim aIsLocked As Boolean = False
            Dim pTargetParam As CalroTec.IParameterList = Nothing
            Dim pPropertiesDoc As CalroTec.IXPlmDocument = Nothing

            'is SolidEdge.SolidEdgeDocument open?
            '-> then use open() instance
            '-> if not READ properties using the RevisionManager
            If getSolidEdgeProcId() <> 0 Then
                ' The lock is only checked while a Solid Edge process is running; otherwise the
                ' file is always read through the RevisionManager.
                If isLocked(aModelFullName) Then
                    aIsLocked = True
                End If
            End If

            ' A file that is open but not locked still takes the RevisionManager path, because
            ' only aIsLocked decides the branch.
            If aIsLocked Then
                aPropertySets = xplmSolidEdge.GetProperties2(aModelFullName)
            Else
                aPropertySets = xplmSolidEdge.GetPropertiesRevManager(aModelFullName)
            End If

            If aPropertySets IsNot Nothing Then


                ' The read property sets are wrapped as a document so the
                ' "getAttribGetStructureCollection" template can map values out of them.
                pPropertiesDoc = New CalroTec.CXPlmDocument
                pPropertiesDoc.ParameterList = New CalroTec.CParameterList
                pPropertiesDoc.ParameterList.StructureCollection = aPropertySets


                pTargetParam = pUtilities.GetXmlParameterList(transactionFile, "getAttribGetStructureCollection", pPropertiesDoc)
                ' Without a mapping template, the raw property sets are returned unchanged as the
                ' target.
                If pTargetParam Is Nothing Then
                    pTargetParam = New CalroTec.CParameterList
                    pTargetParam.StructureCollection = aPropertySets

                    log(5, "aTargetParam does not exist")
                Else
                    log(5, pTargetParam)
                End If

                ' The "Custom" set is always carried into the result: it is added as a new
                ' structure when the mapped target lacks one, or merged into the existing one.
                If IsNothing(pTargetParam.getStructure("Custom")) Then
                    Dim pStructure As CalroTec.CStructure = New CalroTec.CStructure
                    pStructure.Name = "Custom"
                    pStructure.FieldCollection.Update(aPropertySets.getItemByName("Custom").FieldCollection)
                    pTargetParam.StructureCollection.Add(pStructure)
                Else
                    pTargetParam.getStructure("Custom").FieldCollection.Update(aPropertySets.getItemByName("Custom").FieldCollection)
                End If
                pOutDoc = New CalroTec.CXPlmDocument
                pOutDoc.ParameterList = pTargetParam
            Else
                log(2, "SolidEdge.GetPropertiesRevManager() returns Nothing")
            End If
        Catch ex As Exception
            ' Exceptions are logged at level 1 rather than passed to errorhandler, and the
            ' function returns Nothing.
            log(1, ex)
        Finally
            logEnd(3)
        End Try
        Return pOutDoc
    End Function

    ''' <summary>
    ''' set only specific properties is possible
    ''' - revision
    ''' - itemNo
    ''' </summary>
    Friend Function setAttribute(modelFullName As String, pInStructureColl As CalroTec.IStructureCollection) As Boolean
        Dim aRetValue As Boolean = False

        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
        Try
            Dim aOutStructureColl As CalroTec.IStructureCollection = New CalroTec.CStructureCollection
            ' The mapping template is optional; when it is Nothing, set and attribute names pass
            ' through unchanged.
            Dim pMapPar As CalroTec.IParameterList = pUtilities.GetXmlParameterList(transactionFile, "getAttribSetStructureCollection", Nothing)

            If IsNothing(pMapPar) = False Then
                If comLog?.Enabled Then log(5, pMapPar)
            End If

            ' When Solid Edge is running and the file is locked, the live instance is initialised,
            ' but the write below still goes through SetPropertiesRevManager.
            If getSolidEdgeProcId() <> 0 Then
                ' Solid Edge is already started.
                ' connect to running instance
                If isLocked(modelFullName) Then
                    xplmSolidEdge.InitSolidEdge()
                End If
            End If

            ' Each input structure carries one attribute: its name in "mbsAttribName" and its
            ' value in "moValue".
            For Each aStructure As CalroTec.IStructure In pInStructureColl
                Dim aStructureName As String = aStructure.Name
                Dim aFieldName As String = aStructure.FieldCollection.getItemByName("mbsAttribName").StringValue
                Dim aValue As Object = (aStructure.FieldCollection.getItemByName("moValue").Value)

                If pMapPar IsNot Nothing Then
                    ' Verwendet die mapping informationen für den übergebenen value:
                    Dim aMappedSetName As String = pMapPar.FieldCollection.getItemByName2(aStructure.Name)
                    ' The mapping field named after the input set gives the target set, and a
                    ' structure of the same name renames attributes. For example, input set
                    ' "Custom" with attribute "Rev", mapped field Custom="ProjectInformation" and
                    ' structure Custom with Rev="Revision" write ProjectInformation/Revision.
                    If Not String.IsNullOrEmpty(aMappedSetName) Then
                        aStructureName = aMappedSetName
                        Dim pPropertyMap As CalroTec.IStructure = pMapPar.getStructure(aStructure.Name)
                        If pPropertyMap IsNot Nothing Then
                            If Not String.IsNullOrEmpty(pPropertyMap.FieldCollection.getItemByName2(aFieldName)) Then
                                ' property name geändert.
                                aFieldName = pPropertyMap.FieldCollection.getItemByName2(aFieldName)
                            Else
                                log(5, String.Format("property '{0}' is not configured", aFieldName))
                            End If
                        End If
                    End If
                Else
                    ' Alle Propertysets/Attribute weden übertragen
                    aStructureName = aStructure.Name
                End If

                ' Inputs that map to the same target set collect into one output structure, so
                ' each set is written once.
                Dim aResultStructure As CalroTec.IStructure = aOutStructureColl.getItemByName(aStructureName)

                If aResultStructure Is Nothing Then
                    aResultStructure = New CalroTec.CStructure
                    aResultStructure.Name = aStructureName
                    aOutStructureColl.Add(aResultStructure)
                End If

                Dim aField As CalroTec.IField = New CalroTec.CField
                aField.Name = aFieldName
                aField.Value = aValue

                aResultStructure.FieldCollection.Update2(aField)

            Next

            ' With no input structures nothing is written, yet the function still returns True.
            If aOutStructureColl.Count > 0 Then
                xplmSolidEdge.SetPropertiesRevManager(modelFullName, aOutStructureColl)
            End If

            aRetValue = True
        Catch ex As Exception
            log(1, ex)
        Finally
            logEnd(3)
        End Try
        Return aRetValue
    End Function

    ''' <summary>
    ''' Traverses the model two levels deep without starting Solid Edge and returns the traversal
    ''' document, with a "ModelConfigurationNames" structure added when the model has assembly
    ''' family members; returns Nothing on any failure.
    ''' </summary>
    Friend Function getConfigurations(pInputDoc As CalroTec.IXPlmDocument) As CalroTec.IXPlmDocument
        Dim pOutputDoc As CalroTec.IXPlmDocument = Nothing

        logStart(System.Reflection.MethodBase.GetCurrentMethod, 3)
        Try
            ' A Nothing input raises an exception here, which is logged, and the function returns
            ' Nothing.
            Dim aModelFullName As String = pInputDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            Dim aModelDir As String
            Dim aModelName As String
            Dim aTraverseOpt As XPlmSolidEdgeConnector.SolidEdgeTraverseOptions = New XPlmSolidEdgeConnector.SolidEdgeTraverseOptions
            Dim aConfigurationName As String = String.Empty

            log(2, "ModelFullName: " & aModelFullName)

            ' An empty model name leaves pOutputDoc as Nothing.
            If String.IsNullOrEmpty(aModelFullName) Then
                Exit Try
            End If
            aModelDir = System.IO.Path.GetDirectoryName(aModelFullName)
            aModelName = System.IO.Path.GetFileNameWithoutExtension(aModelFullName)

            If connect(aModelFullName) = False Then
                log(2, "connect() failed")
                Exit Try
            End If

            ' The traversal goes two levels, skips components and shows no progress. The
            ' "NotStartSolidEdge" filter field is passed on to the traversal.
            aTraverseOpt.Level = 2
            aTraverseOpt.Components = False
            aTraverseOpt.ShowProgressControl = False
            aTraverseOpt.Filter = New CalroTec.CFieldCollection
            aTraverseOpt.Filter.AddField("NotStartSolidEdge", "true")
            ' The cast to ISolidEdge is needed to reach TraverseModel2.
            pOutputDoc = CType(xplmSolidEdge, XPlmSolidEdgeConnector.ISolidEdge).TraverseModel2(aModelFullName, aTraverseOpt)
            ' A result without a parameter list is treated as a failure and turned into Nothing,
            ' so callers get either a full document or Nothing.
            If pOutputDoc Is Nothing OrElse pOutputDoc.ParameterList Is Nothing Then
                log(2, "SolidEdge.TraverseModel2(" & aModelFullName & ") returns Nothing")
                pOutputDoc = Nothing
                Exit Try
            End If

            ' The configuration name is only used for logging below.
            aConfigurationName = pOutputDoc.ParameterList.FieldCollection.getItemByName2("ModelConfigurationName")

            Dim aTable As CalroTec.ITable = pOutputDoc.ParameterList.getTable("AssemblyFamilyMembers")
            Dim pStructure As CalroTec.CStructure = Nothing
            Dim aConfigName As String
            Dim aConfigNr As Integer = 1
            If aTable IsNot Nothing Then
                pStructure = New CalroTec.CStructure
                pStructure.Name = "ModelConfigurationNames"

                ' Each family member row adds a field whose name and value are both the member
                ' name, and empty names are skipped; rows "A", "", "B" give the fields A=A and
                ' B=B.
                For aConfigNr = 1 To aTable.FieldCollectionTable.Count
                    aConfigName = aTable.FieldCollectionTable.Item(aConfigNr).getItemByName2("MemberName")
                    If Not String.IsNullOrEmpty(aConfigName) Then
                        pStructure.FieldCollection.AddField(aConfigName, aConfigName)
                    End If
                Next
                ' The new structure is appended to the traversal result rather than returned on
                ' its own.
                pOutputDoc.ParameterList.StructureCollection.Add(pStructure)
            Else
                'included with table "AssemblyFamilyMembers" if more than one
                If comLog?.Enabled Then
                    log(2, "Table(AssemblyFamilyMembers) not applicable")
                    log(2, "GetConfigurationName=" & aConfigurationName)
                    log(4, "ModelDir=" & aModelDir)
                    log(4, "ModelName2=" & aModelName)
                End If
            End If

            ' Runs only on the success path; on the early exits pOutputDoc is Nothing.
            log(4, "Result getConfigurations= ", pOutputDoc.ParameterList, True)
        Catch ex As Exception
            log(1, ex)
        Finally
            logEnd(3)
        End Try
        Return pOutputDoc
    End Function

    ''' <summary>
    ''' Reads all property sets of the model through GetProperties2, whatever the lock state, and
    ''' returns them as the single child of pOutput. Ignored folders and empty names are skipped,
    ''' and True is returned either way.
    ''' </summary>
    Function AttribGet(pInput As CalroTec.IXPlmDocument, pOutput As CalroTec.IXPlmDocument) As Boolean
        Try
            Dim aModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If Not isFolderIgnored(aModelFullName) AndAlso Not String.IsNullOrEmpty(aModelFullName) Then
                Dim pDoc As CalroTec.IXPlmDocument = Nothing
                Dim pPropertySets As CalroTec.IStructureCollection = Nothing
                pPropertySets = xplmSolidEdge.GetProperties2(aModelFullName)

                If pPropertySets IsNot Nothing Then
                    pDoc = New CalroTec.CXPlmDocument
                    pDoc.ParameterList = New CalroTec.CParameterList
                    pDoc.ParameterList.StructureCollection = pPropertySets
                    ' Any existing children of pOutput are replaced rather than extended.
                    pOutput.Children = New CalroTec.CXPlmDocumentCollection
                    pOutput.Children.Add(pDoc)
                End If

            End If

            Return True
        Catch ex As Exception

            ' Rethrows with the stack trace kept, so the caller's handler decides how to report
            ' the error.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the attributes from the input's structures straight to the model through
    ''' SetProperties2, with no name mapping. Structures with the same name are grouped into one
    ''' property set, and the function rethrows on errors.
    ''' </summary>
    Function AttribSet(pInput As CalroTec.IXPlmDocument, pOutput As CalroTec.IXPlmDocument) As Boolean
        Try
            Dim aModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            If Not isFolderIgnored(aModelFullName) AndAlso Not String.IsNullOrEmpty(aModelFullName) Then
                Dim pPropertySets As CalroTec.IStructureCollection = New CalroTec.CStructureCollection

                ' Each input structure holds one attribute, and structures with the same name are
                ' merged into one property set.
                For Each psInput As CalroTec.IStructure In pInput.ParameterList.StructureCollection

                    Dim psName As String = psInput.Name
                    Dim psOutput As CalroTec.IStructure

                    psOutput = pPropertySets.getItemByName(psName)
                    If psOutput Is Nothing Then
                        psOutput = New CalroTec.CStructure
                        psOutput.Name = psName
                        pPropertySets.Add(psOutput)
                    End If

                    Dim pfName As CalroTec.IField
                    Dim pfValue As CalroTec.IField

                    pfName = psInput.FieldCollection.getItemByName("mbsAttribName")
                    pfValue = psInput.FieldCollection.getItemByName("moValue")

                    ' A missing attribute name aborts the whole call before anything is written,
                    ' since SetProperties2 runs only after the loop.
                    If pfName Is Nothing Then
                        Throw New System.Exception("AttributField 'mbsAttribName' was not found")
                    Else

                        Dim aField As CalroTec.IField = New CalroTec.CField
                        aField.Name = CStr(pfName.Value)
                        aField.Value = pfValue.Value
                        psOutput.FieldCollection.Update2(aField)

                    End If
                Next

                ' Every collected set is written in one call; unlike setAttribute, this uses
                ' SetProperties2 rather than the RevisionManager.
                xplmSolidEdge.SetProperties2(aModelFullName, pPropertySets)
            End If

            Return True

        Catch ex As Exception

            Throw
        End Try
    End Function



End Module
