' Converts a CAD file to an exchange or viewing format by loading it into the designer session,
' saving it through SaveAsViewFile2 and then sending a cleanup command to the session. convert
' takes the drawing path for an "MI" extension and the model path for any other extension, but
' only for target formats that the matching whitelist accepts. Both paths read the output
' directory from the GetDataConversionParameter transaction in transactionFile and build the
' output name with getTargetFile. They report success only when the save returns a non-empty
' string. PDF output also takes its format and options from a structure named after the current
' frame.
Imports System.IO
Imports CalroTec

Module MConvert

    Public Function convert(ByVal sourceFileName As String, ByVal targetFormat As String) As Boolean
        ' False stays the result for an empty extension, an unsupported extension and format pair,
        ' or an exception, which errorhandler handles instead of the caller.
        convert = False

        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)

            ' The extension of sourceFileName decides between drawing and model.
            Dim sourceExtension As String = utilities.GetExtension(sourceFileName)

            If Not String.IsNullOrEmpty(sourceExtension) Then
                ' The extension test ignores case, but format names must match exactly. For
                ' example, "part.mi" with "PDF" takes the drawing path. "part.mi" with "STEP"
                ' fails both tests and reaches the error branch, as does "assembly.xyz" with
                ' "PDF". A lower-case "pdf" is rejected for every extension.
                If ("MI".Equals(sourceExtension.ToUpper) AndAlso targetFormatSupportedForDrawing(targetFormat)) Then
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 3, "Converting drawing to " & targetFormat)
                    convert = convertDrawing(sourceFileName, targetFormat)
                ElseIf (Not "MI".Equals(sourceExtension.ToUpper) AndAlso targetFormatSupportedForModel(targetFormat)) Then
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 3, "Converting model to " & targetFormat)
                    convert = convertModel(sourceFileName, targetFormat)
                Else
                    log(System.Reflection.MethodBase.GetCurrentMethod(), 3, "Error: File with extension " & sourceExtension & " cannot be converted to " & targetFormat)
                End If
            End If
        Catch ex As System.Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        End Try
    End Function

    Private Function getTargetDirectory(ByVal conversionParams As IParameterList, ByVal targetFormat As String) As String
        getTargetDirectory = ""
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

        Try
            Dim paramStructure As IStructure = Nothing
            ' For PDF the structure key is "PDF_" plus the current frame name, so frame "A3" gives
            ' "PDF_A3", the same structure getPdfFormat reads. Other formats use their own name,
            ' such as "STEP".
            If "PDF".Equals(targetFormat) Then
                paramStructure = conversionParams.getStructure("PDF_" & sde.GetCurrFrameName)
            Else
                paramStructure = conversionParams.getStructure(targetFormat)
            End If
            getTargetDirectory = paramStructure.FieldCollection.getItemByName2("TargetDirectory")

        Catch ex As Exception
            ' A failed lookup is only logged here, and the empty result makes the caller log
            ' "Target Directory is not defined!" and return False.
            log(System.Reflection.MethodBase.GetCurrentMethod(), 10, ex)
        End Try

        If xplmComLogging?.Enabled Then
            log(System.Reflection.MethodBase.GetCurrentMethod(), 10, "Target Directory = " & getTargetDirectory)
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 10)
        End If
    End Function

    Public Function getCloseSolidDesigner() As Boolean
        ' True is the default and stays when the transaction is absent or reading the
        ' CloseSolidDesigner field throws.
        getCloseSolidDesigner = True
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

        If transactionExists("GetDataConversionParameter") Then
            Dim conversionParams As IParameterList =
             utilities.GetXmlParameterList(transactionFile, "GetDataConversionParameter", Nothing)
            Try
                getCloseSolidDesigner = GetBoolFromStringVal(conversionParams.FieldCollection.getItemByName2("CloseSolidDesigner"))
            Catch ex As Exception
                log(System.Reflection.MethodBase.GetCurrentMethod(), 10, ex)
            End Try
        End If

        logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 10)
    End Function

    Private Function targetFormatSupportedForDrawing(ByVal format As String) As Boolean
        ' These are exact, case-sensitive names, and convertDrawing later maps "PDF" to
        ' "VIEWABLE_PDF" before saving.
        Return "DXF".Equals(format) Or "MultiDXF".Equals(format) Or "PDF".Equals(format) Or "IGES_2D".Equals(format)
    End Function

    Private Function targetFormatSupportedForModel(ByVal format As String) As Boolean
        Return "STEP".Equals(format) Or "STEP4JT".Equals(format) Or "IGES".Equals(format) Or "EDRAWINGS3D".Equals(format)
    End Function

    Private Function convertDrawing(ByVal sourceFileName As String, ByVal targetFormat As String) As Boolean
        convertDrawing = False
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)

        ' The load warning is switched off only if the application property currently reads true,
        ' and it is set back to true after loading, so a false or empty setting is left untouched.
        Dim enableWarning As Boolean = False
        Dim curValue As String = app.GetProperty("SolidDesignerLoadDrawingEnableWarning")

        If Not String.IsNullOrEmpty(curValue) Then
            If GetBoolFromStringVal(curValue) Then
                enableWarning = True
            End If
        End If

        If enableWarning Then
            sde.SetSolidDesignerConnectorProperty("SolidDesignerLoadDrawingEnableWarning", "false")
        End If

        MLoad.loadDrawing(sourceFileName, LoadPostAction.None)

        If enableWarning = True Then
            sde.SetSolidDesignerConnectorProperty("SolidDesignerLoadDrawingEnableWarning", "true")
        End If

        Dim targetDirectory = ""
        ' conversionParams is kept after the directory lookup because the PDF branch reuses it for
        ' getPdfFormat.
        Dim conversionParams As IParameterList = Nothing
        If transactionExists("GetDataConversionParameter") Then
            conversionParams = utilities.GetXmlParameterList(transactionFile, "GetDataConversionParameter", Nothing)
            targetDirectory = getTargetDirectory(conversionParams, targetFormat)
        End If

        If String.IsNullOrEmpty(targetDirectory) Then
            log(System.Reflection.MethodBase.GetCurrentMethod(), 1, "Target Directory is not defined!")
            Exit Function
        End If

        Dim targetFileName = getTargetFile(sourceFileName, targetDirectory)
        Dim result As String = ""

        If "PDF".Equals(targetFormat) Then
            ' VIEWABLE_PDF is the format name passed to the designer, and pdfFormat goes in as the
            ' fourth argument, empty when no frame-specific value is found.
            targetFormat = "VIEWABLE_PDF"
            Dim pdfFormat As String = ""
            If Not (conversionParams Is Nothing) Then
                pdfFormat = getPdfFormat(conversionParams)
            End If
            result = sde.SaveAsViewFile2("", targetFileName, targetFormat, pdfFormat)
        Else
            result = sde.SaveAsViewFile2("", targetFileName, targetFormat, "")
        End If

        ' The am_drawing_delete command is sent whether or not the save returned a result.
        sde.SendCommand("(am_drawing_delete :dwg)")

        logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 5)

        ' Success is judged only by a non-empty string from SaveAsViewFile2, and the written file
        ' is not checked.
        If Not String.IsNullOrEmpty(result) Then
            convertDrawing = True
        End If

    End Function

    Private Function getPdfFormat(ByVal conversionParams As IParameterList) As String
        getPdfFormat = ""
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 10)

        Try
            ' For example, frame "A3" reads structure "PDF_A3" and takes the format from its field
            ' named "A3". A non-empty "Options" field is stored in the SolidDesigner_PDFOptions
            ' connector property before convertDrawing saves. An empty frame name returns "".
            Dim frameName As String = sde.GetCurrFrameName
            If Not String.IsNullOrEmpty(frameName) Then
                Dim paramStructure As IStructure = conversionParams.getStructure("PDF_" & frameName)
                getPdfFormat = paramStructure.FieldCollection.getItemByName2(frameName)
                ' When the format field is missing, the function exits here, so Options is not
                ' applied.
                If getPdfFormat Is Nothing Then
                    Exit Function
                End If
                Dim pdfOptionsStringList As String = paramStructure.FieldCollection.getItemByName2("Options")
                If Not String.IsNullOrEmpty(pdfOptionsStringList) Then
                    sde.SetSolidDesignerConnectorProperty("SolidDesigner_PDFOptions", pdfOptionsStringList)
                End If
            End If
        Catch ex As System.Exception
            log(System.Reflection.MethodBase.GetCurrentMethod(), 10, ex)
        End Try
        logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 10)
    End Function


    Private Function convertModel(ByVal sourceFileName As String, ByVal targetFormat As String) As Boolean
        convertModel = False
        logStart(System.Reflection.MethodBase.GetCurrentMethod(), 5)

        ' A Nothing root means the load failed, and the function returns False without saving.
        Dim root As Object = loadIntoSolidDesigner(sourceFileName, LoadMode.SimpleLoad, Nothing)

        If root Is Nothing Then
            If xplmComLogging?.Enabled Then
                log(System.Reflection.MethodBase.GetCurrentMethod(), 3, "Error: File " & sourceFileName & " cannot be loaded")
                logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 5)
            End If
            Exit Function
        End If

        Dim targetDirectory = ""
        If transactionExists("GetDataConversionParameter") Then
            Dim conversionParams As IParameterList =
                utilities.GetXmlParameterList(transactionFile, "GetDataConversionParameter", Nothing)
            targetDirectory = getTargetDirectory(conversionParams, targetFormat)
        End If

        If String.IsNullOrEmpty(targetDirectory) Then
            log(System.Reflection.MethodBase.GetCurrentMethod(), 1, "Target Directory is not defined!")
            Exit Function
        End If

        ' The name the designer gives the loaded root is the handle that tells SaveAsViewFile2
        ' which object to export.
        Dim objectHandle As String = sde.GetName(root, Nothing)
        Dim targetFileName = getTargetFile(sourceFileName, targetDirectory)

        Dim result As String = sde.SaveAsViewFile2(objectHandle, targetFileName, targetFormat, "")
        sde.SendCommand("(delete_3d :all_at_top) (undo :max_back 1)")

        logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 5)

        If Not String.IsNullOrEmpty(result) Then
            convertModel = True
        End If

    End Function

    ''' <summary>
    ''' An empty directory or "." keeps the source path, so the output is written over or next to
    ''' the source. Only doubled backslashes are replaced. For example, "C:\\out" becomes "C:/out",
    ''' and Path.Combine then gives "C:/out\part.stp". A single-backslash path is unchanged, and a
    ''' network share keeps its leading "\\".
    ''' </summary>
    Private Function getTargetFile(ByVal sourceFileName As String, ByVal targetDirectory As String) As String
        log(System.Reflection.MethodBase.GetCurrentMethod(), 1, "getTargetFile: " + sourceFileName + ", " + targetDirectory)

        getTargetFile = String.Empty
        If String.IsNullOrEmpty(targetDirectory) OrElse ".".Equals(targetDirectory) Then
            getTargetFile = sourceFileName
        Else
            Dim fileName = utilities.GetNameByPath(sourceFileName)
            ' TrimStart strips every leading backslash before two are put back, so "\\\srv\\out"
            ' becomes "\\srv/out".
            Dim share As Boolean = targetDirectory.StartsWith("\\")
            getTargetFile = Path.Combine(If(share, "\\" & targetDirectory.TrimStart("\"c).Replace("\\", "/"), targetDirectory.Replace("\\", "/")), fileName)
        End If
    End Function

End Module
