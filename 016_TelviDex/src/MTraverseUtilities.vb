' Wraps calls on the sde connector that walk a model or drawing, and turns the returned document
' trees into flat document collections. Most functions fill a CTraverseOptions (Properties,
' Components, Level), make one traverse call, and write timing from a Stopwatch only when
' doPerformanceMeasurement is set. checkItems flattens a tree depth-first and drops repeated
' lower-cased ModelFullName values, using a multimap as the record of what it has seen.
' getObjectList2 builds light documents straight from child file names, without any traversal.
' Functions wrapped in Try return Nothing on any exception; checkItems instead calls errorhandler
' and returns False.
Imports CalroTec
Imports SolmeTro
Imports XPlmSolidDesignerConnector
Imports XPlmComLog

Module MTraverseUtilities
    ''' <summary>
    ''' Traverses with Level 0 and flattens the tree through checkItems. If checkItems fails, the
    ''' function returns Nothing instead of a partial collection, and the performance output is
    ''' skipped.
    ''' </summary>
    Public Function TraverseDrawingAndModel(ByVal pDocument As Object, ByVal withProperties As Boolean, ByVal workDir As String) As CalroTec.CXPlmDocumentCollection
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
        Dim sw As Stopwatch = Nothing
        If doPerformanceMeasurement Then
            sw = Stopwatch.StartNew
        End If

        Dim tOptions As CTraverseOptions = New CTraverseOptions
        tOptions.Properties = withProperties
        tOptions.Components = True
        tOptions.Level = 0

        log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling TraverseModelForDrawing")
        Dim xd As IXPlmDocument = sde.TraverseModelForDrawing(pDocument, workDir, tOptions)

        Dim docCollection As CXPlmDocumentCollection = New CXPlmDocumentCollection
        Dim multiMapDocumentCollection As CXPlmMultiMapDocumentCollection = New CXPlmMultiMapDocumentCollection
        ' checkItems returns False only after an exception somewhere in the recursion. The
        ' collection may already hold some documents by then, so it is discarded whole.
        If checkItems(xd, docCollection, multiMapDocumentCollection) = False Then
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
            Return Nothing
        End If
        ' The multimap is needed only while flattening, as the set of names already seen, and is
        ' not returned.
        multiMapDocumentCollection = Nothing

        If doPerformanceMeasurement Then
            doPerformanceOutput(sw, "TraverseModelForDrawing", "Execute SD call")
        End If

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        Return docCollection
    End Function

    ''' <summary>
    ''' Passes Nothing as the document and Level 1. The resulting tree is returned as it is, without
    ''' flattening or a Nothing check.
    ''' </summary>
    Public Function TraverseDrawingOnly(ByVal withProperties As Boolean, ByVal workDir As String) As CalroTec.IXPlmDocument
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
        Dim sw As Stopwatch = Nothing
        If doPerformanceMeasurement Then
            sw = Stopwatch.StartNew
        End If

        Dim tOptions As CTraverseOptions = New CTraverseOptions
        tOptions.Properties = withProperties
        tOptions.Components = True
        tOptions.Level = 1

        log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling TraverseModelForDrawing")
        Dim xd As IXPlmDocument = sde.TraverseModelForDrawing(Nothing, workDir, tOptions)

        If doPerformanceMeasurement Then
            doPerformanceOutput(sw, "TraverseModelForDrawing", "Execute SD call")
        End If

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        Return xd
    End Function

    ''' <summary>
    ''' Uses the same options as TraverseDrawingAndModel but calls TraverseModel. It returns the
    ''' tree root unflattened, so callers must walk Children themselves.
    ''' </summary>
    Public Function TraverseFullModel(ByVal pDocument As Object, ByVal withProperties As Boolean, ByVal workDir As String) As CalroTec.IXPlmDocument
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
        Dim sw As Stopwatch = Nothing
        If doPerformanceMeasurement Then
            sw = Stopwatch.StartNew
        End If

        Dim tOptions As CTraverseOptions = New CTraverseOptions
        tOptions.Properties = withProperties
        tOptions.Components = True
        tOptions.Level = 0

        log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling TraverseModel")
        Dim xd As IXPlmDocument = sde.TraverseModel(pDocument, workDir, tOptions)

        If doPerformanceMeasurement Then
            doPerformanceOutput(sw, "TraverseModel", "Execute SD call")
        End If

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        Return xd
    End Function

    ''' <summary>
    ''' The Finally block runs logEnd on every exit, including the early Returns for an empty path,
    ''' a Nothing traversal result or a failed checkItems.
    ''' </summary>
    Public Function TraverseFullModel2(ByVal parcelPath As String, ByVal withProperties As Boolean, ByVal workDir As String) As CalroTec.CXPlmDocumentCollection
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
            ' Returns before the Stopwatch starts, so an empty or null path produces no timing
            ' output.
            If String.IsNullOrEmpty(parcelPath) Then
                Return Nothing
            End If

            Dim sw As Stopwatch = Nothing
            If doPerformanceMeasurement Then
                sw = Stopwatch.StartNew
            End If

            Dim docCollection As CXPlmDocumentCollection = New CXPlmDocumentCollection

            Dim tOptions As CTraverseOptions = New CTraverseOptions
            tOptions.Properties = withProperties
            tOptions.Components = True
            tOptions.Level = 0

            log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling TraverseModel2")
            Dim xd As CXPlmDocument = sde.TraverseModel2(parcelPath, workDir, tOptions)
            If xd Is Nothing Then
                Return Nothing
            End If

            Dim multiMapDocumentCollection As CXPlmMultiMapDocumentCollection = New CXPlmMultiMapDocumentCollection
            If checkItems(xd, docCollection, multiMapDocumentCollection) = False Then
                Return Nothing
            End If
            multiMapDocumentCollection = Nothing

            If doPerformanceMeasurement Then
                doPerformanceOutput(sw, "TraverseModel2", "Execute SD call")
            End If

            Return docCollection

        Catch ex As Exception
            Return Nothing

        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        End Try
    End Function

    ''' <summary>
    ''' Recursive mode flattens a full Level 0 traversal, and inclProperties controls whether
    ''' properties are read. Non-recursive mode returns a collection holding exactly one document.
    ''' In both modes, Nothing means a null dispatch, a Nothing traversal, a checkItems failure or
    ''' an exception.
    ''' </summary>
    Public Function getSelectedDocuments2(ByVal disp As Object, ByVal pRecursive As Boolean, ByVal workDir As String, ByVal inclProperties As Boolean) As CalroTec.CXPlmDocumentCollection
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
            If disp Is Nothing Then
                Return Nothing
            End If

            Dim sdCallName As String = ""
            Dim sw As Stopwatch = Nothing
            If doPerformanceMeasurement Then
                sw = Stopwatch.StartNew
            End If

            Dim documents As CXPlmDocumentCollection = New CXPlmDocumentCollection

            If pRecursive Then
                Dim xd As CXPlmDocument

                sdCallName = "TraverseModel"

                Dim tOptions As CTraverseOptions = New CTraverseOptions
                tOptions.Level = 0
                tOptions.Components = True
                tOptions.Properties = inclProperties
                log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling TraverseModel")
                xd = sde.TraverseModel(disp, workDir, tOptions)

                If xd Is Nothing Then
                    Return Nothing
                End If

                Dim multiMapDocumentCollection As CXPlmMultiMapDocumentCollection = New CXPlmMultiMapDocumentCollection
                If checkItems(xd, documents, multiMapDocumentCollection) = False Then
                    Return Nothing
                End If
                multiMapDocumentCollection = Nothing
            Else
                sdCallName = "CreateDocument"

                log(System.Reflection.MethodBase.GetCurrentMethod, 5, "SD: calling CreateDocument")
                Dim xd As IXPlmDocument = sde.CreateDocument(disp, 1, Nothing)

                ' getSelectedDocumentDoer always requests properties with Level 1, so
                ' inclProperties has no effect in this branch.
                xd = getSelectedDocumentDoer(disp, workDir) ' xd can possibly be nothing
                If xd Is Nothing Then
                    Return Nothing
                End If

                documents.Add(xd)
            End If

            If doPerformanceMeasurement Then
                doPerformanceOutput(sw, sdCallName, "Execute SD call")
            End If
            Return documents

        Catch ex As Exception
            Return Nothing

        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        End Try
    End Function

    ''' <summary>
    ''' Reads the selected object and the recursive flag by field name from the parameter list. Any
    ''' exception during the lookup, such as a missing field, ends in the Catch and returns Nothing.
    ''' </summary>
    Public Function getSelectedDocuments(ByVal iInput As CalroTec.CParameterList, ByVal workDir As String, ByVal inclProperties As Boolean) As CalroTec.CXPlmDocumentCollection
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
            If iInput Is Nothing Then
                Return Nothing
            End If

            Dim disp As Object
            disp = iInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value
            If disp Is Nothing Then
                Return Nothing
            End If

            ' The flag arrives as a string value and is converted by GetBoolFromStringVal before
            ' it selects the branch in getSelectedDocuments2.
            Dim pRecursive As Boolean = GetBoolFromStringVal(iInput.FieldCollection.getItemByName2("OptionRecursive"))

            Return getSelectedDocuments2(disp, pRecursive, workDir, inclProperties)

        Catch ex As Exception
            Return Nothing

        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        End Try
    End Function

    ''' <summary>
    ''' Has no null check and no Try, so a null iInput or a missing field raises an exception in the
    ''' caller instead of returning Nothing.
    ''' </summary>
    Public Function getSelectedDocument(iInput As CParameterList, workDir As String) As IXPlmDocument
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
        Dim result As IXPlmDocument = getSelectedDocumentDoer(iInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value, workDir)
        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        Return result
    End Function

    ''' <summary>
    ''' Shared single-object traversal: properties and components are on, Level is 1, and the result
    ''' may be Nothing.
    ''' </summary>
    Private Function getSelectedDocumentDoer(ByVal disp As Object, workDir As String) As IXPlmDocument
        logStart(System.Reflection.MethodBase.GetCurrentMethod, 6)

        Dim tOptions As CTraverseOptions = New CTraverseOptions
        tOptions.Properties = True
        tOptions.Components = True
        tOptions.Level = 1
        log(System.Reflection.MethodBase.GetCurrentMethod, 6, "SD: calling TraverseModel")
        Dim xd As IXPlmDocument = sde.TraverseModel(disp, workDir, tOptions)

        logEnd(System.Reflection.MethodBase.GetCurrentMethod, 6)
        Return xd
    End Function

    ''' <summary>
    ''' The Stopwatch starts before logStart here, so the measured time includes the parameter
    ''' lookups. Recursive mode avoids a traversal by listing child file names through
    ''' getObjectList2. Non-recursive mode delegates to getSelectedDocuments2 without properties.
    ''' </summary>
    Public Function getObjectList(iInput As CParameterList, workDir As String) As IXPlmDocumentCollection
        Try
            Dim sw As Stopwatch = Nothing
            If doPerformanceMeasurement Then
                sw = Stopwatch.StartNew
            End If

            logStart(System.Reflection.MethodBase.GetCurrentMethod, 5)
            If iInput Is Nothing Then
                Return Nothing
            End If

            Dim disp As Object
            disp = iInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value
            If disp Is Nothing Then
                Return Nothing
            End If

            Dim pRecursive As Boolean = GetBoolFromStringVal(iInput.FieldCollection.getItemByName2("OptionRecursive"))
            Dim documents As IXPlmDocumentCollection = Nothing
            If pRecursive Then
                ' sde.GetName turns the dispatch object into the path string that getObjectList2
                ' expects.
                documents = getObjectList2(sde.GetName(disp, Nothing), workDir)
            Else
                documents = getSelectedDocuments2(disp, False, workDir, False)
            End If

            If doPerformanceMeasurement Then
                doPerformanceOutput(sw, "getObjectList", "Execute SD call")
            End If
            Return documents

        Catch ex As Exception
            Return Nothing

        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 5)
        End Try
    End Function

    ''' <summary>
    ''' Builds one document per distinct non-empty child value and fills only four parameters. For
    ''' example, with workDir C:\w, a field named /top/sub with value gear.mi gives ModelFullName
    ''' C:\w\gear.mi and ParcelPath /top/sub. If utilities.GetExtension returns a value that
    ''' upper-cases to MI, the ModelType is DRAWING; any other extension gives Model3D.
    ''' </summary>
    Public Function getObjectList2(ByVal parcelPath As String, ByVal workDir As String) As IXPlmDocumentCollection
        Dim fc As IFieldCollection = sde.GetAllChildrenName(parcelPath)
        ' Returns Nothing when the connector gives no field collection. getObjectListWithDrawing
        ' depends on this to skip such objects.
        If fc Is Nothing Then
            Return Nothing
        End If

        Dim documents As IXPlmDocumentCollection = New CXPlmDocumentCollection
        Dim hs As Generic.HashSet(Of String) = New Generic.HashSet(Of String)

        For Each f As IField In fc
            Dim val As String = f.StringValue
            Dim propName As String = f.Name
            ' Fields with an empty or null value are skipped entirely.
            If String.IsNullOrEmpty(val) Then
            Else
                ' The HashSet uses the default case-sensitive comparer, so a.mi and A.mi both
                ' produce documents. Only the first field with a given value is kept, together
                ' with its ParcelPath.
                If hs.Contains(val) = False Then
                    hs.Add(val)

                    ' val muss eine Dateiname sein
                    Dim modelFullName As String = IO.Path.Combine(workDir, val)
                    Dim modelName2 As String = utilities.RemoveExtension(val)

                    Dim ext As String = utilities.GetExtension(val)
                    Dim modelType As String = "Model3D"
                    If (Not String.IsNullOrEmpty(ext)) Then
                        If ("MI").Equals(ext.ToUpper) Then
                            modelType = "DRAWING"
                        End If
                    End If

                    Dim xpl As IParameterList = New CParameterList
                    xpl.FieldCollection.AddField("ModelFullName", modelFullName)
                    xpl.FieldCollection.AddField("ModelName2", modelName2)
                    xpl.FieldCollection.AddField("ParcelPath", propName)
                    xpl.FieldCollection.AddField("ModelType", modelType)

                    Dim xd As IXPlmDocument = New CXPlmDocument
                    xd.ParameterList = xpl
                    documents.Add(xd)
                End If
            End If
        Next

        Return documents
    End Function

    ''' <summary>
    ''' The drawing document from TraverseDrawingOnly always comes first, followed by the children
    ''' of each object in fc in field order. Duplicates are removed only within each getObjectList2
    ''' call, so a file reached from two objects appears twice.
    ''' </summary>
    Public Function getObjectListWithDrawing(fc As IFieldCollection, workDir As String) As IXPlmDocumentCollection
        Dim docCollection As IXPlmDocumentCollection = New CXPlmDocumentCollection

        ' Das Zeichnungs-Dokument adden.
        Dim drawingDocument As IXPlmDocument = TraverseDrawingOnly(False, workDir)
        docCollection.Add(drawingDocument)

        If Not fc Is Nothing AndAlso fc.Count > 0 Then
            '' in diesem Array sind schon die DRAWING sichtbaren Objekte
            For Each normalField As IField In fc
                ' Each field value is resolved to its name, which getObjectList2 uses as the
                ' parcel path.
                Dim pobj As String = sde.GetName(normalField.Value, Nothing)
                ' An object whose children cannot be listed adds nothing.
                Dim children As IXPlmDocumentCollection = getObjectList2(pobj, workDir)
                If children Is Nothing Then Continue For
                For Each ch As IXPlmDocument In children
                    docCollection.Add(ch)
                Next
            Next
        End If

        Return docCollection
    End Function

    ''' <summary>
    ''' Pre-order recursion: the document is handled before its children. Example: root A has
    ''' children B and a. A and B are added; a has the same lower-cased name as A, so it is not
    ''' added. a is still recorded in the multimap and its children are still visited.
    ''' </summary>
    Public Function checkItems(ByRef iDoc As CXPlmDocument, ByRef iDocumentCollection As CXPlmDocumentCollection, ByRef iMultiMapCollection As CXPlmMultiMapDocumentCollection) As Boolean
        Dim ret As Boolean = False
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod, 7)
            Dim children As IXPlmDocumentCollection

            ' Lower-casing makes the duplicate check case-insensitive, unlike the HashSet in
            ' getObjectList2.
            Dim mmFullName As String = iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower
            ' check if doc already exists
            Dim xd As IXPlmDocument = iMultiMapCollection.Find(mmFullName)
            If xd Is Nothing Then
                iDocumentCollection.Add(iDoc)
            End If
            ' Every occurrence is added to the multimap, including duplicates. Only the document
            ' collection stays unique.
            iMultiMapCollection.Add(mmFullName, iDoc)

            children = iDoc.Children
            If (Not children Is Nothing) Then
                ' A child that is not a CXPlmDocument makes the loop cast throw, which is caught
                ' below and returns False.
                For Each xplDocument As CXPlmDocument In children
                    If checkItems(xplDocument, iDocumentCollection, iMultiMapCollection) = False Then
                        ' A failing child stops the walk at once. Documents already added stay in
                        ' iDocumentCollection, and the Finally still logs the end.
                        Return False
                    End If
                Next
            End If
            ret = True

        Catch ex As Exception
            ' After errorhandler runs, ret is still False, and this result makes every caller
            ' above discard the whole collection.
            errorhandler(ex)

        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod, 7)
        End Try

        Return ret
    End Function

End Module
