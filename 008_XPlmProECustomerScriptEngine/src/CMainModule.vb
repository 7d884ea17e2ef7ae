' Holds the customer hook methods that CScriptEngine calls by name, each receiving an input and an
' output CXPlmDocument. The test methods show the three ways a hook can report back: leave pOutput
' alone, write TYPE and MESSAGE into the RETURN structure of the output parameter list ("A" for
' abort, "E" for error), or throw. Most other hooks have empty bodies and leave both documents as
' received. updateFileName builds new model file names from item_number and adds them as fields to
' the input list. TestComLog writes to the shared logger. Both depend on xplmApp and xplmLogger in
' MGlobal, which initApplication sets up when a CScriptEngine is constructed.
Imports CalroTec

''' <summary>
''' ComVisible(False) keeps this class out of the COM type information, so COM clients reach these
''' hooks only through CScriptEngine.RunMacro and RunMacro2.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class CMainModule

    ''' <summary>
    ''' Test Method running normal
    ''' </summary>
    ''' <param name="pInput">class input</param>
    ''' <param name="pOutput">class output</param>
    ''' <remarks></remarks>
    Public Sub testSuccess(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            ' The message box blocks until the user closes it. pOutput is never touched, so the
            ' caller gets the output document back exactly as it passed it in.
            MsgBox("testSuccess")

            Exit Sub
        Catch ex As Exception

            ' A bare Throw rethrows the same exception with its original stack trace, so the
            ' hook's caller sees the real failure rather than a wrapped one.
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Test Method Abort
    ''' </summary>
    ''' <param name="pInput">class input</param>
    ''' <param name="pOutput">class output</param>
    ''' <remarks></remarks>
    Public Sub testAbort(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            MsgBox("testAbort")

            '  ------------------------------------------
            '    sample for Abort
            '  ------------------------------------------
            pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("TYPE").Value = "A"
            pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("MESSAGE").Value = "Abort Message"

            Exit Sub
        Catch ex As Exception

            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Test Method Error
    ''' </summary>
    ''' <param name="pInput">class input</param>
    ''' <param name="pOutput">class output</param>
    ''' <remarks></remarks>
    Public Sub testError(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            MsgBox("testError")

            '  ------------------------------------------
            '    sample for error
            '  ------------------------------------------
            pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("TYPE").Value = "E"
            ' Same RETURN fields as in testAbort, but TYPE "E" marks an error instead of an abort.
            ' The caller tells the two outcomes apart only by this one letter.
            pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("MESSAGE").Value = "Error Message"

            Exit Sub
        Catch ex As Exception

            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Test Method Exception
    ''' </summary>
    ''' <param name="pInput">class input</param>
    ''' <param name="pOutput">class output</param>
    ''' <remarks></remarks>
    Public Sub testException(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            MsgBox("testException")

            '  ------------------------------------------
            '  Throw an exception. SolmeTro creates a CParameterList and pass it to XPDM.
            '  ------------------------------------------
            Throw New System.Exception("My Exception")

        Catch ex As Exception

            ' This rethrows the exception raised just above, so this hook always ends by throwing
            ' once the message box is closed.
            Throw

        End Try
    End Sub
    ''' <summary>
    ''' Empty hooks like this one return at once and leave pInput and pOutput unchanged. A method of
    ''' each name still has to exist, because CallByName in CScriptEngine throws a
    ''' MissingMemberException when no public method matches methodName.
    ''' </summary>
    Public Sub PostAction_initApplication(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PreAction_createItem(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_createItem(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PreAction_changeItem(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_changeItem(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PreAction_createDocument(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_createDocument(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PreAction_changeDocument(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_changeDocument(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PreAction_copyDocument(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_copyDocument(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub

    ''' <summary>
    ''' Empty as well. Put code here to react to a file-name update, and write TYPE and MESSAGE into
    ''' pOutput's RETURN structure, as in testAbort and testError, to stop the action.
    ''' </summary>
    Public Sub PreAction_changeDocumentUpdateFileName(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_changeDocumentUpdateFileName(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_ShowWorkspaceBrowser(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub

    Public Sub PostActionSearchForm_arasLoadFromItemType(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PreAction_Batch_Convert(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_Batch_Convert(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PreAction_Batch_ViewableFileCheckin(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_Batch_ViewableFileCheckin(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostAction_LoadRelatedItems(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub PostActionSearchForm_InsertComponent(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)

    End Sub
    Public Sub updateFileName(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        Try
            ' The utilities object is used only for GetExtension, to read the extension of the
            ' current model name.
            Dim cXPlmUtilities As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilitiesClass

            ' xplmApp is set by initApplication, so this line fails if the engine was never
            ' initialised. LocalWorkDir is the fallback folder used when the model has no path of
            ' its own.
            Dim workDir As String = xplmApp.GetProperty("LocalWorkDir")

            Dim modelFullname As String = ""
            Dim newFilename As String = ""
            Dim PartNumber As String = ""

            ' Only Nothing is rejected. An empty LocalWorkDir passes this check, and Path.Combine
            ' would then return the bare file name with no folder.
            If (workDir Is Nothing) Then
                Throw New System.Exception("Property ""LocalWorkDir"" not set!")
            End If

            ' The existence check keeps the read from running when the field is absent. In that
            ' case modelFullname stays "", and it is passed through as NewModelFullName unless the
            ' unique-name branch replaces it.
            If (Not pInput.ParameterList.FieldCollection.getItemByName("ModelFullName") Is Nothing) Then
                modelFullname = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            Dim objField1 As New CField
            Dim objField2 As New CField
            Dim objField3 As New CField

            ' These three fields are the results of this hook. NewModelFullName receives the full
            ' path, NewModelName the file name, and NewModelName2 the possibly shortened part
            ' number.
            objField1.Name = "NewModelFullName"
            objField2.Name = "NewModelName"
            objField3.Name = "NewModelName2"

            Dim extension As String

            ' The new fields go into pInput's list, not pOutput's. They are added before any
            ' values exist and are filled in only at the end, after the branch.
            pInput.ParameterList.FieldCollection.Add(objField1)
            pInput.ParameterList.FieldCollection.Add(objField2)
            pInput.ParameterList.FieldCollection.Add(objField3)

            ' Unique names are built only when the property exists and equals TRUE in any letter
            ' case. Otherwise the original ModelFullName is kept, and NewModelName and
            ' NewModelName2 get empty strings.
            Dim CUF = xplmApp.GetProperty("ProECreateUniqueFileNames")

            If Not CUF Is Nothing Then
                If CUF.ToUpper = "TRUE" Then

                    Dim modelFilePath As String = String.Empty

                    ' ModelFullName is read again here, inside the branch, and is then used both
                    ' for its extension and for its folder.
                    modelFullname = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                    extension = cXPlmUtilities.GetExtension(modelFullname).ToLower
                    PartNumber = pInput.ParameterList.FieldCollection.getItemByName2("item_number")
                    ' Long part numbers keep only their first 30 characters. A 34-character
                    ' item_number loses its last 4, and both the file name and NewModelName2 use
                    ' the shortened value.
                    If PartNumber.Length > 30 Then
                        PartNumber = PartNumber.Substring(0, 30)
                    End If
                    ' Example: item_number "ABC-100" with GetExtension returning "PRT" gives
                    ' "ABC-100.prt", because the extension was lower-cased above and the format
                    ' string supplies the dot.
                    newFilename = String.Format("{0}.{1}", PartNumber, extension)

                    ' The new file stays in the model's own folder when a model name is given. If
                    ' the name is empty or only whitespace, it goes to LocalWorkDir instead.
                    ' Example: "C:\work\old.prt" gives the folder "C:\work" and the new path
                    ' "C:\work\ABC-100.prt".
                    If (modelFullname.Trim.Length > 0) Then
                        modelFilePath = System.IO.Path.GetDirectoryName(modelFullname)
                    Else
                        modelFilePath = workDir
                    End If
                    modelFullname = System.IO.Path.Combine(modelFilePath, newFilename)

                End If
            End If
            ' These assignments sit after the branch so that all three fields receive a value on
            ' both paths. Without unique names, the values are "", "" and the unchanged
            ' ModelFullName.
            objField3.Value = PartNumber
            objField2.Value = newFilename
            objField1.Value = modelFullname
        Catch ex As System.Exception
            ' Any failure, including a missing LocalWorkDir, is rethrown to the caller. The fields
            ' added to pInput before the failure stay in the list without values.
            Throw
        End Try

    End Sub
    Public Sub DefineModelTypeOfDocument(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PlotDrawing(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PreAction_load(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PostAction_load(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub On_arasLoadFromClient(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PreAction_GetDocumentNumber(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PreAction_SaveDialogOK(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PostAction_SaveDialogOK(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PostAction_InitAgileConnector(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PreAction_updateProperties(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PostAction_updateProperties(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PreAction_updatePropertiesStructure(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PostAction_updatePropertiesStructure(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PreAction_updateTitleBox(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PostAction_updateTitleBox(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PreAction_findRelatedPart(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PostAction_findRelatedPart(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PreAction_ViewableCheckin(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub PostAction_ViewableCheckin(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub xCSH_PreSave(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub xCSH_PostSave(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    ''' <summary>
    ''' Update the existing Item in Aras Innovator
    ''' </summary>
    ''' <param name="pInput">CXPlmDocument containing the input Parameterlist</param>
    ''' <param name="pOutput">CXPlmDocument containing the output Parameterlist with the results from Aras Innovator</param>
    ''' <remarks></remarks>
    Public Sub PreAction_updateItem(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    ''' <summary>
    ''' Update the existing Item in Aras Innovator
    ''' </summary>
    ''' <param name="pInput">CXPlmDocument containing the input Parameterlist</param>
    ''' <param name="pOutput">CXPlmDocument containing the output Parameterlist with the results from Aras Innovator</param>
    ''' <remarks></remarks>
    Public Sub PostAction_updateItem(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub

    ''' <summary>
    ''' Pre action for checking out the files
    ''' </summary>
    ''' <param name="pInput">CXPlmDocument containing the input Parameterlist</param>
    ''' <param name="pOutput">CXPlmDocument containing the output Parameterlist with the results from Aras Innovator</param>
    ''' <remarks></remarks>
    Public Sub PreAction_checkoutFiles(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub

    ''' <summary>
    ''' Post Action for checking out the files
    ''' </summary>
    ''' <param name="pInput">CXPlmDocument containing the input Parameterlist</param>
    ''' <param name="pOutput">CXPlmDocument containing the output Parameterlist with the results from Aras Innovator</param>
    ''' <remarks></remarks>
    Public Sub PostAction_checkoutFiles(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub

    Public Sub CustomerSearch1(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub CustomerSearch2(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub CustomerSearch3(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub CustomerSearch4(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub
    Public Sub CustomerSearch5(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub

    ''' <summary>
    ''' Pre action the preview file (only during creating an item or a document)
    ''' </summary>
    ''' <param name="pInput">CXPlmDocument containing the input Parameterlist</param>
    ''' <param name="pOutput">CXPlmDocument containing the output Parameterlist</param>
    ''' <remarks></remarks>
    Public Sub PreAction_LoadPreview(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub

    ''' <summary>
    ''' Pre Action for Save
    ''' </summary>
    ''' <param name="pInput">CXPlmDocument containing the input Parameterlist</param>
    ''' <param name="pOutput">CXPlmDocument containing the output Parameterlist</param>
    ''' <remarks></remarks>
    Public Sub PreAction_Save(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub

    ''' <summary>
    ''' Pre Action checkin files;
    ''' </summary>
    ''' <param name="pInput">CXPlmDocument containing the input Parameterlist</param>
    ''' <param name="pOutput">CXPlmDocument containing the output Parameterlist with the results from Aras Innovator</param>
    Public Sub PreAction_checkinFiles(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub

    ''' <summary>
    ''' Post Action for checkin files;
    ''' </summary>
    ''' <param name="pInput">CXPlmDocument containing the input Parameterlist</param>
    ''' <param name="pOutput">CXPlmDocument containing the output Parameterlist with the results from Aras Innovator</param>
    ''' <remarks></remarks>
    Public Sub PostAction_checkinFiles(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
    End Sub


    Public Sub TestComLog(ByRef pInput As CalroTec.CXPlmDocument, ByRef pOutput As CalroTec.CXPlmDocument)
        ' The current method's name is taken at run time so that Enter logs "TestComLog" without a
        ' hard-coded string.
        Dim methodName As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Try
            ' The ?. operator keeps the first test from throwing when there is no logger. Because
            ' Or evaluates both sides, the Is Nothing test then makes the whole condition true.
            ' The box therefore appears when the logger is missing or its level is below InfoLevel
            ' (4).
            If MGlobal.xplmLogger?.LogLevel < MGlobal.xplmLogLevels.InfoLevel Or MGlobal.xplmLogger Is Nothing Then
                MsgBox("XPlmComlog is not Enabled")
            End If
            ' Every logger call uses ?., so with no logger the method still runs to the end and
            ' only logs nothing. Enter here is matched by Leave in the Finally block.
            MGlobal.xplmLogger?.Enter(MGlobal.xplmLoggerTag, MGlobal.xplmLogLevels.EnterLeaveLevel, methodName)
            MGlobal.xplmLogger?.WriteInfo(MGlobal.xplmLoggerTag, MGlobal.xplmLogLevels.InfoLevel, "Test log message from CSE")
            ' pInput's whole parameter list is written at DebugLevel (5), the most detailed level
            ' defined in xplmLogLevels.
            MGlobal.xplmLogger?.WriteParameterList(MGlobal.xplmLoggerTag, MGlobal.xplmLogLevels.DebugLevel, pInput.ParameterList, False)
        Catch ex As Exception
            ' The full exception text, including its stack trace, is logged at ErrorLevel before
            ' the same exception is rethrown.
            MGlobal.xplmLogger?.WriteError(MGlobal.xplmLoggerTag, MGlobal.xplmLogLevels.ErrorLevel, ex.ToString)
            Throw
        Finally
            ' Finally runs on both success and failure, so every Enter is paired with a Leave.
            MGlobal.xplmLogger?.Leave(MGlobal.xplmLoggerTag, MGlobal.xplmLogLevels.EnterLeaveLevel)
        End Try
    End Sub

End Class
