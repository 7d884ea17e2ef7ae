' Answers two configuration queries for the model named by the input's ModelFullName field.
' GetConfigurations and GetActiveConfiguration do the same thing: each loads the document through
' the Inventor connector and sets it as the only child of the output. Both return True whenever no
' exception occurs, including when the name is empty, the folder is ignored or no document is
' found. In those cases pOutput is left untouched.
Imports CalroTec
Imports XPlmInventorConnector

Module MConfiguration

    ''' <summary>
    ''' Returns all configurations of an assembly 
    ''' </summary>
    Function GetConfigurations(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        Try
            Dim strModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            If Not isFolderIgnored(strModelFullName) AndAlso Not String.IsNullOrEmpty(strModelFullName) Then

                Dim pInputDoc As IXPlmDocument = Nothing


                pInputDoc = inventorConnector.GetDocument2(strModelFullName)

                If Not pInputDoc Is Nothing Then

                    ' Children is replaced, not appended to, so any earlier children of pOutput
                    ' are discarded.
                    pOutput.Children = New CXPlmDocumentCollection
                    pOutput.Children.Add(pInputDoc)

                End If
            End If

            Return True

        Catch ex As System.Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns active configuration
    ''' </summary>
    Function GetActiveConfiguration(pInput As IXPlmDocument, pOutput As IXPlmDocument) As Boolean
        Try
            Dim strModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            If Not isFolderIgnored(strModelFullName) AndAlso Not String.IsNullOrEmpty(strModelFullName) Then

                Dim pInputDoc As IXPlmDocument = Nothing


                pInputDoc = inventorConnector.GetDocument2(strModelFullName)

                If Not pInputDoc Is Nothing Then

                    pOutput.Children = New CXPlmDocumentCollection
                    pOutput.Children.Add(pInputDoc)

                End If
            End If

            Return True

        Catch ex As System.Exception

            Throw

        End Try

    End Function

End Module
