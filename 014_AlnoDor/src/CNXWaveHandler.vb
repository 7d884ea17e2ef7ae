' Finds the parts a model links to through WAVE interpart data or a family template. It runs the
' NX ug_inspect tool with -extref and reads its report line by line. readWaveReferences starts the
' tool and passes its standard output to extractExternalReferencesWaves, which keeps its parse
' state in an MReferences object and calls checkFilename on every line inside the partition block.
' Once both a filename and a path are pending, checkFilename resolves the file and fillFC appends
' one row to the caller's table. Each method uses On Error GoTo, so errors are logged through
' errorhandler and the method returns instead of throwing.
Imports CalroTec
Imports System.Collections
Imports AlnoDor.MUtilities
Imports AlnoDor.MGlobal

Public Class CNXWaveHandler

    ''' <summary>
    ''' Returns False when an error is raised here, for example when starting the tool. Errors
    ''' during parsing are handled inside extractExternalReferencesWaves, so this method still
    ''' returns True and keeps any rows added before the error.
    ''' </summary>
    Function readWaveReferences(ByRef ModelFullName As String, ByRef table As CFieldCollectionTable) As Boolean

        If isDebugMode Then
            WriteDebugLog("--> " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        On Error GoTo errorHandler

        Dim ugProcess As Process

        Dim flag As Boolean = False

        Dim ugCommand As String, ugArguments As String
        Dim ugPath As String = System.Environment.GetEnvironmentVariable("UGII_ROOT_DIR")

        ugCommand = ugPath & "ug_inspect.exe"
        If Not ugPath.EndsWith("\") Then
            ugCommand = ugPath & "\ug_inspect.exe"
        End If

        ' The quotes keep a model path that contains spaces as one argument for the tool.
        ugArguments = " -extref """ & ModelFullName & """"

        If isDebugMode Then
            WriteDebugLog("ugCommand: " & ugCommand & " " & ugArguments)
        End If

        ugProcess = New Process
        With ugProcess.StartInfo
            .FileName = ugCommand
            .Arguments = ugArguments
            ' Shell execution must be off for .NET to allow the stream redirection below.
            .UseShellExecute = False
            .CreateNoWindow = True

            .RedirectStandardOutput = True
            .RedirectStandardError = True
            .RedirectStandardInput = True
        End With

        ugProcess.Start()
        ' The warnings on stderr are read and dropped, so a full pipe cannot stop the tool.
        ugProcess.BeginErrorReadLine()


        ' Standard output is read on this thread until the stream ends or the partition end marker
        ' is found, while stderr is drained in the background.
        extractExternalReferencesWaves(ModelFullName, table, ugProcess.StandardOutput)

        flag = True

        If isDebugMode Then
            WriteDebugLog("<-- " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If

        Return flag

errorHandler:
        errorhandler()

        Return flag

    End Function

    Private Sub extractExternalReferencesWaves(ByRef ModelFullName As String, ByRef fct As CFieldCollectionTable, ByRef output As IO.StreamReader)
        If isDebugMode Then
            WriteDebugLog("--> " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        On Error GoTo errorHandler

        Dim references As New MReferences
        Dim searchpartition As Boolean
        Dim line As String
        Dim lineArray() As String

        references.hasWaveData = False

        references.isFamily = False

        references.extRefFilename = ""
        references.extRefPath = ""

        references.fct = fct

        references.ModelName = Utilities.GetNameByPath(ModelFullName)
        references.ModelName2 = Utilities.RemoveExtension(references.ModelName)

        references.externalReferencesList = New System.Collections.Hashtable

        'create list of already processed models with same name, but other paths
        Dim fc As CFieldCollection
        Dim extModelName As String
        Dim extModelFullName As String

        ' Each file name already in the table is seeded in lower case, so a reference whose name
        ' matches an existing row is skipped even when its path differs. The first path seen for a
        ' name is kept.
        For Each fc In references.fct

            extModelFullName = fc.getItemByName2("ModelFullName")
            extModelName = Utilities.GetNameByPath(extModelFullName)

            If Not references.externalReferencesList.ContainsKey((extModelName.ToLower)) Then
                references.externalReferencesList.Add(extModelName.ToLower, extModelFullName)
            End If

        Next

        line = output.ReadLine

        searchpartition = False
        Dim finish As Boolean = False
        While Not line Is Nothing And Not finish

            If searchpartition Then

                ' Any later "Partition ID:" line closes the block. The start line itself never
                ' reaches this test, because searchpartition is only set further down in the same
                ' pass.
                If line.Contains("Partition ID:") Then
                    If isDebugMode Then
                        WriteDebugLog("Partition ID:  ... finish" & line)
                    End If

                    finish = True

                Else

                    If line.Contains("Filename") Then
                        lineArray = line.Split(CChar(":"))
                        ' The line must have exactly one colon with text after it. For example,
                        ' "Filename: sub.prt" splits into "Filename" and " sub.prt", and the value
                        ' is trimmed to "sub.prt".
                        If lineArray.Length = 2 And lineArray(1) <> "" Then
                            If isDebugMode Then
                                WriteDebugLog("Filename" & line)
                            End If

                            references.extRefFilename = CStr(lineArray(1)).Trim
                        End If
                    ElseIf line.Contains("UserString") Then
                        lineArray = line.Split(CChar(":"))
                        ' The path is all after the first ":", with or without a drive letter.
                        If lineArray.Length > 1 And lineArray(1) <> "" Then
                            If isDebugMode Then
                                WriteDebugLog("UserString" & line)
                            End If

                            ' A drive letter adds another colon, so everything after the first
                            ' colon is taken. For example, "UserString: D:\parts" yields
                            ' "D:\parts".
                            references.extRefPath = line.Substring(line.IndexOf(":") + 1).Trim
                        End If
                    End If

                    ' Runs after every line in the block, but it only acts once both a filename
                    ' and a path are pending.
                    checkFilename(references, ModelFullName)

                End If
            End If

            ' The partition block is searched only for parts flagged with WAVE data or as a family
            ' template. The flags are set below, so a line that sets them takes effect from the
            ' next line on.
            If references.hasWaveData Or references.isFamily Then
                If line.Contains("Partition ID: 1") Then

                    If isDebugMode Then
                        WriteDebugLog("line: " & line)
                    End If

                    searchpartition = True
                End If
            End If

            If line.Contains("Part has WAVE data") Then
                references.hasWaveData = True
                If isDebugMode Then
                    WriteDebugLog("line: " & line)
                End If
            End If

            If line.Contains("is a family template") Then
                references.isFamily = True
                If isDebugMode Then
                    WriteDebugLog("line: " & line)
                End If
            End If

            line = output.ReadLine
        End While

        ' The reader is closed whether the loop stopped at the end marker or at the end of the
        ' stream.
        output.Close()

        If isDebugMode Then
            WriteDebugLog("<-- " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If

        Return

errorHandler:
        errorhandler()
    End Sub

    Private Function checkFilename(ByRef references As MReferences, ByVal fatherModelFullName As String) As Boolean
        If isDebugMode Then
            WriteDebugLog("--> " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        On Error GoTo errorHandler

        Dim flag As Boolean = False

        If references.extRefFilename <> "" And references.extRefPath <> "" Then

            ' The lower-case filename key stops a reference from being added twice in one run. It
            ' also matches the names seeded from the table.
            If Not references.externalReferencesList.ContainsKey(references.extRefFilename.ToLower) Then
                references.externalReferencesList.Add(references.extRefFilename.ToLower, references.extRefFilename)

                ' A filename containing the inspected model's own name without its extension is
                ' treated as the model itself. It gets no row, but its name stays recorded.
                If Not references.extRefFilename.ToLower.Contains(references.ModelName2.ToLower) Then

                    references.ModelFullName = System.IO.Path.Combine(references.extRefPath, references.extRefFilename)

                    ' If the reported location has no such file, the reference is assumed to sit
                    ' next to the parent model. For example, parent "D:\work\top.prt" with
                    ' "sub.prt" gives "D:\work\sub.prt".
                    If Not IO.File.Exists(references.ModelFullName) Then
                        'nächste Versuch, aber nur Verzeichnis angeben, Filename ohne Ext
                        Dim path As String = IO.Path.GetDirectoryName(fatherModelFullName)
                        references.extRefPath = path
                        references.ModelFullName = System.IO.Path.Combine(path, references.extRefFilename)
                    End If

                    If isDebugMode Then
                        WriteDebugLog("extRefFilename: " & references.extRefFilename & " extRefPath: " & references.extRefPath)
                    End If

                    fillFC(references)

                End If

            End If
            ' Both values are cleared whether or not a row was added, so the next
            ' Filename/UserString pair is matched on its own.
            references.extRefFilename = ""
            references.extRefPath = ""

        End If

        flag = True

        If isDebugMode Then
            WriteDebugLog("<-- " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        Return flag

errorHandler:
        errorhandler()
        Return flag

    End Function

    Private Function fillFC(ByRef references As MReferences) As Boolean
        If isDebugMode Then
            WriteDebugLog("--> " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        On Error GoTo errorHandler

        Dim flag As Boolean = False

        ' A missing file is only logged, and only when WAVE data is flagged. The row is added
        ' either way.
        If Not IO.File.Exists(references.ModelFullName) Then
            If references.hasWaveData Then
                If isDebugMode Then
                    WriteDebugLog("Interpart Data (WAVE-Link) not exists:  " & references.ModelFullName)
                End If
            End If
        End If

        'collect the real external references
        Dim fieldCollection As CFieldCollection
        fieldCollection = New CFieldCollectionClass
        Dim field As CField
        ' One CField is reused for all six fields. Each Add receives a clone, so later assignments
        ' do not change fields already added.
        field = New CFieldClass

        field.Name = "ModelFullName"
        field.Value = references.ModelFullName
        fieldCollection.Add(field.clone)

        field.Name = "ModelName"
        field.Value = Utilities.GetNameByPath(references.ModelFullName)
        fieldCollection.Add(field.clone)

        field.Name = "ComponentName"
        field.Value = (Utilities.RemoveExtension(Utilities.GetNameByPath(references.ModelFullName))).ToUpper
        fieldCollection.Add(field.clone)


        field.Name = "ModelIsLoaded"
        field.Value = "0"
        fieldCollection.Add(field.clone)

        field.Name = "ModelReference"
        ' fillFC is only reached after one of the flags is set, so this field gets a real value.
        ' When both are set, FAMILY overwrites WAVE.
        If references.hasWaveData Then
            field.Value = "WAVE"
        End If
        If references.isFamily Then
            field.Value = "FAMILY"
        End If
        fieldCollection.Add(field.clone)

        field.Name = "ModelQuantity"
        field.Value = "0"
        fieldCollection.Add(field.clone)
        'fieldCollection ist gefüllt

        references.fct.Add(fieldCollection)

        flag = True

        If isDebugMode Then
            WriteDebugLog("<-- " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If

errorHandler:
        errorhandler()
        Return flag

    End Function

End Class
