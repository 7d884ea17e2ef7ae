Imports System.Reflection
Imports PDMPInventorScriptengine.MUtilities
Imports CalroTec

''' <summary>
''' Opens selected vault models in Inventor.
''' </summary>
Module MLoad


    ''' <summary>
    ''' open a file in Inventor with dependencies
    ''' </summary>
    ''' <returns></returns>
    Function openFile() As Boolean
        ' Any exception is logged at level 2 and rethrown, and logEnd(2) in Finally runs on every
        ' exit, including the early returns.
        Try
            Dim Result As Boolean = False

            logStart(MethodBase.GetCurrentMethod, 2) 'save active method

            ' Opening stops with False unless isDocumentInVault1 passes and connect("") succeeds.
            If Not isDocumentInVault1(Nothing) Then
                Return Result
            End If
            If connect("") = False Then
                Return False
            End If

            Dim pSelectedDocs As IXPlmDocumentCollection
            Dim pDocInvActive As IXPlmDocument = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

            ' Children of the active selection take priority; a selection that is Nothing or has
            ' no children falls back to getSelectedModels_Inventor.
            If (Not pDocInvActive Is Nothing AndAlso
                   Not pDocInvActive.Children Is Nothing AndAlso
                   pDocInvActive.Children.Count > 0) Then
                pSelectedDocs = pDocInvActive.Children
            Else
                pSelectedDocs = getSelectedModels_Inventor()
            End If

            ' A Nothing collection opens nothing, yet the method still returns True.
            If Not pSelectedDocs Is Nothing Then

                For Each pDoc As IXPlmDocument In pSelectedDocs

                    ' Each document is opened by its ModelFullName.
                    Dim fieldFullName As String = pDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                    ' Open is given the ModelFullName field value of each document, in the
                    ' collection's order.
                    inventorConnector.Open(fieldFullName, Nothing)

                Next

            End If

            Result = True

            Return Result

        Catch ex As Exception
            log(2, ex)
            Throw
        Finally
            logEnd(2)
        End Try
    End Function


End Module
