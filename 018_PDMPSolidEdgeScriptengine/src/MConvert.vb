Imports System.IO
Imports PDMPConnector
Imports XPlmConnector
Imports XPlmSolidEdgeConnector
Imports CalroTec

Friend Module MConvert


    ''' <summary>
    ''' Exports sourceFileName in targetFormat to a configured folder or beside the source. Returns
    ''' True only when the target file exists afterwards. Empty inputs return False, the Boolean
    ''' default.
    ''' </summary>
    Friend Function convert(sourceFileName As String, targetFormat As String) As Boolean
        ' function start convert 
        ' input: FilePath to the modelFile, targetFormat
        ' output: True or False
        Try
            If String.IsNullOrEmpty(sourceFileName) Or String.IsNullOrEmpty(targetFormat) Then
                log(10, "Empty input parameter")
                Exit Function
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 2)

            Dim boolConvert As Boolean = False
            Dim boolConvertVisible As Boolean = False

            Dim modelExtension As String = pUtilities.GetExtension(sourceFileName)
            Dim sourceFileNameWoE As String = IO.Path.GetFileNameWithoutExtension(sourceFileName)
            Dim targetDirectory As String = getTargetDirectory(sourceFileName, targetFormat)
            ' e.g. "C:\m\bracket.par" with "STP" gives "bracket.stp".
            Dim targetFileName As String = sourceFileNameWoE & "." & targetFormat.ToLower
            Dim targetFilePath As String = IO.Path.Combine(targetDirectory, targetFileName)

            log(10, "Target File = " & targetFilePath)

            If Not supportedFormat(modelExtension, targetFormat) Then
                log(1, "Error: unsupported format: " & targetFormat)
                Exit Function
            End If

            ' Only a model exported to PDF runs visible. Drafts and other formats pass False.
            If (stringEqualsIgnoreCase(modelExtension, "dft") = False) AndAlso stringEqualsIgnoreCase(targetFormat, "pdf") Then
                'pdf from a model (not a draft) is converted with a visible Solid Edge
                boolConvertVisible = True
            End If

            'Check exstisting Solid Edge processes
            Dim processId As Integer = getSolidEdgeProcId()
            ' Only one backup is kept: an earlier ".old" is deleted first, as File.Move throws
            ' when the destination exists.
            If File.Exists(targetFilePath) Then
                'if file allready exists, rename it for save options
                'SaveAs function of Solid Edge failes with error extension not supported
                Dim oldFileName As String = targetFilePath & ".old"
                If File.Exists(oldFileName) Then
                    File.Delete(oldFileName)
                End If
                File.Move(targetFilePath, oldFileName)
            End If

            DirectCast(xplmSolidEdge, ISolidEdge).SaveAs(sourceFileName, targetFilePath, boolConvertVisible)

            ' Quits only when processId was 0 before the export, so an instance the user already
            ' had open is left running.
            If GetBoolFromStringVal(xplmApp.GetProperty("ConvertExitSolidEdge")) Then
                'if a solidedge proc where shutdown, there was a new start for conversion, and can also be shutdown
                If processId = 0 Then xplmSolidEdge.Quit()
            End If

            ' The SaveAs call reports nothing here, so the file's existence decides the result.
            ' Any earlier file was moved aside, so one found now is new.
            If File.Exists(targetFilePath) Then
                boolConvert = True
            Else
                log(1, "Error: Target File = " & targetFileName & " not created")
            End If

            Return boolConvert

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Function
    ''' <summary>
    ''' Drafts accept the 2D list, every other extension the 3D list. Matching ignores case, e.g.
    ''' "STEP" passes for a part but not for a draft. An unlisted format returns False.
    ''' </summary>
    Private Function supportedFormat(modelExtension As String, targetFormat As String) As Boolean

        ' function check if TargetFormat is supported with modelextension
        ' input: modelExtension, targetformat
        ' output: true or false

        Dim retValue As Boolean = False

        logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)

        Try
            Dim draftFormat As String = "igs;iges;pdf;sev;dwg;dxf"
            Dim partFormat As String = "x_t;jt;sat;igs;iges;stp;step;pdf"
            If stringEqualsIgnoreCase(modelExtension, "dft") Then
                For Each str As String In draftFormat.Split(";")
                    If stringEqualsIgnoreCase(str, targetFormat) Then
                        retValue = True
                        Exit For
                    End If
                Next
            Else
                For Each str As String In partFormat.Split(";")
                    If stringEqualsIgnoreCase(str, targetFormat) Then
                        retValue = True
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(5)
        End Try
        Return retValue

    End Function
    Private Function getTargetDirectory(sourceFileName As String, targetFormat As String) As String
        ' function to compute the directory for the converted file
        ' input: path to modelfile, target format
        ' output: path to target directory
        Dim functionReturnValue As String = String.Empty

        logStart(System.Reflection.MethodBase.GetCurrentMethod, 10)

        Try
            Dim targetPath As String = String.Empty
            ' e.g. "stp" looks up "GetSaveAsParameter_STP", whose TargetPath field overrides the
            ' source folder.
            Dim transName As String = "GetSaveAsParameter_" & targetFormat.ToUpper
            If transactionExists(transName) Then
                targetPath = pUtilities.GetXmlParameterList(TransactionFile, transName, Nothing).FieldCollection.getItemByName2("TargetPath")
            Else
                log(10, "Transaction does not exist: " & transName)
            End If

            If String.IsNullOrEmpty(targetPath) Then
                targetPath = IO.Path.GetDirectoryName(sourceFileName)
            End If
            log(10, "Target Directory = " & targetPath)

            ' A folder that does not exist falls back to the user's temp path. After an exception
            ' the temp path is returned as well.
            If IO.Directory.Exists(targetPath) Then
                functionReturnValue = targetPath

            Else
                functionReturnValue = IO.Path.GetTempPath
            End If

        Catch ex As Exception
            log(10, ex)
            functionReturnValue = IO.Path.GetTempPath
        Finally
            logEnd(10)

        End Try
        Return functionReturnValue
    End Function
End Module
