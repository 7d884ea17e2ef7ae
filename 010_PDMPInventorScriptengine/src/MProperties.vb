' Moves file properties between Inventor models and PDMP and opens PDMP file cards. AttribGet
' reads the properties of the file named by ModelFullName and lets the
' 'getAttribGetStructureCollection' transaction reshape them. It hands the result back as
' pOutput's only child. AttribSet goes the other way: it renames incoming structures and
' attributes through the 'getAttribSetStructureCollection' mapping, then writes them into the
' file. Both skip ignored folders and empty names and still return True. showProperties shows the
' file card of the first selected document, then updates and saves the active drawing if it is
' checked out.
Imports System.Reflection
Imports CalroTec
Imports PDMPInventorScriptengine.MUtilities

Module MProperties


    ''' <summary>
    ''' get properties and logician/bid from PDMP and set it to the inventor model
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    ''' <returns></returns>
    Function AttribGet(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        Try

            logStart(MethodBase.GetCurrentMethod, 4) 'save active method


            'get model form input
            log(10, "Attributes from Input", pInput)

            Dim pDoc As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            ' isFolderIgnored is asked before the empty check, so it also sees empty or Nothing
            ' names; in either skipped case the method returns True without touching pOutput.
            If Not isFolderIgnored(pDoc) AndAlso
                Not String.IsNullOrEmpty(pDoc) Then

                Dim nparameterList As IParameterList = Nothing
                Dim pOutDoc As IXPlmDocument = Nothing

                Dim pStrCol As IStructureCollection = Nothing

                Dim pDoc2Open As IXPlmDocument = Nothing

                ' Create a New empty structure (Name/Value pair)
                pStrCol = inventorConnector.GetProperties2(pDoc)

                ' The raw properties are wrapped in a document so they can be passed to
                ' getXMLParameterList as its source document.
                pDoc2Open = New CXPlmDocument
                pDoc2Open.ParameterList = New CParameterList
                pDoc2Open.ParameterList.StructureCollection = pStrCol

                ' A missing transaction is tolerated: the exception is logged and swallowed, and
                ' the raw properties are used instead.
                Try
                    nparameterList = getXMLParameterList("getAttribGetStructureCollection", pDoc2Open)
                Catch ex As Exception
                    log(5, "Transaction is missing")
                End Try


                ' Fallback: a parameter list holding the unmapped structures, so pOutput still
                ' receives every property read from the file.
                If nparameterList Is Nothing Then

                    nparameterList = New CParameterList
                    nparameterList.StructureCollection = pStrCol
                    log(5, "aTargetParam does not exist")

                Else
                    log(5, "aTargetParam exists", nparameterList)
                End If

                ' When the file yields no structure collection, pOutput keeps its existing
                ' children and the method still returns True.
                If Not pStrCol Is Nothing Then

                    pOutDoc = New CXPlmDocument
                    pOutDoc.ParameterList = nparameterList

                    log(5, "the result is", pOutDoc)

                    ' Any children already on pOutput are replaced by the single result document.
                    pOutput.Children = New CXPlmDocumentCollection
                    pOutput.Children.Add(pOutDoc)

                End If


            End If

            Return True

        Catch ex As Exception
            log(4, ex)
            Throw
        Finally
            logEnd(4)
        End Try
    End Function

    ''' <summary>
    ''' get properties and logician/bid from Inventor file and set it to PDMP
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    ''' <returns></returns>
    Function AttribSet(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        Try


            logStart(MethodBase.GetCurrentMethod, 4) 'save active method

            'get model form input
            log(10, "Attributes from Input", pInput)

            Dim pDoc As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            If Not isFolderIgnored(pDoc) AndAlso
                Not String.IsNullOrEmpty(pDoc) Then


                ' Output structures are collected here under their mapped names.
                Dim pStrCol As IStructureCollection = New CStructureCollection
                Dim pParaMappingDoc As IParameterList = Nothing

                ' Without the mapping transaction the exception is swallowed and structure and
                ' attribute names pass through unchanged.
                Try
                    pParaMappingDoc = getXMLParameterList("getAttribSetStructureCollection", Nothing)
                Catch ex As Exception
                    log(5, "Transaction is missing")
                End Try

                If Not pParaMappingDoc Is Nothing Then
                    log(5, "aMappingParam exists", pParaMappingDoc)
                End If


                ' Each input structure names one attribute in its mbsAttribName field and holds
                ' its value in moValue; both are read before any renaming.
                For Each strct As IStructure In pInput.ParameterList.StructureCollection

                    Dim nameStructure As String = strct.Name
                    Dim attribName As String = strct.FieldCollection.getItemByName("mbsAttribName").StringValue
                    Dim value As Object = strct.FieldCollection.getItemByName("moValue").Value

                    If Not pParaMappingDoc Is Nothing Then


                        'get name
                        Dim _nameStructure As String = pParaMappingDoc.FieldCollection.getItemByName2(strct.Name)
                        ' The mapping's field named after the input structure gives the target
                        ' structure name; only when it is set is the mapping structure of the same
                        ' name consulted to rename the attribute. Example: structure S with
                        ' attribute A becomes structure T, attribute B when the mapping has field
                        ' S = T and structure S holds field A = B; without field S neither name
                        ' changes.
                        If Not String.IsNullOrEmpty(_nameStructure) Then

                            nameStructure = _nameStructure

                            Dim structureProperty As IStructure = pParaMappingDoc.getStructure(strct.Name)
                            If Not structureProperty Is Nothing Then

                                If Not String.IsNullOrEmpty(structureProperty.FieldCollection.getItemByName2(attribName)) Then
                                    attribName = structureProperty.FieldCollection.getItemByName2(attribName)
                                Else
                                    log(5, $"property '{attribName}' is not configured")
                                End If

                            End If

                        End If

                    Else
                        nameStructure = strct.Name
                    End If

                    ' Inputs that map to the same structure name share one output structure, so
                    ' their attributes are written together.
                    Dim structureForSetting As IStructure = pStrCol.getItemByName(nameStructure)
                    If structureForSetting Is Nothing Then
                        structureForSetting = New CStructure
                        structureForSetting.Name = nameStructure
                        pStrCol.Add(structureForSetting)
                    End If

                    Dim pField As IField = New CField

                    pField.Name = attribName
                    pField.Value = value

                    structureForSetting.FieldCollection.Update2(pField)

                Next

                Dim paramListFiles As IParameterList = New CParameterList
                paramListFiles.StructureCollection = pStrCol

                log(10, "this properties are set in file", paramListFiles)

                ' All structures are written to the file in a single SetProperties2 call after the
                ' loop.
                inventorConnector.SetProperties2(pDoc, pStrCol)


            End If


            Return True

        Catch ex As Exception
            log(4, ex)
            Throw
        Finally
            logEnd(4)
        End Try
    End Function

    ''' <summary>
    ''' show the properties of the model form Inventor in PDMP
    ''' </summary>
    ''' <returns></returns>
    Function showProperties() As Boolean
        Try

            logStart(MethodBase.GetCurrentMethod, 2) 'save active method

            If isDocumentInVault1(Nothing) = True Then

                Dim pSelectedDocs As IXPlmDocumentCollection
                Dim pDocInvActive As IXPlmDocument = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

                If connect("") = False Then
                    Return False
                End If

                Dim headDocument As IXPlmDocument
                Dim childDocument As IXPlmDocument

                ' The add-in's child documents take priority over the models selected in Inventor.
                If (Not pDocInvActive Is Nothing AndAlso
                    Not pDocInvActive.Children Is Nothing AndAlso
                    pDocInvActive.Children.Count > 0) Then
                    pSelectedDocs = pDocInvActive.Children
                Else
                    pSelectedDocs = getSelectedModels_Inventor()
                End If


                If (Not pSelectedDocs Is Nothing AndAlso
                    pSelectedDocs.Count > 0) Then


                    Dim hWndParent As IXPlmDocument
                    hWndParent = getParentWindowHandleDoc()

                    headDocument = New CXPlmDocument
                    ' The head carries the 'showFileCards' parameters built from the parent window
                    ' document; its single child carries 'showFileCard' built from the selected
                    ' document, and InvokeMethod shows the card.
                    headDocument.ParameterList = getXMLParameterList("showFileCards", hWndParent)

                    If (headDocument.ParameterList Is Nothing) Then
                        Return False
                    End If

                    log(3, "HEADDOCUMENT", headDocument)

                    ' Only the first selected document (index 1) gets a file card.
                    Dim pDocToGetProperty As IXPlmDocument = pSelectedDocs(1)
                    childDocument = New CXPlmDocument
                    childDocument.ParameterList = getXMLParameterList("showFileCard", pDocToGetProperty)

                    headDocument.Children = New CXPlmDocumentCollection
                    headDocument.Children.Add(childDocument)

                    log(3, "CHILDDOCUMENT", childDocument)

                    ' The returned document is only logged; the drawing step below runs whatever
                    ' the card returned.
                    Dim returnDoc As IXPlmDocument = pdmpConnector.InvokeMethod(headDocument)

                    ' The drawing check works on the active Inventor document, not on the selected
                    ' document whose card was shown.
                    Dim pDocument As Object = inventorConnector.GetActiveDocument
                    Dim iModelType As Integer

                    Dim bIsCheckedOut As Boolean

                    iModelType = inventorConnector.GetModelType(pDocument)
                    '1-NothingOpen,2-Part,3-Drawing,4-Assembly,5-Presentation
                    If iModelType = 3 Then
                        log(3, "active document is a drawing")
                        ' isCheckedOut reports through its ByRef flag; views are updated and the
                        ' file saved only when the drawing is checked out, so other drawings are
                        ' left unchanged.
                        Call isCheckedOut(inventorConnector.GetActiveDocument2(), bIsCheckedOut)
                        If bIsCheckedOut = True Then

                            log(3, "update drawing views")
                            UpdateDrawingViews(pDocument)
                            'save
                            Save(pDocument)
                        End If
                    End If

                    log(3, "OUTPUT", returnDoc)

                End If

            End If

            ' True is returned on every path except a failed connection or a missing head
            ' parameter list; exceptions are logged and rethrown.
            Return True

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
    End Function

End Module
