' Sends structure and computed-BOM requests to the PDM connector and returns its reply document.
' Each function loads an envelope parameter list from transactionFile and adds one child document
' built from a second transaction entry, which takes its values from model data. It then passes
' the envelope to pdmpConnectorInvoke. If any parameter list fails to load, the function returns
' Nothing, and exceptions go to errorhandler.
Imports CalroTec
Imports XPlmSolidDesignerConnector
Imports SolmeTro
Imports XPlmComDialogs

Module MBom
    ''' <summary>
    ''' Returns the complete tree
    ''' </summary>
    ''' <param name="modelFullName">ModelFullName</param>
    ''' <returns>Filled PXpml Object Structure</returns>
    Public Function getTree(modelFullName As String, level As Integer) As IXPlmDocument
        Try

            ' Logging runs at level 3 and is closed in Finally, so logEnd runs even on the early
            ' Return paths.
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

            ' An empty or missing name stops before any connector work is done.
            If String.IsNullOrEmpty(modelFullName) Then
                Return Nothing
            End If

            Dim pinput As IXPlmDocument
            pinput = New CalroTec.CXPlmDocumentClass
            ' The envelope comes from the "getStructures" entry with no input document, so it
            ' carries only that entry's own parameters.
            pinput.ParameterList = utilities.GetXmlParameterList(transactionFile, "getStructures", Nothing)
            If pinput.ParameterList Is Nothing Then
                Return Nothing
            End If

            ' Level is added as text after the lookup, so a level of 2 becomes the field value "2"
            ' alongside the loaded fields.
            pinput.ParameterList.FieldCollection.AddField("Level", level.ToString)


            ' pdoc carries only the model name and is the source from which the "getStructure"
            ' entry fills its values.
            Dim pdoc As IXPlmDocument
            pdoc = New CXPlmDocumentClass
            pdoc.ParameterList = New CParameterList
            pdoc.ParameterList.FieldCollection = New CFieldCollection
            pdoc.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)

            Dim pAssmInfoDoc As IXPlmDocument
            pAssmInfoDoc = New CXPlmDocumentClass
            pAssmInfoDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "getStructure", pdoc)
            If pAssmInfoDoc.ParameterList Is Nothing Then
                Return Nothing
            End If

            ' The loaded envelope may have no child collection, so one is created before the model
            ' request is attached.
            If pinput.Children Is Nothing Then
                pinput.Children = New CXPlmDocumentCollectionClass
            End If

            pinput.Children.Add(pAssmInfoDoc)
            ' The result is set only here, so an exception caught below leaves the function
            ' returning Nothing.
            getTree = pdmpConnectorInvoke(pinput)
            pinput = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 3)
        End Try
    End Function

    ''' <summary>
    ''' Returns the computed BOM of the first selected model
    ''' </summary>
    ''' <param name="docColl"> Collection of Selected Models </param>
    ''' <returns>Filled PXpml Object Structure</returns>
    Public Function getComputedBOM(docColl As IXPlmDocumentCollection) As IXPlmDocument
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 3)

            Dim pinput As IXPlmDocument
            pinput = New CXPlmDocumentClass
            pinput.ParameterList = utilities.GetXmlParameterList(transactionFile, "getComputedBoms", Nothing)
            If pinput.ParameterList Is Nothing Then
                Return Nothing
            End If

            Dim pAssmInfoDoc As IXPlmDocument


            ' Only the first selected document is used, since the collection is indexed from 1. A
            ' docColl of Nothing throws here and ends in errorhandler.
            pAssmInfoDoc = docColl.Item(1)

            Dim pAssmInfoDoc2 As IXPlmDocument
            pAssmInfoDoc2 = New CXPlmDocumentClass
            ' Unlike getTree, the selected document itself feeds the "getComputedBom" entry
            ' instead of a document built from a name.
            pAssmInfoDoc2.ParameterList = utilities.GetXmlParameterList(transactionFile, "getComputedBom", pAssmInfoDoc)
            If pAssmInfoDoc2.ParameterList Is Nothing Then
                Return Nothing
            End If

            If pinput.Children Is Nothing Then
                pinput.Children = New CXPlmDocumentCollectionClass
            End If

            pinput.Children.Add(pAssmInfoDoc2)
            getComputedBOM = pdmpConnectorInvoke(pinput)
            pinput = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 3)
        End Try
    End Function


End Module
