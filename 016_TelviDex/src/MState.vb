' Changes the state of one model through the PDM connector. The model comes either from a
' dispatched selection field or from the current model. The resolved full name is wrapped in a
' "changeState" child under a "changeStates" envelope from transactionFile and sent with
' pdmpConnectorInvoke. Most failure paths show a message from app.GetMessage and return False.
' True means the reply's first child held at least one table.
Imports CalroTec
Imports XPlmSolidDesignerConnector
Imports SolmeTro
Imports XPlmComDialogs

Module MState

    ''' <summary>
    ''' Changes states for any selected model (or current model)
    ''' </summary>
    Public Function changeState(pInput As CParameterList) As Boolean
        Try
            logStart(System.Reflection.MethodBase.GetCurrentMethod(), 2)
            ' The result starts as False, so Exit Function and a caught exception both return
            ' False.
            changeState = False
            Dim modelFullName As String

            'Get Selected Model (List is delivered if multiple models selected)
            If pInput.FieldCollection Is Nothing OrElse pInput.FieldCollection.getItemByName("ModelSelItemDispatch") Is Nothing Then

                'Use current model
                If isDrawingReservedInCurrentVault() Then
                    ' When the current model's drawing is reserved in the current vault, the user
                    ' is told and nothing is sent.
                    messageboxhandler(app.GetMessage("SDE0736"), app.GetMessage("SDE0734"), MsgBoxStyle.Information)
                    Return False
                End If
                ' Without a selection, the name is read from the :MODELFULLNAME attribute through
                ' sde.
                modelFullName = sde.GetAttribute("1", "XPLM", ":MODELFULLNAME")
            Else
                Dim val = pInput.FieldCollection.getItemByName("ModelSelItemDispatch").Value
                ' The field can exist yet hold no value; this returns False without a message.
                If val Is Nothing Then
                    Return False
                End If
                modelFullName = getModelFullNameFromAttribute(val)
            End If

            ' Both branches meet here, so an empty name from either one gets the same SDE0557
            ' message.
            If String.IsNullOrEmpty(modelFullName) Then
                messageboxhandler(app.GetMessage("SDE0557"), app.GetMessage("SDE0734"), MsgBoxStyle.Information)
                Return False
            End If

            Dim pModelDoc As IXPlmDocument
            pModelDoc = New CXPlmDocumentClass
            pModelDoc.ParameterList = New CParameterList
            pModelDoc.ParameterList.FieldCollection = New CFieldCollection
            ' pModelDoc carries only the model name and is the source for the "changeState" entry
            ' lookup.
            pModelDoc.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)

            Dim pinputcoll As IXPlmDocument
            pinputcoll = New CXPlmDocumentClass
            pinputcoll.ParameterList = utilities.GetXmlParameterList(transactionFile, "changeStates", Nothing)
            If pinputcoll.ParameterList Is Nothing Then
                Return False
            End If

            Dim pSearchDoc As IXPlmDocument
            pSearchDoc = New CXPlmDocumentClass
            pSearchDoc.ParameterList = utilities.GetXmlParameterList(transactionFile, "changeState", pModelDoc)
            If pSearchDoc.ParameterList Is Nothing Then
                Return False
            End If
            ' Children is replaced outright, so the request holds exactly the one change request.
            pinputcoll.Children = New CXPlmDocumentCollectionClass
            pinputcoll.Children.Add(pSearchDoc)

            Dim pResultDoc As IXPlmDocument
            pResultDoc = pdmpConnectorInvoke(pinputcoll)
            pinputcoll = Nothing

            ' OrElse short-circuits, so each deeper member is read only when its parent exists. An
            ' empty table collection in the first reply child counts as failure.
            If pResultDoc Is Nothing OrElse pResultDoc.Children Is Nothing _
                OrElse pResultDoc.Children(1) Is Nothing _
                OrElse pResultDoc.Children(1).ParameterList Is Nothing _
                OrElse pResultDoc.Children(1).ParameterList.TableCollection Is Nothing _
                OrElse pResultDoc.Children(1).ParameterList.TableCollection.Count = 0 Then
                messageboxhandler(app.GetMessage("SDE0737"), app.GetMessage("SDE0734"), MsgBoxStyle.Information)
                ' Exit Function leaves the False set at the start as the result.
                Exit Function
            End If

            changeState = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(System.Reflection.MethodBase.GetCurrentMethod(), 2)
        End Try
    End Function

End Module
