' Changes the PLM state of a CAD model, returning True when the request succeeds or when the model
' is reported as not eligible, and False on failure. The model is the first selected object, or
' the work part when nothing is selected. Its document is loaded and its collaboration status
' refreshed. It is then checked for PLM collaboration data and for a checked-out state. Two
' request parameter lists are then read from the transaction XML file, one nested as the child of
' the other, and sent to the PLM service. The response must carry a table in its first child.
Imports System.Windows.Forms
Imports SolmeTro
Imports CalroTec
Imports XPlmNXConnector

Module MState
    Public Function changeState() As Boolean
        ' The result starts as False, so the Catch path returns False after errorhandler runs.
        changeState = False
        Try
            MUtilities.logStart()
            Dim cadUtilities As CXPlmUtilities
            cadUtilities = New CXPlmUtilities
            Dim rootDocument As CXPlmDocument
            Dim toplevelDoc As CXPlmDocument
            Dim xmlFileDocument As IXPlmDocument
            Dim xmlFile As CXPlmDocument
            Dim requestXmlFile As CXPlmDocument
            Dim selectionTable As CTable
            Dim fullModelName As String = String.Empty
            Dim nxTraverseOptions As New CNXTraverseOptions
            ' The connection must succeed before xplmCAD and xplmPLM are used below.
            If Not MUtilities.connect(Nothing) Then Return False

            selectionTable = xplmCAD.GetSelectedObjects()
            If selectionTable Is Nothing OrElse selectionTable.FieldCollectionTable.Count < 1 Then
                ' fullModelName is still empty here, so an empty or missing selection always falls
                ' back to the work part.
                If fullModelName.Trim.Length = 0 Then fullModelName = xplmCAD.GetWorkPart
            Else
                ' Only the first selected object is used; the collection is indexed from 1.
                fullModelName = selectionTable.FieldCollectionTable.Item(1).getItemByName2("ModelFullName")
            End If

            rootDocument = xplmCAD.GetDocument(fullModelName, True, True, True)
            ' A missing document is reported through errorhandler by way of the Catch.
            If rootDocument Is Nothing Then Throw New ApplicationException(MUtilities.GetResourceText("0037", ""))

            If Not rootDocument Is Nothing Then
                ' The status is refreshed first, so the collaboration and checked-out tests below
                ' read current data.
                MUtilities.GetPlmKnownStatusForDocument(rootDocument) 'updated collaboration status in open document
                ' Without an XPlmCollaboration structure the model gets only an informational
                ' message, and the call still counts as handled (True).
                If rootDocument.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") Is Nothing Then
                    Dim msg As String = String.Format(MUtilities.GetResourceText("0040", "PDMP"), rootDocument.ParameterList.FieldCollection.getItemByName2("ModelName"))
                    MUtilities.ShowMessageBox(msg, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, DialogResult.OK)
                    MUtilities.log(LogLevel.Trace, msg)
                    Return True
                End If
                ' A checked-out model is likewise left unchanged and reported, returning True.
                If MUtilities.isCheckedOut(rootDocument) Then
                    Dim msg As String = String.Format(MUtilities.GetResourceText("0082", "PDMP"), rootDocument.ParameterList.FieldCollection.getItemByName2("ModelName"))
                    MUtilities.ShowMessageBox(msg, "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, DialogResult.OK)
                    MUtilities.log(LogLevel.Trace, msg)
                    Return True
                End If


                'we now need to gather information for the request
                ' xml file document
                requestXmlFile = New CXPlmDocument
                requestXmlFile.ParameterList = New CParameterList
                requestXmlFile.ParameterList.FieldCollection = New CFieldCollection

                'add the appropriate fields

                requestXmlFile.ParameterList.FieldCollection.AddField("ModelFullName", rootDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName"))

                xmlFileDocument = New CXPlmDocument
                xmlFileDocument.ParameterList = New CParameterList

                ' The parent window handle is given to the outer "changeStates" request.
                xmlFileDocument.ParameterList.FieldCollection.AddField("ParentWindowHandle", Convert.ToString(MGlobal.ParentWindowHandle))

                xmlFile = New CXPlmDocument
                ' load the 1st request xml file
                xmlFile.ParameterList = cadUtilities.GetXmlParameterList(MGlobal.transactionXmlFile, "changeStates", xmlFileDocument)
                ' A missing template section aborts with False and no message.
                If xmlFile.ParameterList Is Nothing Then Return False

                toplevelDoc = New CXPlmDocument
                'get the 2nd request xml file
                toplevelDoc.ParameterList = cadUtilities.GetXmlParameterList(MGlobal.transactionXmlFile, "changeState", requestXmlFile)
                If toplevelDoc.ParameterList Is Nothing Then Return False

                xmlFile.Children = New CXPlmDocumentCollection
                'get the first request parameters
                xmlFile.Children.Add(toplevelDoc)
                'call method in web service class

                requestXmlFile = xplmPLM.InvokeMethod(xmlFile)
                xmlFile = Nothing
                ' Each OrElse test runs only when the one before it found no Nothing, so the
                ' response is accepted only if its first child carries at least one table.
                If requestXmlFile Is Nothing OrElse requestXmlFile.Children Is Nothing OrElse requestXmlFile.Children.Item(1) Is Nothing OrElse requestXmlFile.Children.Item(1).ParameterList Is Nothing OrElse requestXmlFile.Children.Item(1).ParameterList.TableCollection Is Nothing OrElse requestXmlFile.Children.Item(1).ParameterList.TableCollection.Count = 0 Then 'write an error message to user that no nodes where found in input table for processing
                    MUtilities.ShowMessageBox(MUtilities.GetResourceText("0037", ""), MUtilities.GetResourceText("0034", ""), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            MUtilities.errorhandler(ex)
        Finally
            ' Runs on every return and on exceptions, pairing the logStart call.
            MUtilities.logEnd()
        End Try
    End Function

End Module
