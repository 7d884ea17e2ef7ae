' Runs three PDM transactions on one CAD model: check-in, checkout and undo checkout, plus a lock
' test. Each transaction first needs connect to succeed. It then picks the model: the first
' selected object wins, otherwise the work part (or, for Checkin, a non-blank passed name). It
' builds a head document from a batch section of transactionXmlFile and adds one child built from
' a per-file section and the model's document. The pair is sent through xplmPLM.InvokeMethod.
' UndoCheckout calls isCheckedOut, which reads the IsLocked field from getFileDetails, to skip
' models that are not locked.
Option Explicit On

Imports System.Runtime.InteropServices
Imports SolmeTro
Imports CalroTec
Imports XPlmComUtilities
Imports XPLMCOMServerLib

Module MAccess

    '############################################################################################################
    '! This method is performing the a typical checkin for PDM Professional.
    '
    '@param modelFullname Full name of the model. If empty, the selected object or the work part is used.
    '@param doSaveOnDisk Passed to the save before checkin.
    '############################################################################################################
    Public Function Checkin(Optional ByVal modelFullname As String = "",
                            Optional ByVal doSaveOnDisk As Boolean = True) As Boolean

        ' This is the value returned when the Catch block handles an exception, because no Return
        ' statement runs on that path.
        Checkin = False
        Dim mainAction As String = String.Empty
        Dim rootCheckinFile As CXPlmDocument = Nothing

        Try

            ' logStart is paired with logEnd in the Finally block, which also runs for every early
            ' Return below.
            logStart()
            'Function Start

            If connect(Nothing) = False Then
                Return False
            End If
            ' A selection takes precedence over the modelFullname argument. For example,
            ' Checkin("a.prt") with b.prt selected checks in b.prt; the argument is used only when
            ' nothing is selected and it is not blank.
            Dim xplmTable As CTable = xplmCAD.GetSelectedObjects()

            If xplmTable Is Nothing OrElse xplmTable.FieldCollectionTable.Count < 1 Then
                If (modelFullname.Trim.Length = 0) Then
                    modelFullname = xplmCAD.GetWorkPart()
                End If
            Else
                ' Only the first row of the selection table is used (index 1), so with several
                ' objects selected only one is checked in.
                modelFullname = xplmTable.FieldCollectionTable(1).getItemByName2("ModelFullName")
            End If
            ' If still blank here, message 0007 is shown and True is returned, so the caller sees
            ' the call as handled even though no transaction ran.
            If modelFullname.Trim.Length = 0 Then
                ShowMessageBox(GetResourceText("0007", "M"), "", MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                Return True
            End If


            'Save opened Part if neccessary
            If MSave.save(modelFullname, rootCheckinFile, doSaveOnDisk) = False Then
                ' A failed save stops the check-in before any PLM call is made.
                Return False
            End If

            ' If rootCheckinFile is still Nothing after the save, no transaction is sent; only a
            ' trace line is written and the function still returns True.
            If rootCheckinFile IsNot Nothing Then

                'Create XPDM document infor
                Dim utility As CXPlmUtilities = New CXPlmUtilities()
                Dim headDocument As CXPlmDocument = New CXPlmDocument()
                ' The head document is filled from the "checkinFiles" section with no source
                ' document. A Nothing list means the section could not be built, and False is
                ' returned before anything is sent.
                headDocument.ParameterList = utility.GetXmlParameterList(transactionXmlFile, "checkinFiles", Nothing)
                If headDocument.ParameterList Is Nothing Then
                    Return False
                End If

                log(LogLevel.Trace, "HEADDOCUMENT")
                log(LogLevel.Trace, headDocument)

                'Create check-in document
                Dim pdmDocument As CXPlmDocument = New CXPlmDocument()
                ' The child document is filled from the "checkinFile" section using
                ' rootCheckinFile as its source, so per-file values come from the saved model.
                pdmDocument.ParameterList = utility.GetXmlParameterList(transactionXmlFile, "checkinFile", rootCheckinFile)
                If pdmDocument.ParameterList Is Nothing Then
                    Return False
                End If

                log(LogLevel.Trace, "CHILDDOCUMENT")
                log(LogLevel.Trace, pdmDocument)

                ' A new CXPlmDocument may have no Children collection, so one is created before
                ' the single child is added.
                If headDocument.Children Is Nothing Then
                    headDocument.Children = New CXPlmDocumentCollection()
                End If
                headDocument.Children.Add(pdmDocument)

                ' The returned document is only traced; its content is not checked, so the
                ' function returns True whatever the PLM side reports.
                Dim pOutput As CXPlmDocument = xplmPLM.InvokeMethod(headDocument)

                log(LogLevel.Trace, "OUTPUT")
                log(LogLevel.Trace, pOutput)
            Else
                log(LogLevel.Trace, "Root document for checkin is nothing after save!")
            End If



            'Function end
            Return True

        Catch ex As Exception
            errorhandler(ex)

        Finally
            logEnd()
        End Try
    End Function

    '############################################################################################################
    '! This method is performing a typical checkout.
    '#
    '
    '############################################################################################################
    Public Function Checkout() As Boolean
        ' This stays False when the Catch block handles an exception, for example the
        ' ApplicationException thrown when GetDocument returns Nothing.
        Checkout = False

        Try

            logStart()
            'Function Start
            Dim headDocument As IXPlmDocument
            Dim pOutput As IXPlmDocument

            Dim modelFullname As String = String.Empty

            If connect(Nothing) = False Then
                Return False
            End If
            Dim xplmTable As CTable = xplmCAD.GetSelectedObjects()

            ' modelFullname starts empty in this method, so when nothing is selected the work part
            ' is always used.
            If xplmTable Is Nothing OrElse xplmTable.FieldCollectionTable.Count < 1 Then
                If (modelFullname.Trim.Length = 0) Then
                    modelFullname = xplmCAD.GetWorkPart()
                End If
            Else
                modelFullname = xplmTable.FieldCollectionTable(1).getItemByName2("ModelFullName")
            End If
            If modelFullname.Trim.Length = 0 Then
                ShowMessageBox(GetResourceText("0007", "M"), "", MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                Return True
            End If

            If Not (String.IsNullOrEmpty(modelFullname)) Then

                'Create XPDM document info
                Dim utility As CXPlmUtilities = New CXPlmUtilities()
                Dim traverseOptions As CTraverseOptions = New CTraverseOptions()
                Dim rootDocument As CXPlmDocument = xplmCAD.GetDocument(modelFullname, True, True, True)
                ' A missing document is turned into an exception with text 0037, which goes to
                ' errorhandler and makes the function return False.
                If (rootDocument Is Nothing) Then Throw New ApplicationException(GetResourceText("0037", ""))
                ' This runs before the XPlmCollaboration test below, which reads the parameter
                ' list of the same document.
                MUtilities.GetPlmKnownStatusForDocument(rootDocument)
                ' A model without an XPlmCollaboration structure gets information message 0040
                ' with its ModelName, and True is returned without any transaction.
                If (rootDocument.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") Is Nothing) Then
                    ShowMessageBox(String.Format(GetResourceText("0040", "PDMP"), rootDocument.ParameterList.FieldCollection.getItemByName2("ModelName")), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                    log(LogLevel.Trace, String.Format(GetResourceText("0040", "PDMP"), rootDocument.ParameterList.FieldCollection.getItemByName2("ModelName")))
                    Return True
                End If
                headDocument = New CXPlmDocument()
                ' The head and child sections here are "checkoutFiles" and "checkoutFile". The
                ' pattern is the same as Checkin, but the child is built from the document fetched
                ' from CAD, not from a save.
                headDocument.ParameterList = utility.GetXmlParameterList(transactionXmlFile, "checkoutFiles", Nothing)
                If headDocument.ParameterList Is Nothing Then
                    Return False
                End If

                log(LogLevel.Trace, "HEADDOCUMENT")

                log(LogLevel.Trace, headDocument)

                Dim pdmDocument As IXPlmDocument = New CXPlmDocument()
                pdmDocument.ParameterList = utility.GetXmlParameterList(transactionXmlFile, "checkoutFile", rootDocument)
                If pdmDocument.ParameterList Is Nothing Then
                    Return False
                End If
                log(LogLevel.Trace, "CHILDDOCUMENT")
                log(LogLevel.Trace, pdmDocument)

                If headDocument.Children Is Nothing Then
                    headDocument.Children = New CXPlmDocumentCollection()
                End If
                headDocument.Children.Add(pdmDocument)

                ' The output is only traced; the model is closed and opened again by name
                ' afterwards, whatever the output holds.
                pOutput = xplmPLM.InvokeMethod(headDocument)

                log(LogLevel.Trace, "OUTPUT")

                log(LogLevel.Trace, pOutput)

                xplmCAD.Close(modelFullname, True, True)
                xplmCAD.Open(modelFullname, True)
            Else
                log(LogLevel.Error, "Error getting active/selected document as ModelFullName is empty/null")
            End If


            'Function end
            Return True

        Catch ex As Exception
            errorhandler(ex)

        Finally
            logEnd()
        End Try
    End Function

    '############################################################################################################
    '! This method is performing a typical UndoCheckout.
    '############################################################################################################
    Public Function UndoCheckout() As Boolean

        ' This stays False only when the Catch block handles an exception. Every guarded exit
        ' below returns True except a failed connect or a Nothing parameter list.
        UndoCheckout = False
        Dim headDocument As IXPlmDocument
        Dim pOutput As IXPlmDocument
        Dim fieldCollection As CFieldCollection = Nothing
        Dim modelFullname As String = String.Empty

        Try

            logStart()
            'Function Start

            If connect(Nothing) = False Then
                Return False
            End If
            Dim xplmTable As CTable = xplmCAD.GetSelectedObjects()

            If xplmTable Is Nothing OrElse xplmTable.FieldCollectionTable.Count < 1 Then
                If (modelFullname.Trim.Length = 0) Then
                    modelFullname = xplmCAD.GetWorkPart()
                End If
            Else
                modelFullname = xplmTable.FieldCollectionTable(1).getItemByName2("ModelFullName")
            End If
            If modelFullname.Trim.Length = 0 Then
                ShowMessageBox(GetResourceText("0007", "M"), "", MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                Return True
            End If

            If Not (String.IsNullOrEmpty(modelFullname)) Then

                'Create XPDM document infor
                Dim utility As CXPlmUtilities = New CXPlmUtilities()
                Dim traverseOptions As CTraverseOptions = New CTraverseOptions()
                Dim rootDocument As CXPlmDocument = xplmCAD.GetDocument(modelFullname, True, True, True)
                If (rootDocument Is Nothing) Then Throw New ApplicationException(GetResourceText("0037", ""))
                ' The status lookup runs before both the XPlmCollaboration test and isCheckedOut,
                ' which read this document.
                MUtilities.GetPlmKnownStatusForDocument(rootDocument)

                If (rootDocument.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") Is Nothing) Then
                    Dim message As String = String.Format(GetResourceText("0040", "PDMP"), rootDocument.ParameterList.FieldCollection.getItemByName2("ModelName"))
                    ShowMessageBox(message, "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                    log(LogLevel.Trace, message)
                    Return True
                End If

                ' isCheckedOut returns True when it cannot read the lock state, so the undo
                ' continues in that case. Only an IsLocked value that parses as False stops here,
                ' with message 0042.
                If isCheckedOut(rootDocument) = False Then
                    Dim message As String = String.Format(GetResourceText("0042", "PDMP"), rootDocument.ParameterList.FieldCollection.getItemByName2("ModelName"))
                    ShowMessageBox(message, "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                    log(LogLevel.Trace, message)
                    Return True
                End If
                ' The user must confirm with message 0041. Answering No returns True without
                ' closing the model or sending anything.
                If ShowMessageBox(GetResourceText("0041", "PDMP"), "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, DialogResult.OK) = DialogResult.No Then
                    log(LogLevel.Trace, "User aborted UndoCheckout. So leaving positiv")
                    Return True
                End If

                'only close after Checkout has been finished
                xplmCAD.Close(modelFullname, True, True)

                ' The model was closed just above, before the transaction is built. Checkout, by
                ' contrast, closes after its transaction.
                headDocument = New CXPlmDocument()
                headDocument.ParameterList = utility.GetXmlParameterList(transactionXmlFile, "undoCheckoutFiles", Nothing)
                If headDocument.ParameterList Is Nothing Then
                    Return False
                End If

                log(LogLevel.Trace, "HEADDOCUMENT")

                log(LogLevel.Trace, headDocument)

                Dim pdmDocument As IXPlmDocument = New CXPlmDocument()
                ' The child comes from the "undoCheckoutFile" section, filled from rootDocument,
                ' which was read before the model was closed.
                pdmDocument.ParameterList = utility.GetXmlParameterList(transactionXmlFile, "undoCheckoutFile", rootDocument)
                If pdmDocument.ParameterList Is Nothing Then
                    Return False
                End If
                log(LogLevel.Trace, "CHILDDOCUMENT")
                log(LogLevel.Trace, pdmDocument)

                If headDocument.Children Is Nothing Then
                    headDocument.Children = New CXPlmDocumentCollection()
                End If
                headDocument.Children.Add(pdmDocument)

                pOutput = xplmPLM.InvokeMethod(headDocument)

                log(LogLevel.Trace, "OUTPUT")
                log(LogLevel.Trace, pOutput)

                ' The model is reopened through open with a field collection that carries EraseAll
                ' = "1", not through xplmCAD.Open as in Checkout.
                fieldCollection = New CFieldCollection()
                With fieldCollection
                    .AddField("EraseAll", "1")
                End With

                open(modelFullname, fieldCollection)

            End If

            'Function end
            Return True

        Catch ex As Exception
            errorhandler(ex)

        Finally
            logEnd()
        End Try
    End Function

    ''' <summary>
    ''' The result starts as True. It stays True for a Nothing document, for no details returned,
    ''' and for an IsLocked value that is empty or not a Boolean; for example "0" gives True. Only
    ''' values Boolean.TryParse accepts, such as "False" or "true", set the result.
    ''' </summary>
    Public Function isCheckedOut(aDoc As CXPlmDocument) As Boolean

        isCheckedOut = True
        Dim locked As Boolean
        Try
            logStart()
            'Function Start
            If aDoc Is Nothing Then
                Return isCheckedOut
            End If

            Dim rootDocumentList As CXPlmDocumentCollection = New CXPlmDocumentCollection()
            Dim detailDocumentList As CXPlmDocumentCollection

            Dim sLocked As String = Nothing

            rootDocumentList.Add(aDoc)
            ' getFileDetails gets a collection holding only this document, and only its first
            ' result (index 1) is read.
            detailDocumentList = getFileDetails(rootDocumentList)
            If detailDocumentList IsNot Nothing AndAlso detailDocumentList.Count > 0 Then

                sLocked = DirectCast(detailDocumentList(1), CXPlmDocument).ParameterList.FieldCollection.getItemByName2("IsLocked")
                If (Not String.IsNullOrEmpty(sLocked) AndAlso Boolean.TryParse(sLocked, locked)) Then
                    isCheckedOut = locked
                End If

            End If

            'Function end
            Return isCheckedOut

        Catch ex As Exception
            errorhandler(ex)
            ' Unlike the transaction methods, this rethrows after errorhandler. Inside
            ' UndoCheckout the exception reaches that method's Catch block, which returns False.
            Throw

        Finally
            logEnd()
        End Try
    End Function

End Module
