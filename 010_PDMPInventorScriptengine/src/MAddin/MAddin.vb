' Fills a caller's output document with metadata about an Inventor document. The document's own
' fields, structures and tables are merged into the output, then PDM file details are fetched and
' merged into its PropertyGrid structure. The two public entry points differ only in which
' document they use; both call errorhandler and return False on an error.
Imports System.Reflection
Imports CalroTec
Imports XPlmInventorConnector

Namespace MAddin
Module MAddin
	''' <summary>
	''' Takes the selection under the active document and needs exactly one selected model; none or
	''' several return False. pOutput must already have a ParameterList with a PropertyGrid
	''' structure.
	''' </summary>
	Public Function GetMetaDataSelectedDocument(ByRef pOutput As IXPlmDocument) As Boolean
		GetMetaDataSelectedDocument = False
		On Error GoTo L0
		Dim pCADModels As IXPlmDocumentCollection

		Dim pCurrentCADModel_Root As CalroTec.IXPlmDocument
		pCurrentCADModel_Root = inventorConnector.GetActiveDocument2

		pCADModels = getSelectedModels(pCurrentCADModel_Root)

		If pCADModels Is Nothing OrElse pCADModels.Count <> 1 Then
			Exit Function
		End If

		pCurrentCADModel_Root = pCADModels.Item(1)

		If pCurrentCADModel_Root Is Nothing Then
			Exit Function
		End If

		Dim plist As IParameterList
		plist = pOutput.ParameterList

		plist.FieldCollection.Update(pCurrentCADModel_Root.ParameterList.FieldCollection)
		plist.StructureCollection.Add2(pCurrentCADModel_Root.ParameterList.StructureCollection)
		plist.TableCollection.Add2(pCurrentCADModel_Root.ParameterList.TableCollection)

		Call GetMetaData(pCurrentCADModel_Root, pOutput)

		GetMetaDataSelectedDocument = True
		Exit Function
L0:
		Call errorhandler()
	End Function
	''' <summary>
	''' Uses the active document itself; returns True even when GetMetaData exits early because
	''' connect failed or the head template was missing.
	''' </summary>
	Public Function GetMetaDataActiveDocument(ByRef pOutput As IXPlmDocument) As Boolean
		GetMetaDataActiveDocument = False
		On Error GoTo L0

		'use the active document
		Dim pCurrentCADModel_Root As CXPlmDocument
		pCurrentCADModel_Root = inventorConnector.GetActiveDocument2

		If pCurrentCADModel_Root Is Nothing Then
			Exit Function
		End If

		Dim plist As IParameterList
		plist = pOutput.ParameterList

		plist.FieldCollection.Update(pCurrentCADModel_Root.ParameterList.FieldCollection)
		plist.StructureCollection.Add2(pCurrentCADModel_Root.ParameterList.StructureCollection)
		plist.TableCollection.Add2(pCurrentCADModel_Root.ParameterList.TableCollection)

		Call GetMetaData(pCurrentCADModel_Root, pOutput)
		GetMetaDataActiveDocument = True
		Exit Function
L0:
		Call errorhandler()
	End Function

	''' <summary>
	''' Sends getFileDetails with one getFileDetail child for pInput and copies the fields of the
	''' first result child into pOutput's PropertyGrid structure; exceptions reach the caller's On
	''' Error handler.
	''' </summary>
	Private Sub GetMetaData(ByRef pInput As IXPlmDocument, ByRef pOutput As IXPlmDocument)
		Try
			logStart(MethodBase.GetCurrentMethod, 2)
			If Not connect("") Then
				Exit Sub
			End If

			Dim pdmpDocHead As IXPlmDocument

			pdmpDocHead = New CXPlmDocument
			pdmpDocHead.ParameterList = getXMLParameterList("getFileDetails", Nothing)
			If pdmpDocHead.ParameterList Is Nothing Then
				Exit Sub
			End If
			log(3, "HEADDOCUMENT", pdmpDocHead)

			Dim pdmpDocChild_New As IXPlmDocument
			pdmpDocChild_New = New CXPlmDocument
			pdmpDocChild_New.ParameterList = getXMLParameterList("getFileDetail", pInput)

			If pdmpDocHead.Children Is Nothing Then
				pdmpDocHead.Children = New CXPlmDocumentCollection
			End If
			pdmpDocHead.Children.Add(pdmpDocChild_New)

			log(3, "CHILDDOCUMENT", pdmpDocChild_New)

			Dim pdmpResult As IXPlmDocument
			pdmpResult = pdmpConnector.InvokeMethod(pdmpDocHead)

			log(3, "OUTPUT", pdmpResult)

			pOutput.ParameterList.StructureCollection.getItemByName("PropertyGrid").FieldCollection.Update(pdmpResult.Children.Item(1).ParameterList.FieldCollection)

		Catch ex As Exception
			Throw
		Finally
			logEnd(2)
		End Try
	End Sub
End Module
End Namespace
