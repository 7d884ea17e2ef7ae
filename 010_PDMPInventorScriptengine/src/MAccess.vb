' Checks Inventor documents in, out and back (undo checkout) against the PDM system reached
' through pdmpConnector. Each operation has entry points that collect documents: one given
' document, the children of the add-in's current selection, or the models selected in Inventor.
' They then delegate to a collection worker. The worker builds one head request from a named XML
' parameter template, appends one child request per eligible document and sends the batch with a
' single InvokeMethod call. Local state is then brought in line: the CAD BOM is rebuilt after
' check-in, and documents are reloaded from disk after check-out or undo.
Imports System.Reflection
Imports CalroTec
Imports XPlmInventorConnector

Module MAccess
	''' <summary>
	''' Wraps one document in a one-element collection only if isDocumentInVault2 accepts its
	''' ModelFullName field; a Nothing input or a document outside the vault leaves the result False
	''' without building any request.
	''' </summary>
	Public Function checkin(pInput As IXPlmDocument, boolVisible As Boolean) As Boolean
		Try
			checkin = False
			logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)
			If Not pInput Is Nothing Then
				Dim docColl As IXPlmDocumentCollection = Nothing
				If isDocumentInVault2(pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")) Then
					If Not connect("") Then
						checkin = False
						Exit Function
					End If

					docColl = New CXPlmDocumentCollection
					docColl.Add(pInput)
				End If
				If Not docColl Is Nothing Then
					checkin = checkin(docColl, boolVisible)
				End If
			End If
		Catch ex As Exception
			log(LOGLEVELS.LOGPROC, ex)
			Throw
		Finally
			logEnd(LOGLEVELS.LOGPROC)
		End Try
	End Function
	''' <summary>
	''' Used when no document is passed. Nothing happens unless isDocumentInVault1(Nothing) returns
	''' True; the documents are then the children of the add-in's selection document, or the models
	''' selected in Inventor.
	''' </summary>
	Public Function checkin(boolVisible As Boolean) As Boolean
		Try
			checkin = False
			logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)
			If isDocumentInVault1(Nothing) Then
				If Not connect("") Then
					checkin = False
					Exit Function
				End If

				Dim selDoc As IXPlmDocument
				selDoc = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

				Dim docColl As IXPlmDocumentCollection
				' A selection with a missing or empty child list falls back to
				' getSelectedModels_Inventor, so zero children does not block the command.
				If Not selDoc Is Nothing AndAlso Not selDoc.Children Is Nothing AndAlso selDoc.Children.Count > 0 Then
					docColl = selDoc.Children
				Else
					docColl = getSelectedModels_Inventor()
				End If

				If Not docColl Is Nothing Then
					checkin = checkin(docColl, boolVisible)
				End If
			End If
		Catch ex As Exception
			log(LOGLEVELS.LOGPROC, ex)
			Throw
		Finally
			logEnd(LOGLEVELS.LOGPROC)
		End Try
	End Function

	''' <summary>
	''' Sends one batched check-in request. Only documents checked out by the current user are
	''' included, and each is saved first; one whose save throws is left out rather than aborting
	''' the rest. Returns False only when connect fails or a parameter template yields no list, and
	''' True otherwise, even when nothing qualified and no request was sent.
	''' </summary>
	Public Function checkin(pDocColl As IXPlmDocumentCollection, boolVisible As Boolean) As Boolean
		Try
			logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)
			Dim activeDoc As Object
			' Read once and compared by full name with each candidate, so only the candidate equal
			' to it takes the isDirty and Save path below.
			activeDoc = inventorConnector.GetActiveDocument

			If Not connect("") Then
				checkin = False
				Exit Function
			End If

			If Not pDocColl Is Nothing Then
				Dim pdmpDocHead As CalroTec.IXPlmDocument
				Dim hWndParent As CalroTec.IXPlmDocument
				hWndParent = getParentWindowHandleDoc()

				pdmpDocHead = New CXPlmDocumentClass
				' The head request is built from the parent window handle document; if
				' checkinFiles yields no parameter list the call returns False before any document
				' is touched.
				pdmpDocHead.ParameterList = getXMLParameterList("checkinFiles", hWndParent)
				If pdmpDocHead.ParameterList Is Nothing Then
					checkin = False
					Exit Function
				End If
				' ShowDlg is optional in the template; when present it receives boolVisible as the
				' text "True" or "False".
				If Not pdmpDocHead.ParameterList.FieldCollection.getItemByName("ShowDlg") Is Nothing Then
					pdmpDocHead.ParameterList.FieldCollection.getItemByName("ShowDlg").Value = boolVisible.ToString
				End If
				log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT", pdmpDocHead)

				For Each pdmpDocChild As IXPlmDocument In pDocColl
					Dim isCheckedOutByMe As Boolean
					Dim parentDoc As IXPlmDocument
					parentDoc = pdmpDocChild
					Dim docSaved As Boolean = True
					' isCheckedOut also fills isCheckedOutByMe; documents not checked out, or
					' checked out by someone else, are only logged and skipped.
					If isCheckedOut(parentDoc, isCheckedOutByMe) Then
						If isCheckedOutByMe Then
							log(LOGLEVELS.LOGMEDIUM, "parent document was checked out by me")
							Dim activeDocName As String
							Dim parentDocName As String

							activeDocName = inventorConnector.GetFullName(activeDoc).ToLower
							parentDocName = parentDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower
							' Both names are lower-cased, so C:\Work\A.iam and c:\work\a.iam count
							' as the same document.
							If activeDocName = parentDocName Then
								Dim activeDoc_IsDirty As Boolean = False
								Try
									' If isDirty throws, the document is treated as dirty, and
									' before saving, open documents that don't exist on disk yet
									' but that isDocumentInVault2 accepts are registered with the
									' PDM system.
									activeDoc_IsDirty = isDirty(activeDoc)
								Catch ex As Exception
									log(LOGLEVELS.LOGMEDIUM, "catch error during isDirty")
									activeDoc_IsDirty = True

									'check if new file 
									'add new file into PDMP
									Dim openDocs_Coll As IFieldCollection
									Dim oDocName As String
									' Keyed by full name, so a file listed twice among the open
									' documents is added once.
									Dim filesToAdd As Dictionary(Of String, String) = Nothing
									Dim pdmpAddFilesDoc As IXPlmDocument = Nothing
									openDocs_Coll = inventorConnector.GetOpenDocuments2
									For Each pCurrentField As IField In openDocs_Coll
										oDocName = pCurrentField.Name
										If Not System.IO.File.Exists(oDocName) Then
											If isDocumentInVault2(oDocName) Then
												If filesToAdd Is Nothing Then
													filesToAdd = New Dictionary(Of String, String)
												End If

												If Not filesToAdd.ContainsKey(oDocName) Then
													filesToAdd.Add(oDocName, oDocName)
												End If
											End If
										End If
									Next
									If Not filesToAdd Is Nothing AndAlso filesToAdd.Count > 0 Then
										log(LOGLEVELS.LOGMEDIUM, "files to add existing")
										pdmpAddFilesDoc = prepareAddFiles(filesToAdd)
										log(LOGLEVELS.LOGMEDIUM, "files now added")

										Dim pResult As IXPlmDocument
										pResult = pdmpConnector.InvokeMethod(pdmpAddFilesDoc)
										' Only the first result child is checked; a ResultID other
										' than "0" throws with the PDM Result text, which the
										' outer Catch logs and rethrows, ending the whole
										' check-in.
										If pResult.Children.Item(1).ParameterList.FieldCollection.getItemByName2("ResultID") <> "0" Then
											Throw New Exception(pResult.Children.Item(1).ParameterList.FieldCollection.getItemByName2("Result"))
										End If
									End If
								End Try
								If activeDoc_IsDirty Then
									'save before checkin
									Try
										' A failed save is swallowed but clears docSaved, which
										' keeps this document out of the batch below.
										Save(activeDoc)
									Catch ex As Exception
										docSaved = False
									End Try
								End If
								log(LOGLEVELS.LOGMEDIUM, "root document was saved")
							Else
								' A candidate that is not the active document is found among open
								' documents by lower-cased name and saved in place; if it is not
								' open, it is opened, saved and closed again.
								Dim openDocs_Coll As IFieldCollection
								Dim openDoc As Object = Nothing
								openDocs_Coll = inventorConnector.GetOpenDocuments2
								For Each pCurrentField As IField In openDocs_Coll
									If pCurrentField.Name.ToLower = parentDocName Then
										openDoc = pCurrentField.Value
										Exit For
									End If
								Next
								If openDoc Is Nothing Then
									log(LOGLEVELS.LOGMEDIUM, "parent doc was not found in open documents")
									Dim openOptions As IFieldCollection
									openOptions = New CFieldCollection
									' The document is opened hidden; Close below runs even when
									' the save fails, because that exception is caught.
									openOptions.AddField("OpenVisible", "FALSE")
									openDoc = inventorConnector.Open(parentDocName, openOptions)
									Try
										inventorConnector.Save(openDoc)
									Catch ex As Exception
										docSaved = False
									End Try

									openDoc = Nothing
									inventorConnector.Close(parentDocName)
								Else
									log(LOGLEVELS.LOGMEDIUM, "parent doc was found in open documents")
									Try
										inventorConnector.Save(openDoc)
									Catch ex As Exception
										docSaved = False
									End Try
								End If
								log(LOGLEVELS.LOGMEDIUM, "parent doc was saved")
							End If
							' Only documents whose save succeeded get a checkinFile child; a
							' missing template here returns False and drops the children already
							' collected.
							If docSaved Then
								Dim pdmpDocChild_New As IXPlmDocument
								pdmpDocChild_New = New CXPlmDocumentClass
								pdmpDocChild_New.ParameterList = getXMLParameterList("checkinFile", pdmpDocChild)
								If pdmpDocChild_New.ParameterList Is Nothing Then
									checkin = False
									Exit Function
								End If
								log(LOGLEVELS.LOGMEDIUM, "CHILDDOCUMENT", pdmpDocChild_New)
								' Children is created lazily, so it stays Nothing when no document
								' qualified, and that Nothing is the test below for skipping the
								' PDM call.
								If pdmpDocHead.Children Is Nothing Then
									pdmpDocHead.Children = New CXPlmDocumentCollection
								End If
								pdmpDocHead.Children.Add(pdmpDocChild_New)
							End If
						Else
							log(LOGLEVELS.LOGMEDIUM, "parent document is not  checked out by me")
						End If
					Else
						log(LOGLEVELS.LOGMEDIUM, "parent document is not  checked out by me")
					End If
				Next

				If Not pdmpDocHead.Children Is Nothing Then
					Dim pdmpResult As IXPlmDocument
					pdmpResult = pdmpConnector.InvokeMethod(pdmpDocHead)
					inventorConnector.SetStatusBarText(utilities.GetMessage("PDMP0102"))
					log(LOGLEVELS.LOGMEDIUM, "OUTPUT", pdmpResult)
					inventorConnector.SetStatusBarText(utilities.GetMessage("PDMP0099"))
					' Item(1) is the first result child; if its Euflf_GetUnlocked table reports a
					' cancel, the BOM is left alone, otherwise createCADBOM runs.
					If isInvokeCanceled(pdmpResult.Children.Item(1).ParameterList.TableCollection.getItemByName("Euflf_GetUnlocked")) Then
						'Canceled
						log(LOGLEVELS.LOGPROC, "check in canceled")
					Else
						Call createCADBOM()
						log(LOGLEVELS.LOGPROC, "Inventor BOM updated")
					End If
				End If
			End If
			checkin = True
		Catch ex As Exception
			log(LOGLEVELS.LOGPROC, ex)
			Throw
		Finally
			logEnd(LOGLEVELS.LOGPROC)
		End Try

	End Function
	''' <summary>
	''' Same wrapping as the single-document check-in, without logging; a document outside the vault
	''' yields False.
	''' </summary>
	Public Function checkout(pInput As IXPlmDocument, boolVisible As Boolean) As Boolean
		Try
			checkout = False
			If Not pInput Is Nothing Then
				Dim docColl As IXPlmDocumentCollection = Nothing
				If isDocumentInVault2(pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")) Then
					If Not connect("") Then
						checkout = False
						Exit Function
					End If

					docColl = New CXPlmDocumentCollection
					docColl.Add(pInput)
				End If
				If Not docColl Is Nothing Then
					checkout = checkout(docColl, boolVisible)
				End If
			End If
		Catch ex As Exception
			Throw
		End Try
	End Function
	''' <summary>
	''' Picks documents exactly as the parameterless check-in does, then delegates to the collection
	''' overload.
	''' </summary>
	Public Function checkout(boolVisible As Boolean) As Boolean
		Try
			checkout = False
			If isDocumentInVault1(Nothing) Then
				If Not connect("") Then
					checkout = False
					Exit Function
				End If

				Dim selDoc As IXPlmDocument
				selDoc = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

				Dim docColl As IXPlmDocumentCollection
				If Not selDoc Is Nothing AndAlso Not selDoc.Children Is Nothing AndAlso selDoc.Children.Count > 0 Then
					docColl = selDoc.Children
				Else
					docColl = getSelectedModels_Inventor()
				End If

				If Not docColl Is Nothing Then
					checkout = checkout(docColl, boolVisible)
				End If
			End If
		Catch ex As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Sends one batched check-out request. Unlike the check-in worker it does not call connect;
	''' both overloads above connect before delegating. Returns True unless a template yields no
	''' list, even when every document was skipped.
	''' </summary>
	Public Function checkout(pDocColl As IXPlmDocumentCollection, boolVisible As Boolean) As Boolean
		Try
			logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)
			If Not pDocColl Is Nothing Then
				Dim pdmpDocHead As CalroTec.IXPlmDocument
				Dim hWndParent As CalroTec.IXPlmDocument
				hWndParent = getParentWindowHandleDoc()

				pdmpDocHead = New CXPlmDocumentClass
				pdmpDocHead.ParameterList = getXMLParameterList("checkoutFiles", hWndParent)
				If pdmpDocHead.ParameterList Is Nothing Then
					checkout = False
					Exit Function
				End If
				If Not pdmpDocHead.ParameterList.FieldCollection.getItemByName("ShowDlg") Is Nothing Then
					pdmpDocHead.ParameterList.FieldCollection.getItemByName("ShowDlg").Value = boolVisible.ToString
				End If
				log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT", pdmpDocHead)

				For Each pdmpDocChild As IXPlmDocument In pDocColl
					Dim isCheckedOutByMe As Boolean
					' Only documents nobody has checked out are requested; ones already checked
					' out, by this user or another, are logged and skipped.
					If Not isCheckedOut(pdmpDocChild, isCheckedOutByMe) Then
						Dim pdmpDocChild_New As IXPlmDocument
						pdmpDocChild_New = New CXPlmDocumentClass
						pdmpDocChild_New.ParameterList = getXMLParameterList("checkoutFile", pdmpDocChild)
						' A missing checkoutFile template returns False, and nothing is sent.
						If pdmpDocChild_New.ParameterList Is Nothing Then
							checkout = False
							Exit Function
						End If
						log(LOGLEVELS.LOGMEDIUM, "CHILDDOCUMENT", pdmpDocChild_New)
						If pdmpDocHead.Children Is Nothing Then
							pdmpDocHead.Children = New CXPlmDocumentCollection
						End If
						pdmpDocHead.Children.Add(pdmpDocChild_New)
					Else
						If isCheckedOutByMe Then
							log(LOGLEVELS.LOGMEDIUM, "parent document is check out by me", pdmpDocChild)
						Else
							log(LOGLEVELS.LOGMEDIUM, "parent document is check out", pdmpDocChild)
						End If
					End If
				Next

				If Not pdmpDocHead.Children Is Nothing Then
					Dim pdmpResult As IXPlmDocument
					pdmpResult = pdmpConnector.InvokeMethod(pdmpDocHead)
					log(LOGLEVELS.LOGMEDIUM, "OUTPUT", pdmpResult)
					' Unless the Egflf_GetLocked table of the first result child reports a cancel,
					' ReloadDocumentsFromDisk refreshes the workspace.
					If Not isInvokeCanceled(pdmpResult.Children.Item(1).ParameterList.TableCollection.getItemByName("Egflf_GetLocked")) Then
						Call ReloadDocumentsFromDisk()
						log(LOGLEVELS.LOGMEDIUM, "workspace was updated")
					End If
				Else
					log(LOGLEVELS.LOGMEDIUM, "no children do process")
				End If
			End If
			checkout = True
		Catch ex As Exception
			log(LOGLEVELS.LOGPROC, ex)
			Throw
		Finally
			logEnd(LOGLEVELS.LOGPROC)
		End Try
	End Function
	''' <summary>
	''' Undoes check-outs for the selected documents. Each one checked out by the current user is
	''' saved first, then one undoCheckoutFiles batch is sent; unlike check-in, ShowDlg is not set
	''' and save errors are not caught, so one aborts the whole operation. Unless the PDM reports a
	''' cancel, the returned files are requested into the local cache and documents are reloaded.
	''' Returns False only on connection failure or a missing template.
	''' </summary>
	Public Function undoCheckout() As Boolean
		Try
			logStart(MethodBase.GetCurrentMethod, LOGLEVELS.LOGPROC)
			Dim pdmpDocs As IXPlmDocumentCollection
			Dim activeDoc As Object
			activeDoc = inventorConnector.GetActiveDocument

			If isDocumentInVault1(Nothing) Then
				If Not connect("") Then
					undoCheckout = False
					Exit Function
				End If

				Dim selDoc As IXPlmDocument
				selDoc = getSelection(inventorConnector.GetAddInObject("XPlmInventorAddin.CXPlmAddin"))

				If Not selDoc Is Nothing AndAlso Not selDoc.Children Is Nothing AndAlso selDoc.Children.Count > 0 Then
					pdmpDocs = selDoc.Children
				Else
					pdmpDocs = getSelectedModels_Inventor()
				End If

				If Not pdmpDocs Is Nothing Then
					Dim pdmpDocHead As CalroTec.IXPlmDocument
					Dim hWndParent As CalroTec.IXPlmDocument
					hWndParent = getParentWindowHandleDoc()

					pdmpDocHead = New CXPlmDocumentClass
					pdmpDocHead.ParameterList = getXMLParameterList("undoCheckoutFiles", hWndParent)
					If pdmpDocHead.ParameterList Is Nothing Then
						undoCheckout = False
						Exit Function
					End If
					log(LOGLEVELS.LOGMEDIUM, "HEADDOCUMENT", pdmpDocHead)

					For Each pdmpDocChild As IXPlmDocument In pdmpDocs
						Dim isCheckedOutByMe As Boolean
						Dim parentDoc As IXPlmDocument = pdmpDocChild
						If isCheckedOut(parentDoc, isCheckedOutByMe) Then
							If isCheckedOutByMe Then
								log(LOGLEVELS.LOGMEDIUM, "parent document was checked out by me")
								Dim activeDocName As String
								Dim parentDocName As String

								activeDocName = inventorConnector.GetFullName(activeDoc).ToLower
								parentDocName = parentDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower
								' The active document is saved only when isDirty reports changes;
								' an isDirty exception propagates.
								If activeDocName = parentDocName Then
									'save before checkin
									If isDirty(activeDoc) Then
										Save(activeDoc)
									End If
									log(LOGLEVELS.LOGMEDIUM, "root document was saved")
								Else
									Dim openDocs_Coll As IFieldCollection
									Dim openDoc As Object = Nothing
									Dim pCurrentField As IField
									openDocs_Coll = inventorConnector.GetOpenDocuments2
									For Each pCurrentField In openDocs_Coll
										If pCurrentField.Name.ToLower = parentDocName Then
											openDoc = pCurrentField.Value
											Exit For
										End If
									Next
									If openDoc Is Nothing Then
										log(LOGLEVELS.LOGMEDIUM, "parent doc was not found in open documents")
										Dim openOptions As IFieldCollection
										openOptions = New CFieldCollection
										openOptions.AddField("OpenVisible", "FALSE")
										openDoc = inventorConnector.Open(parentDocName, openOptions)
										' Finally closes the hidden document even if Save throws;
										' the exception then leaves undoCheckout.
										Try
											inventorConnector.Save(openDoc)
										Finally
											openDoc = Nothing
											inventorConnector.Close(parentDocName)
										End Try
									Else
										log(LOGLEVELS.LOGMEDIUM, "parent doc was found in open documents")
										inventorConnector.Save(openDoc)
									End If
									log(LOGLEVELS.LOGMEDIUM, "parent doc was saved")
								End If

								Dim pdmpDocChild_New As IXPlmDocument
								pdmpDocChild_New = New CXPlmDocumentClass
								pdmpDocChild_New.ParameterList = getXMLParameterList("undoCheckoutFile", pdmpDocChild)
								If pdmpDocChild_New.ParameterList Is Nothing Then
									undoCheckout = False
									Exit Function
								End If
								log(LOGLEVELS.LOGMEDIUM, "CHILDDOCUMENT", pdmpDocChild_New)
								If pdmpDocHead.Children Is Nothing Then
									pdmpDocHead.Children = New CXPlmDocumentCollection
								End If
								pdmpDocHead.Children.Add(pdmpDocChild_New)
							Else
								log(LOGLEVELS.LOGMEDIUM, "parent document is not  checked out by me")
							End If
						Else
							log(LOGLEVELS.LOGMEDIUM, "parent document is not  checked out by me")
						End If
					Next

					If Not pdmpDocHead.Children Is Nothing Then
						Dim pdmpResult As IXPlmDocument
						pdmpResult = pdmpConnector.InvokeMethod(pdmpDocHead)
						log(LOGLEVELS.LOGMEDIUM, "OUTPUT", pdmpResult)
						'undo checkout was performed; we need the list of locked files
						Dim pTable As ITable
						' The Euflf_GetUndoLocked table of the first result child lists the
						' affected files, one row per file.
						pTable = pdmpResult.Children.Item(1).ParameterList.TableCollection.getItemByName("Euflf_GetUndoLocked")

						If Not isInvokeCanceled(pTable) Then
							Dim pCurrentRow As IFieldCollection
							Dim pCurrentDoc As IXPlmDocument
							Dim pResultDocColl As IXPlmDocumentCollection = Nothing
							Dim modelFullName As String
							Dim fileID As String


							For Each pCurrentRow In pTable.FieldCollectionTable
								fileID = pCurrentRow.getItemByName2("FileID")
								' Rows with an empty FileID or FileID "0" are skipped; a row whose
								' file is missing locally is only logged and is still kept.
								If Not String.IsNullOrEmpty(fileID) Then
									If fileID <> "0" Then
										modelFullName = pCurrentRow.getItemByName2("ModelFullName")
										If Not System.IO.File.Exists(modelFullName) Then
											log(LOGLEVELS.LOGMEDIUM, String.Format("file '{0}' is not local available", modelFullName))
										End If

										' Each kept row becomes a minimal document whose only
										' fields are that row, which is what getFileInLocalCache
										' receives below.
										pCurrentDoc = New CXPlmDocument
										pCurrentDoc.ParameterList = New CParameterList
										pCurrentDoc.ParameterList.FieldCollection = pCurrentRow

										If pResultDocColl Is Nothing Then
											pResultDocColl = New CXPlmDocumentCollection
										End If
										pResultDocColl.Add(pCurrentDoc)
									End If
								End If
							Next

							'let make measure to reload the CAD Model completely 
							Dim pCacheDocHead As IXPlmDocument
							pCacheDocHead = New CXPlmDocument
							' Built with no input document, and sent below even if it gets no
							' children; its result is not inspected.
							pCacheDocHead.ParameterList = getXMLParameterList("getFilesInLocalCache", Nothing)
							Dim ActiveCADModel As IXPlmDocument
							' The first child of the cache request is the first selected model, if
							' any. After it comes one child for each file returned by the undo.
							Dim selectedModels As IXPlmDocumentCollection = getSelectedModels_Inventor()
							If Not selectedModels Is Nothing AndAlso selectedModels.Count > 0 Then
								ActiveCADModel = selectedModels(1)
								If pCacheDocHead.Children Is Nothing Then
									pCacheDocHead.Children = New CXPlmDocumentCollection
								End If
								' The selected model is added as it is, without a template, unlike
								' the children added in the loop below.
								pCacheDocHead.Children.Add(ActiveCADModel)
							End If
							If Not pResultDocColl Is Nothing Then
								For Each pLoopDocument As IXPlmDocument In pResultDocColl
									Dim pCacheDocChild As IXPlmDocument
									pCacheDocChild = New CXPlmDocument
									pCacheDocChild.ParameterList = getXMLParameterList("getFileInLocalCache", pLoopDocument)

									If pCacheDocHead.Children Is Nothing Then
										pCacheDocHead.Children = New CXPlmDocumentCollection
									End If

									pCacheDocHead.Children.Add(pCacheDocChild)

								Next
							End If

							pdmpConnector.InvokeMethod(pCacheDocHead)

							' Runs only after the cache request has returned.
							Call ReloadDocumentsFromDisk()
							log(LOGLEVELS.LOGMEDIUM, "model was complete reloaded")
							log(LOGLEVELS.LOGMEDIUM, "workspace was updated")
						End If
					End If
				End If
			End If
			undoCheckout = True
		Catch ex As Exception
			log(LOGLEVELS.LOGPROC, ex)
			Throw
		Finally
			logEnd(LOGLEVELS.LOGPROC)
		End Try
	End Function
End Module
