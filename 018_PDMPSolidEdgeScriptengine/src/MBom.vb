' Builds a CAD bill of materials for the selected or active Solid Edge document and submits it
' through pdmpConnector. createCADBOM first chooses the documents: the selection's children, or
' else the active document. It then builds a head document from the "updateCADBOMs" transaction.
' Each document that is open and not checked out is traversed, and traverseSolidEdgeBOM converts
' the result. That recursive routine gives every node an "updateCADBOMPosition" parameter list
' tagged with a component type from getPosType, and drops repeated model names under one parent.
' The shared CheckoutAgain flag is cleared during the build and restored afterwards.
Imports XPDM
Imports XPlmConnector
Imports XPlmSolidEdgeConnector


Friend Module MBom

    Friend Function createCADBOM() As Boolean
        ' function to create XML file with info about used components
        ' input: control for CAD app user interface
        ' output: XML BOM created

        Dim restoreCheckoutAgain As Boolean = False

        MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
        Try
            Dim retBool As Boolean = False

            Dim pDocParent As CalroTec.IXPlmDocument
            Dim pDocColl As CalroTec.IXPlmDocumentCollection = Nothing

            Dim oSelected As Object = Nothing
            oSelected = xplmSolidEdge.GetActiveDocument()


            log(3, "get doc collection")
            ' Documents are collected only when the vault check passes and a connection succeeds.
            ' Otherwise pDocColl stays Nothing and the function returns False without building
            ' anything.
            If isDocumentInVault1(Nothing) Then
                If connect(Nothing) = False Then
                    Return False
                End If

                ' The add-in object may be missing, in which case getSelection receives Nothing.
                Dim oAddin As Object = xplmSolidEdge.GetAddInObject("XPlmSolidEdgeAddin.XPlmAddIn")
                pDocParent = getSelection(If(oAddin Is Nothing, Nothing, oAddin.Object))

                ' A selection with children contributes those children. Otherwise the active
                ' document alone is processed.
                If Not pDocParent Is Nothing AndAlso Not pDocParent.Children Is Nothing AndAlso pDocParent.Children.Count > 0 Then

                    pDocColl = pDocParent.Children
                Else

                    pDocColl = New CalroTec.CXPlmDocumentCollection
                    pDocColl.Add(xplmSolidEdge.GetActiveDocument2)

                End If
            End If

            If Not pDocColl Is Nothing Then

                log(3, "doc collection exists")

                Dim pDoc As CalroTec.IXPlmDocument
                Dim pDocData As CalroTec.CXPlmDocument
                pDocData = New CalroTec.CXPlmDocument
                ' The head document's parameter list comes from the "updateCADBOMs" transaction
                ' with no source document. If the transaction yields nothing, the function returns
                ' False before any traversal.
                pDocData.ParameterList = pUtilities.GetXmlParameterList(TransactionFile, "updateCADBOMs", Nothing)
                If pDocData.ParameterList Is Nothing Then
                    Return False
                End If
                pDocData.Children = New CalroTec.CXPlmDocumentCollection
                log(3, "HEADDOCUMENT", pDocData.ParameterList, True)

                ' CheckoutAgain is switched off while the BOM is built and switched back on in
                ' Finally, even when an exception escapes. restoreCheckoutAgain makes sure it is
                ' restored only if it was set on entry.
                If CheckoutAgain Then
                    restoreCheckoutAgain = True
                    CheckoutAgain = False
                End If

                For Each pDoc In pDocColl

                    ' A document reserved in the current vault aborts the whole run with an
                    ' exception. Because submission happens after the loop, no BOM is sent for any
                    ' document in the collection.
                    If Not isReservedInCurrentVault(pDoc) Then
                        ' document is not checked out

                        Dim p_oInvokableMember As Object = Nothing

                        Dim pDocDatTemp As CalroTec.IXPlmDocument
                        Dim pDocDat As CalroTec.IXPlmDocument


                        Dim parentFilepath As String
                        Dim oOpenDocs As CalroTec.IFieldCollection

                        oOpenDocs = xplmSolidEdge.GetOpenDocuments2()

                        parentFilepath = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        ' The document must be open in Solid Edge: its path is looked up among the
                        ' open documents, and a document that is not open is skipped without
                        ' error.
                        p_oInvokableMember = getDispatchpointer(oOpenDocs, parentFilepath)

                        If Not p_oInvokableMember Is Nothing Then

                            ' define traverse options
                            Dim traverseOptions As SolidEdgeTraverseOptions
                            ' Properties are collected during traversal with a progress control
                            ' shown. The raw result is then reshaped into pDocDat by
                            ' traverseSolidEdgeBOM.
                            traverseOptions = New XPlmSolidEdgeConnector.SolidEdgeTraverseOptions
                            log(3, "traverse BOM")
                            traverseOptions.Components = False
                            traverseOptions.Level = -1
                            traverseOptions.Properties = True
                            traverseOptions.ShowProgressControl = True
                            pDocDatTemp = DirectCast(xplmSolidEdge, XPlmSolidEdgeConnector.ISolidEdge).TraverseModel(p_oInvokableMember, traverseOptions)

                            pDocDat = New CalroTec.CXPlmDocument

                            log(3, "prepare data")
                            traverseSolidEdgeBOM(pDocDatTemp, pDocDat)

                            pDocData.Children.Add(pDocDat)
                            log(3, "child for bom creation added")
                        End If
                    Else

                        log(3, "parent document is checked out")
                        Throw New Exception("parent document is checked out")
                    End If
                Next


                ' The BOM is submitted only when at least one document was traversed, yet the
                ' function still returns True when none was.
                If Not pDocData.Children Is Nothing AndAlso pDocData.Children.Count > 0 Then
                    log(3, "create CAD BOM")
                    pdmpConnector.InvokeMethod(pDocData)

                    log(3, "CAD BOM created")

                End If

                retBool = True

            End If

            Return retBool

        Catch ex As Exception
            ' Errors here are logged and rethrown rather than passed to errorhandler, so callers
            ' see the exception. Finally still restores CheckoutAgain.
            log(2, ex)
            Throw
        Finally
            If restoreCheckoutAgain Then
                CheckoutAgain = True
                restoreCheckoutAgain = False
            End If
            MUtilities.logEnd(2)
        End Try
    End Function
    ''' <summary>
    ''' Recursively copies a traversed model tree into pTargetDoc. Each node gets its own parameter
    ''' list from "updateCADBOMPosition", and children are mirrored in source order.
    ''' </summary>
    Private Sub traverseSolidEdgeBOM(pDoc As CalroTec.IXPlmDocument, pTargetDoc As CalroTec.IXPlmDocument)

        Dim strCompDefinitionType As String
        Dim pParamList As CalroTec.IParameterList

        Try
            If Not pDoc Is Nothing Then
                strCompDefinitionType = pDoc.ParameterList.FieldCollection.getItemByName2("ModelType")
                ' The type is taken from the ModelName extension. Only all-lower or all-upper
                ' spellings match, so a mixed-case extension falls to Case Else and throws. For
                ' example, extension psm selects the psm case, and getPosType gives "SheetMetal".
                strCompDefinitionType = pUtilities.GetExtension(pDoc.ParameterList.FieldCollection.getItemByName2("ModelName"))

                Dim curTrans As String = "updateCADBOMPosition"
                Dim componentType As String = getPosType(strCompDefinitionType)
                Select Case strCompDefinitionType

                    Case "1", "par", "PAR"
                        pParamList = pUtilities.GetXmlParameterList(TransactionFile, curTrans, pDoc)

                    Case "2", "dft", "DFT"
                        pParamList = pUtilities.GetXmlParameterList(TransactionFile, curTrans, pDoc)

                    Case "3", "asm", "ASM"
                        pParamList = pUtilities.GetXmlParameterList(TransactionFile, curTrans, pDoc)

                    Case "4", "psm", "PSM"
                        pParamList = pUtilities.GetXmlParameterList(TransactionFile, curTrans, pDoc)

                    Case "6", "pwd", "PWD"
                        pParamList = pUtilities.GetXmlParameterList(TransactionFile, curTrans, pDoc)

                    ' A name without an extension is accepted only for a node whose ModelLevel is
                    ' "1". At any other level, as with any unlisted extension, an exception ends
                    ' the whole BOM build.
                    Case ""
                        If pDoc.ParameterList.FieldCollection.getItemByName2("ModelLevel") = "1" Then
                            pParamList = pUtilities.GetXmlParameterList(TransactionFile, curTrans, pDoc)
                        Else
                            Throw New Exception("component defintion type '" & strCompDefinitionType & "' is not supported")
                        End If

                    Case Else
                        Throw New Exception("component defintion type '" & strCompDefinitionType & "' is not supported")

                End Select
                ' The computed component type overwrites any "Component Type" the transaction
                ' supplied, or is added if absent. Extensions not mapped by getPosType are stored
                ' as an empty string.
                If pParamList.FieldCollection.getItemByName("Component Type") Is Nothing Then
                    pParamList.FieldCollection.AddField("Component Type", componentType)
                Else
                    pParamList.FieldCollection.getItemByName("Component Type").Value = componentType
                End If
                If pTargetDoc Is Nothing Then
                    pTargetDoc = New CalroTec.CXPlmDocument
                End If
                pTargetDoc.ParameterList = pParamList

                ' Duplicates are detected per parent by lower-cased ModelName. So "Bolt.par" and
                ' "BOLT.PAR" under one parent yield a single child, while the same part under two
                ' different parents appears under each.
                If Not pDoc.Children Is Nothing AndAlso pDoc.Children.Count > 0 Then
                    If pTargetDoc.Children Is Nothing Then
                        pTargetDoc.Children = New CalroTec.CXPlmDocumentCollection
                    End If

                    'Check for doubled entries
                    Dim oHash As New Hashtable

                    For Each pChild As CalroTec.IXPlmDocument In pDoc.Children
                        Dim extendName As String = pChild.ParameterList.FieldCollection.getItemByName2("ModelName").ToLower
                        If Not oHash.ContainsKey(extendName) Then
                            oHash.Add(extendName, extendName)

                            Dim pDocDat As CalroTec.IXPlmDocument
                            pDocDat = New CalroTec.CXPlmDocument

                            If pTargetDoc.Children Is Nothing Then
                                pTargetDoc.Children = New CalroTec.CXPlmDocumentCollection
                            End If
                            ' The child is attached before recursing into it, so the target tree
                            ' keeps the source order and depth.
                            pTargetDoc.Children.Add(pDocDat)

                            traverseSolidEdgeBOM(pChild, pDocDat)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Maps a type code or extension to a position type name. Anything not listed, including an
    ''' empty string or "dft", maps to an empty string.
    ''' </summary>
    Private Function getPosType(strCompDefinitionType As String) As String

        Dim sReturn As String
        Try
            Select Case strCompDefinitionType

                Case "2", "asm", "ASM"
                    sReturn = "Assembly"

                Case "1", "par", "PAR"
                    sReturn = "Part"

                Case "4", "psm", "PSM"
                    sReturn = "SheetMetal"

                Case "6", "pwd", "PWD"
                    sReturn = "Weldment"

                Case Else
                    sReturn = ""

            End Select
            Return sReturn
        Catch ex As Exception
            Throw

        End Try

    End Function

End Module
