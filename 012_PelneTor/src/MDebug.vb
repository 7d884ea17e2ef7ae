Option Explicit On
Imports SolmeTro
Imports XPlmComUtilities
Imports XPlmNXConnector
Imports XPLMCOMServerLib
Imports CalroTec


''' <summary>
''' Debug buttons that traverse the work part and show its parameter list or structure in a form.
''' </summary>
Module MDebug
    ' ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ----------
    '' ! This method is to be used as Button to create the ParameterList from RootDocument as String.
    '
    '@param Sends the document the command was selected for.
    '@return Not Evaluated.
    '
    ' ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ----------
    Public Sub RootParameterListToString(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            logStart()
            Dim iRoot As CXPlmDocument
            Dim iFlat As CXPlmDocumentCollection

            ' The empty name makes _PrepareDocument use the work part. iRoot stays Nothing when
            ' there is no work part or the traversal throws, and then no form is shown.
            _PrepareDocument("", iRoot, iFlat)
            If (iRoot IsNot Nothing) Then
                frmDebug.ShowDebugForm(iRoot.ParameterList.toString, False)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

    End Sub

    ' ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ----------
    '' ! This method is to be used as Button to create the ParameterList from RootDocument as XML String.
    '
    '@param Sends the document the command was selected for.
    '@return Not Evaluated.
    '
    ' ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ----------
    Public Sub RootParameterListToXmlString(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            logStart()
            Dim iRoot As CXPlmDocument
            Dim iFlat As CXPlmDocumentCollection

            _PrepareDocument("", iRoot, iFlat)
            If (iRoot IsNot Nothing) Then
                ' Differs from RootParameterListToString only in showing toXMLString instead of
                ' toString.
                frmDebug.ShowDebugForm(iRoot.ParameterList.toXMLString, False)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

    End Sub

    ' ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ----------
    ' ! This method is to be used as Button to create the ParameterList from RootDocument as String.
    '
    '@param Sends the document the command was selected for.
    '@return Not Evaluated.
    '
    ' ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ----------
    Public Sub RootStrucutreParameterListToString(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            logStart()
            Dim iRoot As CXPlmDocument
            Dim iFlat As CXPlmDocumentCollection

            _PrepareDocument("", iRoot, iFlat)
            If (iRoot IsNot Nothing) Then
                frmStructureDebug.ShowDialogEx(iRoot, False)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

    End Sub

    ' ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ----------
    ' ! This method is to be used as Button to create the ParameterList from RootDocument as XML String.
    '
    '@param Sends the document the command was selected for.
    '@return Not Evaluated.
    '
    ' ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ---------- ----------
    Public Sub RootStrucutreParameterListToXMLString(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Try
            logStart()
            Dim iRoot As CXPlmDocument
            Dim iFlat As CXPlmDocumentCollection

            _PrepareDocument("", iRoot, iFlat)
            If (iRoot IsNot Nothing) Then
                ' Differs from RootStrucutreParameterListToString only in passing True to
                ' ShowDialogEx.
                frmStructureDebug.ShowDialogEx(iRoot, True)
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try

    End Sub


    ''' <summary>
    ''' Errors are logged through errorhandler and not passed on, so callers see a failure only as
    ''' iRoot being Nothing.
    ''' </summary>
    Private Sub _PrepareDocument(ByVal ModelFullName As String,
                                 ByRef iRoot As CXPlmDocument,
                                 ByVal iTraverseFlatList As CXPlmDocumentCollection)
        Try
            logStart()
            'Build Traverse Options
            If (ModelFullName.Trim.Length = 0) Then
                ModelFullName = xplmCAD.GetWorkPart()
                If (ModelFullName.Trim.Length = 0) Then
                    ' No work part: only a log entry is written, and iRoot is left unset.
                    log(LogLevel.Trace, xplmApp.GetMessage("M0007"))
                    Exit Sub
                End If
            End If

            Dim xPlmTraverseOptions As CNXTraverseOptions = New CNXTraverseOptions()
            xPlmTraverseOptions.Drawings = True
            ' The comparison with "TRUE" is exact and case-sensitive, so a property value of
            ' "true" or "True" leaves external references off.
            If GetXPlmProperty("NXTraverseWithExternalReferences", True) = "TRUE" Then
                xPlmTraverseOptions.ExternalReferences = True
            End If
            xPlmTraverseOptions.Properties = True
            ' Always FALSE!
            xPlmTraverseOptions.ReturnMultiMap = False
            ' Same exact "TRUE" comparison as for external references.
            If GetXPlmProperty("NXTraverseWithOpenNonLoaded", True) = "TRUE" Then
                xPlmTraverseOptions.OpenNonLoaded = True
            End If
            'Now the Details will be retrieved
            xPlmTraverseOptions.Levels = -1
            iRoot = xplmCAD.TraverseModel(ModelFullName, xPlmTraverseOptions, iTraverseFlatList)
            Dim iFFList As CFieldCollection = Nothing
            PrepareDocuments(iTraverseFlatList, iFFList)
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
    End Sub
End Module
