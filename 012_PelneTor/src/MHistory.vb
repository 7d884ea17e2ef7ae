' Reloads the work part, or the first selected part, at an older or the newest version held in
' PLM. Both functions find the model the same way, stop with resource text 0037 when no document
' comes back, and go further only when its parameter list has an XPlmCollaboration structure. They
' build requests from the transaction XML, each a head document with one child filled from the
' model, and send them through xplmPLM.InvokeMethod. They put the wanted version on the model as a
' Version field, send a getVersions request, then close the model and open it again. getVersion
' takes the version from the reply to the history request, getLatestVersion from a file-detail
' query.
Option Strict On
Imports System.runtime.InteropServices
Imports System.Windows.Forms

Module MHistory

    ''' <summary>
    ''' Returns True once the model is handled, also when no version was chosen or the model has no
    ''' XPlmCollaboration structure; returns False on a failed connect, a missing XML entry or an
    ''' exception.
    ''' </summary>
    Function getVersion() As Boolean
        getVersion = False

        Try
            logStart()
            Dim objUtility As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities

            Dim doc As CalroTec.IXPlmDocument
            Dim documentAsm As CalroTec.CXPlmDocument
            Dim reply As CalroTec.IXPlmDocument
            Dim nextDoc As CalroTec.IXPlmDocument
            Dim nextReply As CalroTec.IXPlmDocument
            Dim child As CalroTec.IXPlmDocument

            Dim version As CalroTec.IField

            Dim [structure] As CalroTec.CFieldCollection = Nothing

            Dim modelFullName As String = String.Empty
            Dim pTraverseOptions As CalroTec.CTraverseOptions
            Dim formatedMessage As String

            pTraverseOptions = New CalroTec.CTraverseOptions

            ' This exit and each XML check below leave inside the Try, so the Finally still calls
            ' logEnd and the result stays False.
            If Not connect(Nothing) Then
                getVersion = False
                Exit Function
            End If

            Dim pAssemblySelection As CalroTec.CTable = CType(xplmCAD.GetSelectedObjects(), CalroTec.CTable)

            ' With nothing selected, the active work part is used; with several selected objects
            ' only the first is processed and the rest are ignored.
            If pAssemblySelection Is Nothing OrElse pAssemblySelection.FieldCollectionTable.Count < 1 Then
                'If there is no select object, get active object 
                If modelFullName.Trim.Length = 0 Then
                    modelFullName = xplmCAD.GetWorkPart()
                End If
            Else
                'If there is selected objects, process on first selected object
                modelFullName = pAssemblySelection.FieldCollectionTable.Item(1).getItemByName2("ModelFullName")
            End If

            documentAsm = CType(xplmCAD.GetDocument(modelFullName, True, True, True), CalroTec.CXPlmDocument)
            If documentAsm Is Nothing Then
                ' Throwing sends resource text 0037 through errorhandler and leaves getVersion
                ' False; the Not Nothing test below is therefore always true.
                Throw New ApplicationException(GetResourceText("0037", ""))
            End If 'documentAsm
            If Not documentAsm Is Nothing Then

                GetPlmKnownStatusForDocument(documentAsm)

                ' Without an XPlmCollaboration structure no request is sent: the user sees message
                ' 0040 formatted with ModelName, and the function still returns True.
                If Not documentAsm.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") Is Nothing Then

                    doc = New CalroTec.CXPlmDocument
                    ' The head comes from the showHistories entry with no source document, while
                    ' the child below is filled from documentAsm; both are logged before the
                    ' single InvokeMethod call.
                    doc.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "showHistories", Nothing)

                    If doc.ParameterList Is Nothing Then
                        getVersion = False
                        Exit Function
                    End If 'doc.ParameterList

                    log(LogLevel.Trace, "HEADDOCUMENT")
                    log(LogLevel.Trace, doc)

                    child = New CalroTec.CXPlmDocument
                    child.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "showHistory", documentAsm)
                    If child.ParameterList Is Nothing Then
                        getVersion = False
                        Exit Function
                    End If 'child.ParameterList
                    If doc.Children Is Nothing Then doc.Children = New CalroTec.CXPlmDocumentCollection
                    doc.Children.Add(child)


                    log(LogLevel.Trace, "CHILDDOCUMENT")
                    log(LogLevel.Trace, child)

                    reply = xplmPLM.InvokeMethod(doc)

                    log(LogLevel.Trace, "OUTPUT")
                    log(LogLevel.Trace, reply)


                    ' The user have selected a history version in the dialog.
                    version = reply.Children.Item(1).ParameterList.FieldCollection.getItemByName("Version")

                    ' Only the first child of the reply is read. A missing Version field means
                    ' nothing was chosen, so the model is neither changed nor reopened; a reply
                    ' with no children throws into the Catch.
                    log(LogLevel.Trace, "Version (" & If(version Is Nothing, "", version.toString) & ") was selected")

                    'If a version was selected, we are going to show this version.

                    If Not version Is Nothing Then

                        ' The field is added to documentAsm before documentAsm is passed to
                        ' GetXmlParameterList for the getVersion child, so this order must be
                        ' kept.
                        documentAsm.ParameterList.FieldCollection.Add(version)


                        nextDoc = New CalroTec.CXPlmDocument
                        ' Same head-plus-child pattern as above, using the getVersions and
                        ' getVersion entries.
                        nextDoc.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "getVersions", Nothing)

                        If nextDoc.ParameterList Is Nothing Then
                            getVersion = False
                            Exit Function
                        End If 'nextDoc.ParameterList


                        log(LogLevel.Trace, "HEADDOCUMENT")
                        log(LogLevel.Trace, nextDoc)

                        child = New CalroTec.CXPlmDocument
                        child.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "getVersion", documentAsm)
                        If child.ParameterList Is Nothing Then
                            getVersion = False
                            Exit Function
                        End If 'child.ParameterList
                        If nextDoc.Children Is Nothing Then nextDoc.Children = New CalroTec.CXPlmDocumentCollection
                        nextDoc.Children.Add(child)

                        log(LogLevel.Trace, "CHILDDOCUMENT")
                        log(LogLevel.Trace, child)

                        ' The reply is only logged; nothing in it is checked before the model is
                        ' reloaded.
                        nextReply = xplmPLM.InvokeMethod(nextDoc)

                        log(LogLevel.Trace, "OUTPUT")
                        log(LogLevel.Trace, nextReply)

                        ' The model is closed first and then opened again by its full name;
                        ' [structure] is still Nothing, so open gets no load options.
                        xplmCAD.Close(modelFullName, True, True)

                        Call open(modelFullName, [structure])

                    End If 'version 
                Else
                    formatedMessage = String.Format(GetResourceText("0040", "PDMP"), documentAsm.ParameterList.FieldCollection.getItemByName2("ModelName"))
                    ShowMessageBox(formatedMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, DialogResult.OK)
                    log(LogLevel.Trace, formatedMessage)
                End If 'xplmcollaboration
            End If

            getVersion = True

        Catch ex As Exception

            ' error handling
            errorhandler(ex)
        Finally
            logEnd()
        End Try 'try catch
    End Function

    ''' <summary>
    ''' Same result rules as getVersion; it also returns True when either version field is missing,
    ''' in which case nothing is reloaded.
    ''' </summary>
    Public Function getLatestVersion() As Boolean
        getLatestVersion = False
        Try
            logStart()
            Dim objUtility As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities

            Dim doc As CalroTec.CXPlmDocument
            Dim nextDoc As CalroTec.CXPlmDocument
            Dim reply As CalroTec.CXPlmDocument
            Dim nextReply As CalroTec.CXPlmDocument
            Dim child As CalroTec.IXPlmDocument

            Dim nxLatestField As CalroTec.IField
            Dim localField As CalroTec.IField

            Dim documentAsm As CalroTec.CXPlmDocument

            Dim [structure] As CalroTec.CFieldCollection = Nothing

            Dim modelFullName As String = String.Empty
            Dim pTraverseOptions As CalroTec.CTraverseOptions
            Dim formatedMessage As String

            pTraverseOptions = New CalroTec.CTraverseOptions

            If Not connect(Nothing) Then
                getLatestVersion = False
                Exit Function
            End If

            Dim pAssemblySelection As CalroTec.CTable = CType(xplmCAD.GetSelectedObjects(), CalroTec.CTable)

            If pAssemblySelection Is Nothing OrElse pAssemblySelection.FieldCollectionTable.Count < 1 Then
                'If there is no select object, get active object 
                If modelFullName.Trim.Length = 0 Then
                    modelFullName = xplmCAD.GetWorkPart()
                End If
            Else
                'If there is selected objects, process on first selected object
                modelFullName = pAssemblySelection.FieldCollectionTable.Item(1).getItemByName2("ModelFullName")
            End If

            documentAsm = CType(xplmCAD.GetDocument(modelFullName, True, True, True), CalroTec.CXPlmDocument)
            If documentAsm Is Nothing Then
                Throw New ApplicationException(GetResourceText("0037", ""))
            End If 'documentAsm
            If Not documentAsm Is Nothing Then

                GetPlmKnownStatusForDocument(documentAsm)

                If Not documentAsm.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") Is Nothing Then

                    doc = New CalroTec.CXPlmDocument
                    ' First query: getFileDetails with a getFileDetail child of the model, read
                    ' for GetLocalVersionNo.
                    doc.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "getFileDetails", Nothing)

                    If doc.ParameterList Is Nothing Then
                        getLatestVersion = False
                        Exit Function
                    End If 'doc.ParameterList

                    log(LogLevel.Trace, "HEADDOCUMENT")
                    log(LogLevel.Trace, doc)

                    child = New CalroTec.CXPlmDocument
                    child.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "getFileDetail", documentAsm)
                    If child.ParameterList Is Nothing Then
                        getLatestVersion = False
                        Exit Function
                    End If 'child.ParameterList
                    If doc.Children Is Nothing Then doc.Children = New CalroTec.CXPlmDocumentCollection
                    doc.Children.Add(child)


                    log(LogLevel.Trace, "CHILDDOCUMENT")
                    log(LogLevel.Trace, child)

                    reply = CType(xplmPLM.InvokeMethod(doc), CalroTec.CXPlmDocument)

                    log(LogLevel.Trace, "OUTPUT")
                    log(LogLevel.Trace, reply)

                    ' Only the first child of the reply is read; a reply without children throws
                    ' into the Catch and the function returns False.
                    localField = reply.Children.Item(1).ParameterList.FieldCollection.getItemByName("GetLocalVersionNo")

                    log(LogLevel.Trace, "locale version (" & If(localField Is Nothing, "", localField.toString) & ")")

                    ' get the lates version
                    nextDoc = New CalroTec.CXPlmDocument
                    ' Second query: the getFileDetails_Bulk head with a new child built from the
                    ' same getFileDetail entry, read for mlLatestVersion.
                    nextDoc.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "getFileDetails_Bulk", Nothing)

                    If nextDoc.ParameterList Is Nothing Then
                        getLatestVersion = False
                        Exit Function
                    End If 'nextDoc.ParameterList
                    log(LogLevel.Trace, "HEADDOCUMENT")
                    log(LogLevel.Trace, nextDoc)

                    child = New CalroTec.CXPlmDocument
                    child.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "getFileDetail", documentAsm)
                    If child.ParameterList Is Nothing Then
                        getLatestVersion = False
                        Exit Function
                    End If 'child.ParameterList
                    If nextDoc.Children Is Nothing Then nextDoc.Children = New CalroTec.CXPlmDocumentCollection
                    nextDoc.Children.Add(child)


                    log(LogLevel.Trace, "CHILDDOCUMENT")
                    log(LogLevel.Trace, child)

                    nextReply = CType(xplmPLM.InvokeMethod(nextDoc), CalroTec.CXPlmDocument)

                    log(LogLevel.Trace, "OUTPUT")
                    log(LogLevel.Trace, nextReply)

                    nxLatestField = nextReply.Children.Item(1).ParameterList.FieldCollection.getItemByName("mlLatestVersion")

                    log(LogLevel.Trace, "latest version (" & If(nxLatestField Is Nothing, "", nxLatestField.toString) & ")")


                    ' Both fields must exist, but only their presence is tested: the local number
                    ' is logged and never compared, so the model is reloaded at mlLatestVersion
                    ' whatever the local number is.
                    If (Not (localField Is Nothing) AndAlso Not (nxLatestField Is Nothing)) Then
                        ' Only the value is copied, under the name Version, which is the same
                        ' field name getVersion adds from the user's choice before building its
                        ' getVersion child.
                        documentAsm.ParameterList.FieldCollection.AddField("Version", nxLatestField.Value)

                        doc = New CalroTec.CXPlmDocument
                        doc.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "getVersions", Nothing)

                        If doc.ParameterList Is Nothing Then
                            getLatestVersion = False
                            Exit Function
                        End If 'doc.ParameterList


                        log(LogLevel.Trace, "HEADDOCUMENT")
                        log(LogLevel.Trace, doc)

                        child = New CalroTec.CXPlmDocument
                        child.ParameterList = objUtility.GetXmlParameterList(transactionXmlFile, "getVersion", documentAsm)
                        If child.ParameterList Is Nothing Then
                            getLatestVersion = False
                            Exit Function
                        End If 'child.ParameterList
                        If doc.Children Is Nothing Then doc.Children = New CalroTec.CXPlmDocumentCollection
                        doc.Children.Add(child)


                        log(LogLevel.Trace, "CHILDDOCUMENT")
                        log(LogLevel.Trace, child)

                        reply = CType(xplmPLM.InvokeMethod(doc), CalroTec.CXPlmDocument)


                        log(LogLevel.Trace, "OUTPUT")
                        log(LogLevel.Trace, reply)

                        ' As in getVersion, the getVersions reply is only logged, and the model is
                        ' closed and then opened again with no load options.
                        xplmCAD.Close(modelFullName, True, True)

                        Call open(modelFullName, [structure])

                    End If 'version 
                Else
                    formatedMessage = String.Format(GetResourceText("0040", "PDMP"), documentAsm.ParameterList.FieldCollection.getItemByName2("ModelName"))
                    ShowMessageBox(formatedMessage, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, DialogResult.OK)
                    log(LogLevel.Trace, formatedMessage)
                End If 'xplmcollaboration
            End If

            getLatestVersion = True

        Catch ex As Exception

            ' error handling
            errorhandler(ex)
        Finally
            logEnd()
        End Try 'try catch
    End Function


End Module
