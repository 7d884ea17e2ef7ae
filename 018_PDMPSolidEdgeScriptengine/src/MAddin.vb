' Reads the active Solid Edge document's metadata into a document supplied by the caller and adds
' vault file details to it. For drawings, it also writes title-box properties back into the file.
' GetMetaDataActiveDocument runs the steps in order: check that the file is in the vault and
' connect, copy the connector's fields, structures and tables into the input, fetch file details
' in bulk or one at a time, and merge them into the "PropertyGrid" structure. A drawing must be
' checked out before the title-box transaction is mapped and saved. Failures return False, either
' through an early exit or after errorhandler has dealt with an exception.
Imports System.IO
Imports System.Windows.Forms
Imports CalroTec.XPlmDataType
Imports XPDM
Imports XPlmConnector
Imports XPlmSolidEdgeConnector

Friend Module MAddin

    Friend Function GetMetaDataSelectedDocument(ByRef pOutput As CalroTec.IXPlmDocument) As Boolean
        ' function to retrieve metadata of selected document within vault from application
        ' input: pOutput where return value will be written to

        MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

        ' logEnd sits in the Finally block, so it runs on every exit path and always pairs with
        ' the logStart above.
        Try
            Return True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            MUtilities.logEnd(2)
        End Try
    End Function

    Friend Function GetMetaDataActiveDocument(ByRef pInput As CalroTec.IXPlmDocument, Optional doBulk As Boolean = True) As Boolean
        ' function to retrieve metadata of active document within vault from application
        ' input: pInput where return value will be written to
        ' output: CalroTec.IXPlmDocument containing all meta data

        MUtilities.logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)
        Try
            Dim sActiveFilepath As String = String.Empty
            Dim success As Boolean = True

            Dim pDocument As CalroTec.IXPlmDocument
            Dim pStructure As CalroTec.IStructure

            Dim oSelected As Object = Nothing

            ' A missing target is not treated as an error: the function reports success without
            ' reading anything, while every later early exit returns the Boolean default, False.
            If pInput Is Nothing Then
                log(3, "Input is nothing")
                Return True
            End If

            ' Two views of the active document are taken. pDocument carries the connector's
            ' parameter lists used for metadata, and oSelected is the application object needed
            ' later for the template lookup and the save.
            pDocument = xplmSolidEdge.GetActiveDocument2

            oSelected = xplmSolidEdge.GetActiveDocument()

            If pDocument Is Nothing Then
                log(1, "ActiveDocument not set")
                g_sErrorMsg = MGlobal.xplmApp.GetMessage("PDMP0087")
                Exit Function
            End If

            ' ModelFullName holds the full file path. It keys the vault check, the connection and
            ' the property write-back further down.
            sActiveFilepath = pDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            If Not modelInVault(sActiveFilepath) Then
                log(2, "Open of (" & sActiveFilepath & ") from outside SW PDM")
                Exit Function
            End If

            If connect(sActiveFilepath) = False Then
                log(2, "Connect(" & sActiveFilepath & ") fails")
                Exit Function
            End If
            ' A file missing on disk is only logged, and processing continues.
            If Not IO.File.Exists(sActiveFilepath) Then
                log(1, "ActiveDocument (" & sActiveFilepath & ") does not exist")
            End If
            ' The connector's fields, structures and tables are carried over into pInput, which is
            ' then handed to the detail lookup and is the object the caller receives.
            With pInput.ParameterList
                .FieldCollection.Update(pDocument.ParameterList.FieldCollection)
                .StructureCollection.Add2(pDocument.ParameterList.StructureCollection)
                .TableCollection.Add2(pDocument.ParameterList.TableCollection)
            End With

            ' The detail functions take a collection, so pInput is wrapped in a one-item
            ' collection, and their results are read back from it below.
            Dim p_oDocs As CalroTec.CXPlmDocumentCollection
            p_oDocs = New CalroTec.CXPlmDocumentCollection
            p_oDocs.Add(pInput)

            If doBulk Then
                success = getFileDetailsBulk(p_oDocs)
            Else
                success = getFileDetails(p_oDocs)
            End If
            If Not success Then
                log(2, "getFileDetails(" & doBulk.ToString & ") failed")
                Exit Function
            End If

            log(5, "Result of getFileDetails(" & doBulk.ToString & "): ", pDocument.ParameterList, True)
            ' With a single document added, p_oDocs(1) is read as that document. Its detail fields
            ' go into the "PropertyGrid" structure only when that structure exists.
            If p_oDocs.Count > 0 Then
                pStructure = pInput.ParameterList.StructureCollection.getItemByName("PropertyGrid")

                If pStructure IsNot Nothing Then
                    pStructure.FieldCollection.Update(p_oDocs(1).ParameterList.FieldCollection)
                End If
            End If

            'drawings float in a bug, within the vault, if the file is locked
            'but for calling of standards it is mandatory, that the active document is locked. 
            If isDrawing(pDocument) Then

                Dim trans As String = "UpdateTitleBoxDocument"

                Dim modelTemplate As String = String.Empty
                Dim isLocked = False

                ' In bulk mode the lock state comes from the vault reservation, and otherwise from
                ' MAccess.isCheckedOut, matching the detail lookup chosen above.
                If doBulk Then
                    isLocked = isReservedInCurrentVault(pInput)
                Else
                    isLocked = MAccess.isCheckedOut(pDocument)
                End If

                If Not isLocked Then

                    ' If the user declines the check-out, or the check-out fails, the function
                    ' returns False before any property is written.
                    If MessageBox.Show("'" & sActiveFilepath & "'" & " is not checked out." & vbCrLf & "Would you like to check it out?", "SOLIDWORKS PDM - CAD connector", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                        If Not checkout(pDocument) Then
                            log(2, "check-out fails")
                            Exit Function
                        End If
                    Else
                        log(2, g_sErrorMsg)
                        Exit Function
                    End If
                End If

                ' The template's base name selects a template-specific transaction. For example, a
                ' template path ending in "Normal.dft" gives "UpdateTitleBoxDocument_Normal". If
                ' that transaction does not exist, the plain name is used and the fallback is
                ' logged.
                modelTemplate = xplmSolidEdge.GetModelTemplate(oSelected)
                modelTemplate = IO.Path.GetFileNameWithoutExtension(modelTemplate)
                log(5, "modelTemplate: " & modelTemplate)
                If transactionExists(trans & "_" & modelTemplate) Then
                    trans = trans & "_" & modelTemplate
                Else
                    log(1, trans & "_" & modelTemplate & " not available, using default: " & trans)
                End If

                ' call the transaction File
                Dim pDocData As CalroTec.CXPlmDocument
                pDocData = New CalroTec.CXPlmDocument
                ' The transaction's parameter list is filled from pInput. A Nothing result ends
                ' the function with False, and nothing is written to the drawing.
                pDocData.ParameterList = pUtilities.GetXmlParameterList(TransactionFile, trans, pInput)
                If pDocData.ParameterList Is Nothing Then
                    log(1, trans & " not set in  " & TransactionFile)
                    Exit Function
                End If
                log(5, "Mapping to " & sActiveFilepath & ": " & vbCrLf, pDocData.ParameterList.StructureCollection, False)
                ' Properties are written by file path, and oSelected is then saved so the
                ' title-box values persist.
                xplmSolidEdge.SetProperties2(sActiveFilepath, pDocData.ParameterList.StructureCollection)

                xplmSolidEdge.Save(oSelected)


            End If

            Return True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            MUtilities.logEnd(2)

        End Try
    End Function

End Module
