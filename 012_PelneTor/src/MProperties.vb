' Opens the PLM property display for the selected model, or for the CAD work part when nothing is
' selected. showProperties sends a request for the root document only. showFileProperties flattens
' the model tree and sends one child request for each document. Both functions follow the same
' order: connect, resolve the model name, load the root, build a head document and its children
' from the transaction XML, then pass the head to xplmPLM.InvokeMethod. Exceptions are logged and
' rethrown, and logEnd runs in Finally after logStart.
Imports System.Windows.Forms
Imports SolmeTro
Imports CalroTec
Module MProperties

    ''' <summary>
    ''' Returns True after the request is sent, and also when the root has no XPlmCollaboration
    ''' structure, in which case only a message is shown. Returns False when connect fails or when
    ''' the "showFileCards" transaction yields no parameter list.
    ''' </summary>
    Public Function showProperties() As Boolean
        showProperties = False
        Try
            logStart()
            Dim plmUtilities As CXPlmUtilities
            plmUtilities = New CXPlmUtilities()
            Dim iInputDoc As IXPlmDocument
            Dim iOutputDoc As IXPlmDocument
            Dim iRoot As CXPlmDocument
            Dim modelFullName As String = String.Empty
            ' A failed connection returns False without raising, so callers must check the result.
            If Not connect(Nothing) Then
                showProperties = False
                Exit Function
            End If
            Dim selectedObjectsTable As CTable
            selectedObjectsTable = CType(xplmCAD.GetSelectedObjects(), CTable)
            ' The selection takes precedence, and the first row of the table (index 1) supplies
            ' ModelFullName. A missing or empty selection falls back to the current work part.
            If selectedObjectsTable Is Nothing OrElse selectedObjectsTable.FieldCollectionTable.Count < 1 Then
                If modelFullName.Trim().Length = 0 Then
                    modelFullName = xplmCAD.GetWorkPart()
                End If
            Else
                modelFullName = selectedObjectsTable.FieldCollectionTable(1).getItemByName2("ModelFullName")
            End If

            iRoot = xplmcad.GetDocument(modelFullName, True, True, True)
            ' A Nothing root raises an ApplicationException carrying a resource text, which the
            ' Catch logs and rethrows.
            If iRoot Is Nothing Then
                Throw New ApplicationException(GetResourceText("0037", ""))
            End If
            If iRoot IsNot Nothing Then
                GetPlmKnownStatusForDocument(iRoot)
                ' A root without the XPlmCollaboration structure is not sent to the PLM. The user
                ' gets an informational message built from a resource text and the root's
                ' ModelName, and the function ends with True.
                If iRoot.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") Is Nothing Then
                    Dim active_message = String.Format(GetResourceText("0040", "PDMP"), iRoot.ParameterList.FieldCollection.getItemByName2("ModelName"))

                    ShowMessageBox(active_message, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, DialogResult.OK)
                    log(LogLevel.Debug, active_message)
                    showProperties = True
                    Exit Function
                End If
                iInputDoc = New CXPlmDocument()
                ' The head document comes from the "showFileCards" entry with no source document.
                ' A missing entry aborts with False before any request is made.
                iInputDoc.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "showFileCards", Nothing)
                If iInputDoc.ParameterList Is Nothing Then
                    showProperties = False
                    Exit Function
                End If
                log(LogLevel.Debug, "HEADDOCUMENT")
                log(LogLevel.Debug, iInputDoc)
                Dim iInputDocChild As IXPlmDocument
                iInputDocChild = New CXPlmDocument()
                ' The single child is filled from the "showFileCard" entry using the root as
                ' source, so the request always carries exactly one child.
                iInputDocChild.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "showFileCard", iRoot)
                If iInputDoc.Children Is Nothing Then
                    iInputDoc.Children = New CXPlmDocumentCollection()
                End If
                iInputDoc.Children.Add(iInputDocChild)
                log(LogLevel.Debug, "CHILDDOCUMENT")
                log(LogLevel.Debug, iInputDocChild)
                ' The PLM reply is only logged, and the function's result does not depend on it.
                iOutputDoc = xplmPLM.InvokeMethod(iInputDoc)
                log(LogLevel.Debug, "OUTPUT")
                log(LogLevel.Debug, iOutputDoc)
            End If
            showProperties = True
        Catch ex As Exception
            ' The exception is logged here and rethrown unchanged, so callers still receive the
            ' original error.
            log(LogLevel.Error, ex)
            Throw
        Finally
            logEnd()
        End Try

    End Function

    ''' <summary>
    ''' Works like showProperties but covers every document in the flattened model tree, with one
    ''' "showFileProperty" child for each document in a single request. It skips the
    ''' XPlmCollaboration check that showProperties makes.
    ''' </summary>
    Public Function showFileProperties() As Boolean
        showFileProperties = False
        Try
            logStart()
            Dim plmUtilities As CXPlmUtilities
            plmUtilities = New CXPlmUtilities()
            Dim iInputDoc As IXPlmDocument
            Dim iOutputDoc As IXPlmDocument
            Dim iRoot As CXPlmDocument
            Dim modelFullName As String = String.Empty
            If Not connect(Nothing) Then
                showFileProperties = False
                Exit Function
            End If
            Dim selectedObjectsTable As CTable
            selectedObjectsTable = CType(xplmCAD.GetSelectedObjects(), CTable)
            If selectedObjectsTable Is Nothing OrElse selectedObjectsTable.FieldCollectionTable.Count < 1 Then
                If modelFullName.Trim().Length = 0 Then
                    modelFullName = xplmCAD.GetWorkPart()
                End If
            Else
                modelFullName = selectedObjectsTable.FieldCollectionTable(1).getItemByName2("ModelFullName")
            End If
            Dim iDocList As CXPlmDocumentCollection = Nothing
            ' TraverseModel builds the document tree for the resolved model. A Nothing result
            ' raises the same resource-text ApplicationException as showProperties.
            iRoot = TraverseModel(modelFullName, iDocList)
            If iRoot Is Nothing Then
                Throw New ApplicationException(GetResourceText("0037", ""))
            End If
            If iRoot IsNot Nothing Then
                Dim iDocumentList As CXPlmDocumentCollection = Nothing
                Dim iMultiDocumentList As CXPlmMultiMapDocumentCollection = Nothing
                Dim iTraverseMultiMapList As CXPlmMultiMapDocumentCollection = iMultiDocumentList
                ' iDocumentList starts as Nothing and is iterated below, so this call to Flat must
                ' fill it from the tree.
                Flat(iRoot, iDocumentList, iTraverseMultiMapList, False, False)
                iMultiDocumentList = iTraverseMultiMapList
                iInputDoc = New CXPlmDocument()
                iInputDoc.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "showFileProperties", Nothing)
                If iInputDoc.ParameterList Is Nothing Then
                    showFileProperties = False
                    Exit Function
                End If
                log(LogLevel.Debug, "HEADDOCUMENT")
                log(LogLevel.Debug, iInputDoc)
                ' Each flattened document becomes a child built from "showFileProperty" with that
                ' document as source. The children collection is created lazily when the first
                ' child is added.
                For Each iDoc As IXPlmDocument In iDocumentList
                    Dim iInputDocChild As IXPlmDocument
                    iInputDocChild = New CXPlmDocument()
                    iInputDocChild.ParameterList = plmUtilities.GetXmlParameterList(transactionXmlFile, "showFileProperty", iDoc)
                    If iInputDoc.Children Is Nothing Then
                        iInputDoc.Children = New CXPlmDocumentCollection()
                    End If
                    iInputDoc.Children.Add(iInputDocChild)
                    log(LogLevel.Debug, "CHILDDOCUMENT")
                    log(LogLevel.Debug, iInputDocChild)
                Next
                ' All children travel in one InvokeMethod call, and the output is only logged.
                iOutputDoc = xplmPLM.InvokeMethod(iInputDoc)
                log(LogLevel.Debug, "OUTPUT")
                log(LogLevel.Debug, iOutputDoc)

            End If
            showFileProperties = True
        Catch ex As Exception
            log(LogLevel.Error, ex)
            Throw
        Finally
            logEnd()
        End Try

    End Function

End Module
