' Builds a CAD bill of materials from the models selected in Inventor and hands it to the PDMP
' connector. createCADBOM gathers the selected documents and traverses the BOM of each model that
' is open in Inventor through the Inventor connector. traverseInventorBOM converts each traversed
' tree into a target tree whose nodes carry parameter lists read from the configuration section
' updateCADBOMPosition, and getPosType supplies the Component Type label for each node. All these
' trees go under one head document whose parameters come from section updateCADBOMs, and that head
' is passed to pdmpConnector.InvokeMethod in a single call. The shared global CheckoutAgain is
' cleared while the BOM is built and restored afterwards.
Imports XPlmInventorConnector
Imports CalroTec
Imports PDMPConnector

Module MBom

    ''' <summary>
    ''' Returns True once the head document is built, even if no model yields a child and
    ''' InvokeMethod is not called. Returns False when connect fails, when no collection was
    ''' gathered or when the updateCADBOMs section is missing. Any exception is logged and rethrown.
    ''' </summary>
    Friend Function createCADBOM() As Boolean
        Dim docCollection As IXPlmDocumentCollection
        Dim transResult As Boolean
        Dim bClearedCheckoutAgain As Boolean = False

        Try
            transResult = False

            logStart(System.Reflection.MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)

            Dim oPrevDoc As Object

            oPrevDoc = inventorConnector.GetActiveDocument

            log(LOGLEVELS.LOGMEDIUM, "get doc collection")

            ' A collection is gathered only when isDocumentInVault1 succeeds; otherwise
            ' docCollection stays Nothing and the function returns False without building
            ' anything.
            If isDocumentInVault1(Nothing) Then
                If connect("") = False Then
                    Return False
                End If
                ' If the selection has children, those children are used; if the selection is
                ' empty or has no children, the selected models are read with
                ' getSelectedModels_Inventor instead.
                Dim selDoc As IXPlmDocument = GetSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

                If Not selDoc Is Nothing AndAlso Not selDoc.Children Is Nothing AndAlso selDoc.Children.Count > 0 Then
                    docCollection = selDoc.Children
                Else
                    docCollection = getSelectedModels_Inventor()
                End If


            End If

            If Not docCollection Is Nothing Then

                log(LOGLEVELS.LOGMEDIUM, "doc collection exists")

                ' The head document's Children are filled below with one traversed tree per model
                ' that is open in Inventor.
                Dim mainDoc As IXPlmDocument = New CXPlmDocument

                ' Without the updateCADBOMs section nothing is built and False is returned; this
                ' happens before CheckoutAgain is touched, so Finally has nothing to restore.
                mainDoc.ParameterList = getXMLParameterList("updateCADBOMs", Nothing)
                If mainDoc.ParameterList Is Nothing Then
                    Return False
                End If

                mainDoc.Children = New CXPlmDocumentCollection

                log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT", mainDoc)

                ' CheckoutAgain is cleared while the BOM is built. bClearedCheckoutAgain records that
                ' this call cleared it, so the Finally block sets it back to True only in that case,
                ' even after an exception.
                If CheckoutAgain Then
                    bClearedCheckoutAgain = True
                    CheckoutAgain = False
                End If


                For Each doc As IXPlmDocument In docCollection

                    'traverse each  doc in order to create a sub document containing the bom
                    Dim oOpenDocs As IFieldCollection
                    Dim oModelFullName As String
                    Dim oModDoc As Object
                    Dim oTraverseOptions As ITraverseOptions
                    Dim pSourceDoc As IXPlmDocument
                    Dim pTargetDoc As IXPlmDocument

                    oOpenDocs = inventorConnector.GetOpenDocuments2

                    ' The model is matched by its ModelFullName against the documents currently
                    ' open; a model that is not open is skipped and adds no child.
                    oModelFullName = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                    oModDoc = getDispatchpointer(oOpenDocs, oModelFullName)

                    If Not oModDoc Is Nothing Then
                        oTraverseOptions = createTraverseLiteOptions()

                        log(LOGLEVELS.LOGMEDIUM, String.Format("traverse BOM"))
                        ' TraverseBOM yields the source tree using the lite traverse options.
                        ' traverseInventorBOM then copies it node by node into pTargetDoc, so the
                        ' target keeps the shape of the source minus the children it filters out.
                        pSourceDoc = inventorConnector.TraverseBOM(oModDoc, "UNNAMED", oTraverseOptions)
                        pTargetDoc = New CXPlmDocument

                        log(LOGLEVELS.LOGMEDIUM, String.Format("prepare data"))
                        traverseInventorBOM(pSourceDoc, pTargetDoc)

                        mainDoc.Children.Add(pTargetDoc)
                        log(LOGLEVELS.LOGMEDIUM, String.Format("child for bom creation added"))
                    End If
                Next

                'call pdMp client stub for client specific BOM creation
                If Not mainDoc.Children Is Nothing AndAlso mainDoc.Children.Count > 0 Then
                    log(LOGLEVELS.LOGMEDIUM, "create CAD BOM")
                    ' The whole BOM goes over in one call that carries every model's tree, not one
                    ' call per model.
                    pdmpConnector.InvokeMethod(mainDoc)
                    log(LOGLEVELS.LOGMEDIUM, "CAD BOM created")
                End If

                transResult = True

            End If
            Return transResult

        Catch ex As Exception

            log(LOGLEVELS.LOGPROC, ex)
            ' Rethrown after logging so callers see the original exception; Finally still runs and
            ' restores CheckoutAgain.
            Throw

        Finally

            If bClearedCheckoutAgain Then
                CheckoutAgain = True
            End If

            logEnd(LOGLEVELS.LOGPROC)

        End Try


    End Function

    ''' <summary>
    ''' Recursively converts one traversed node pDoc into pTargetDoc. It picks the configuration
    ''' parameter list for the node's ComponentDefinitionType, sets its Component Type field and
    ''' assigns it to the target, then recurses into the qualifying children. A null pDoc leaves the
    ''' target unchanged. An unknown type or a missing section throws, which aborts the whole BOM
    ''' build through createCADBOM's Catch.
    ''' </summary>
    Private Sub traverseInventorBOM(pDoc As IXPlmDocument, pTargetDoc As IXPlmDocument)
        Try
            If Not pDoc Is Nothing Then
                Dim paramList As IParameterList
                Dim compDefType As String = pDoc.ParameterList.FieldCollection.getItemByName2("ComponentDefinitionType")

                Dim strSecName As String = "updateCADBOMPosition"
                ' getPosType is called before the Select so the adaptive case can build a section
                ' name from it; for an unlisted type it returns an empty string.
                Dim strComponentType As String = getPosType(compDefType)
                'read the configuration file that contains the component definition type and the name of the section for retrieving the parameter list
                Select Case compDefType
                    ' Every listed type except the adaptive one reads the same section. The
                    ' separate cases act only as a whitelist, since any type outside them throws
                    ' below.
                    Case "100663808" 'kDesignElementComponentDefinitionObject
                        'assembly doct
                        'section to solve = CADBOM
                        paramList = getXMLParameterList(strSecName, pDoc)

                    Case "67113264" 'kPartComponentDefinitionObject 
                        'part doc
                        'section to solve = PLMXMLPARTS
                        paramList = getXMLParameterList(strSecName, pDoc)

                    Case "84047104" 'kSheetMetalComponentDefinitionObject 
                        'sheet metal comp def
                        paramList = getXMLParameterList(strSecName, pDoc)

                    Case "84038912" 'kNormalComponentDefinitionObject
                        'imported document, because of CInventor convertPath:=False in function InvokeMethod, no image
                        paramList = getXMLParameterList(strSecName, pDoc)

                    Case "84047872" 'kGenericImportedComponentDefinitionObject
                        'imported document, because of CInventor convertPath:=False in function InvokeMethod, no image
                        paramList = getXMLParameterList(strSecName, pDoc)


                    Case "84078592" 'kRoomImportComponentDefinitionObject()
                        'imported document, because of CInventor convertPath:=False in function InvokeMethod, no image
                        paramList = getXMLParameterList(strSecName, pDoc)

                    Case "83886592" 'kWeldmentComponentDefinitionObject
                        'weldments doc
                        paramList = getXMLParameterList(strSecName, pDoc)

                    Case "150995200" 'kVirtualComponentDefinitionObject 
                        'vertuelle komp
                        paramList = getXMLParameterList(strSecName, pDoc)

                    ' Adaptive parts first try a type-specific section. getPosType returns
                    ' "VirtualComponent" for this code, so the name tried is
                    ' updateCADBOMPosition_VirtualComponent, and the plain section is used when
                    ' that one is absent.
                    Case "100675072" 'kAdaptivePartComponentDefinitionObject
                        'AdaptiveComponent
                        paramList = getXMLParameterList(strSecName & "_" & strComponentType, pDoc)
                        If paramList Is Nothing Then
                            paramList = getXMLParameterList(strSecName, pDoc)
                        End If

                    Case "100673280" 'kWeldmentMemberComponentDefinitionObject
                        paramList = getXMLParameterList(strSecName, pDoc)

                    ' An empty type is accepted only for the top node, recognised by ModelLevel
                    ' "1"; at any deeper level it throws. Its Component Type stays the empty
                    ' string returned by getPosType.
                    Case "" 'spezialfall, da 1 nicht als zahl vergleichbar.

                        If pDoc.ParameterList.FieldCollection.getItemByName2("ModelLevel") = "1" Then   'inventor model (top node)

                            paramList = getXMLParameterList(strSecName, pDoc)
                        Else
                            Throw New System.Exception(String.Format("component defintion type '{0}' is not supported", compDefType))
                        End If

                    Case Else
                        Throw New System.Exception(String.Format("component defintion type '{0}' is not supported", compDefType))
                End Select


                ' getXMLParameterList can give Nothing for a missing section; this check turns
                ' that into an error that names the type.
                If paramList Is Nothing Then
                    Throw New System.Exception(String.Format("no configuration section found for component defintion type '{0}'", compDefType))
                End If

                ' Component Type is either added or overwritten, so the field appears once and
                ' holds the value from getPosType.
                If paramList.FieldCollection.getItemByName("Component Type") Is Nothing Then
                    paramList.FieldCollection.AddField("Component Type", strComponentType)
                Else
                    paramList.FieldCollection.getItemByName("Component Type").Value = strComponentType
                End If


                If pTargetDoc Is Nothing Then
                    pTargetDoc = New CXPlmDocument
                End If

                pTargetDoc.ParameterList = paramList

                If Not pDoc.Children Is Nothing AndAlso pDoc.Children.Count > 0 Then
                    'iterate children
                    If pTargetDoc.Children Is Nothing Then pTargetDoc.Children = New CXPlmDocumentCollection

                    For Each child As IXPlmDocument In pDoc.Children

                        Dim strName As String = child.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        Dim strQuantity As String = child.ParameterList.FieldCollection.getItemByName2("ItemQuantity")

                        ' Children with no ModelFullName or with quantity "0" are left out
                        ' together with their whole subtree. An empty ItemQuantity is not "0", so
                        ' that child is kept.
                        If Not String.IsNullOrEmpty(strName) AndAlso strQuantity <> "0" Then
                            ' The child target is attached before the recursion, so children keep
                            ' their source order even though each parameter list is filled in
                            ' afterwards.
                            Dim pChildTargetDoc As IXPlmDocument = New CXPlmDocument

                            If pTargetDoc.Children Is Nothing Then pTargetDoc.Children = New CXPlmDocumentCollection
                            pTargetDoc.Children.Add(pChildTargetDoc)

                            traverseInventorBOM(child, pChildTargetDoc)
                        End If
                    Next
                End If
            End If


        Catch ex As System.Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Maps a component definition type code to the label written as Component Type. The codes are
    ''' the same ten that traverseInventorBOM accepts, and any other code, including the empty
    ''' string, gives an empty label.
    ''' </summary>
    Private Function getPosType(strCompDefinitionType As String) As String
        Dim posType As String
        Try
            Select Case strCompDefinitionType
                Case "100663808" 'kDesignElementComponentDefinitionObject
                    'assembly doct
                    'section to solve = CADBOM
                    posType = "Assembly"

                Case "67113264" 'kPartComponentDefinitionObject 
                    'part doc
                    'section to solve = PLMXMLPARTS
                    posType = "Component"

                Case "84047104" 'kSheetMetalComponentDefinitionObject 
                    'sheet metal comp def
                    posType = "Imported"

                Case "84038912" 'kNormalComponentDefinitionObject
                    'imported document, because of CInventor convertPath:=False in function InvokeMethod, no image
                    posType = "ImportedDWG"

                Case "84047872" 'kGenericImportedComponentDefinitionObject
                    'imported document, because of CInventor convertPath:=False in function InvokeMethod, no image
                    posType = "ImportedGeneric"


                Case "84078592" 'kRoomImportComponentDefinitionObject()
                    'imported document, because of CInventor convertPath:=False in function InvokeMethod, no image
                    posType = "ImportedRVT"

                Case "83886592" 'kWeldmentComponentDefinitionObject
                    'weldments doc
                    posType = "Part"

                Case "150995200" 'kVirtualComponentDefinitionObject 
                    'vertuelle komp
                    posType = "SheetMetal"

                Case "100675072" 'kAdaptivePartComponentDefinitionObject
                    'AdaptiveComponent
                    posType = "VirtualComponent"

                Case "100673280" 'kWeldmentMemberComponentDefinitionObject
                    posType = "Weldment"

                Case Else
                    posType = ""

            End Select

            Return posType


        Catch ex As System.Exception
            Throw
        End Try
    End Function

End Module
