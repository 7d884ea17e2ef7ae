Imports System.IO
Imports System.Xml.Serialization
Imports BrileTia.FenraTraAddinGUI
Imports Xunit

Public Class AddinGUIModelTests

    <Fact>
    Public Sub DefinitionFileIsWrittenAndReadBack()
        ' Round trip through XmlSerializer: a model with one button is written to a temporary file
        ' and read back.
        Dim model As New FenraTraAddinGUIModel()
        model.ScriptEngine = "PDMPSolidEdgeScriptengine.CScriptEngine"
        Dim button As New Button()
        button.id = 7
        button.caption = "Check in"
        button.Macro = "checkin"
        model.CommandDefinition.Buttondefinition.ButtonCollection.Add(button)

        ' A new GUID as the file name keeps repeated runs from sharing one file.
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Dim serializer As New XmlSerializer(GetType(FenraTraAddinGUIModel))
        Using w As New StreamWriter(file)
            serializer.Serialize(w, model)
        End Using
        Dim text As String = System.IO.File.ReadAllText(file)
        ' FenraTraComLog is never set here, so the element must come from the model itself; it is
        ' checked again after the read.
        Assert.Contains("<FenraTraComLog", text)

        Dim read As FenraTraAddinGUIModel
        Using r As New StreamReader(file)
            read = CType(serializer.Deserialize(r), FenraTraAddinGUIModel)
        End Using
        ' The file is removed before the remaining asserts, so a failure in them leaves nothing
        ' behind.
        System.IO.File.Delete(file)
        Assert.Equal("PDMPSolidEdgeScriptengine.CScriptEngine", read.ScriptEngine)
        Dim back As Button = read.CommandDefinition.Buttondefinition.ButtonCollection(0)
        Assert.Equal(7, back.id)
        Assert.Equal("checkin", back.Macro)
        Assert.NotNull(read.FenraTraComLog)
    End Sub

End Class
