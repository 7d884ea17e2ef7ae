Imports Xunit

''' <summary>009_PDMPFileOpener from its own start (Main with the chosen files).</summary>
Public Class FileOpenerTests
    Private Shared Sub Main(ParamArray files As String())
        ' The files array is wrapped in a one-element object array so that it reaches Main as its
        ' single parameter, instead of being spread over several parameters.
        Reflection.Assembly.Load("PDMPFileOpener").GetType("PDMPFileOpener.MainModule").GetMethod("Main").Invoke(Nothing, New Object() {files})
    End Sub

    <Fact> Public Sub OpensModelsInSolidDesignerThroughTheEngine()
        Dim dir As String = NewFolder("fileOpener")
        Main(IO.Path.Combine(dir, "asm.pkg"))
        ' The model is opened in the session, and its MODELFULLNAME attribute holds the full path.
        Assert.Equal(IO.Path.Combine(dir, "asm.pkg"), Sd.GetAttribute("/asm", "XPLM", ":MODELFULLNAME"))
    End Sub

    <Fact> Public Sub HandsCreoFilesToTheGlobalService()
        ' A path ending in .prt.3 is not opened in the session but handed to the global service.
        Main("/vault/bracket.prt.3")
        Dim fields As CalroTec.IFieldCollection = New XPlmComService.CGlobalService().FieldCollection
        Assert.Equal("loadFromPDMP", fields.getItemByName2("MethodName"))
        Dim files As CalroTec.ITable = fields.getItemByName("EdmCmdDataCollection").Value
        ' The file appears as ModelFullName in the first row of the table.
        Assert.Equal("/vault/bracket.prt.3", files.FieldCollectionTable(1).getItemByName2("ModelFullName"))
    End Sub
End Class
