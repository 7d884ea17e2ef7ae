''' <summary>
''' Shows a modal dialog that lays out a document and its child documents as a tree, and shows a
''' clicked node's parameter list as XML or plain text. ShowDialogEx reuses one shared form, clears
''' the tree and text box, builds the tree depth-first from the given root, expands every node, sets
''' the display mode and then shows the dialog. Each node keeps its document in Tag, and the click
''' handler reads it back from there.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class frmStructureDebug

    Private Shared instance As frmStructureDebug
    Private asXML As Boolean = False

    Public Shared Sub ShowDialogEx(ByRef iDoc As CalroTec.CXPlmDocument, Optional ByVal asXML As Boolean = False)
        ' The form is created once and kept in the shared field, so later calls reuse it; that is
        ' why the tree and text are cleared next.
        If instance Is Nothing Then instance = New frmStructureDebug
        instance.tvStructure.Nodes.Clear()
        instance.rtbInfos.Text = ""
        instance._AddStructureElements(iDoc, Nothing)
        instance.tvStructure.ExpandAll()
        instance.ShowAsXML = asXML
        instance.ShowDialog()
    End Sub

    Public Property ShowAsXML() As Boolean
        Get
            Return asXML
        End Get
        Set(ByVal value As Boolean)
            asXML = value
        End Set
    End Property

    ''' <summary>
    ''' Recursive and depth-first. With parentNode Nothing the document becomes a root node;
    ''' otherwise it becomes a child of parentNode. Each child document is added below its own node.
    ''' </summary>
    Private Sub _AddStructureElements(ByRef iDoc As CalroTec.CXPlmDocument, ByRef parentNode As TreeNode)
        Dim NewNode As TreeNode
        If parentNode Is Nothing Then
            ' The node's text is the value of the document's "ModelFullName" field.
            NewNode = tvStructure.Nodes.Add(iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
            NewNode.Tag = iDoc
        Else
            NewNode = parentNode.Nodes.Add(iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
            NewNode.Tag = iDoc
        End If
        'BOM Elements
        If Not iDoc.Children Is Nothing Then
            For Each chDoc As CalroTec.CXPlmDocument In iDoc.Children
                _AddStructureElements(chDoc, NewNode)
            Next
        End If

    End Sub


    Private Sub tvStructure_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvStructure.NodeMouseClick
        Dim doc As CalroTec.CXPlmDocument = Nothing

        doc = CType(e.Node.Tag, CalroTec.CXPlmDocument)
        If Not doc Is Nothing Then
            rtbInfos.Clear()
            ' ShowAsXML is read on each click, so the mode set before ShowDialog applies to every
            ' click in that dialog.
            rtbInfos.AppendText(If(ShowAsXML, doc.ParameterList.toXMLString(), doc.ParameterList.toString()))
        End If
    End Sub
End Class
