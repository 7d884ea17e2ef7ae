Imports CalroTec
Imports XPlmSolidDesignerConnector
Imports Xunit

''' <summary>
''' A vault folder per test with a small model (asm.pkg using plate.pkg) and its drawing asm.mi, the modeller stand-in's
''' session and the engine's start as the framework calls it (RunMacro of TelviDex.CScriptEngine).
''' </summary>
Public Module Fixture
    Public ReadOnly VaultRoot As String = MakeRoot()
    Public ReadOnly Sd As New CSolidDesignerClass

    Private Function MakeRoot() As String
        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), "TelviDexTests-" & Process.GetCurrentProcess().Id)
        Environment.SetEnvironmentVariable("PDMPVaultRoot", root)
        ' The command "explorer" (openPDMPVault) is the explorer stand-in beside the tests.
        Environment.SetEnvironmentVariable("PATH", AppDomain.CurrentDomain.BaseDirectory & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Return root
    End Function

    ''' <summary>A new folder in the vault (by default the one the engine connects to) holding the model and its drawing, checked in unless asked not to; the session starts empty.</summary>
    Public Function NewFolder(name As String, Optional checkedIn As Boolean = True, Optional vaultName As String = "PDMPVault") As String
        Sd.Quit()
        Dim dir As String = IO.Path.Combine(VaultRoot, vaultName, name)
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "plate.pkg"), "Type: Part" & vbLf & "Property: Material=Steel" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "asm.pkg"), "Type: Assembly" & vbLf & "Reference: plate.pkg" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(dir, "asm.mi"), "Type: Drawing" & vbLf & "Property: Frame=A3" & vbLf & "Reference: asm.pkg" & vbLf)
        If checkedIn Then
            Dim files As String() = {"plate.pkg", "asm.pkg", "asm.mi"}.Select(Function(f) IO.Path.Combine(dir, f)).ToArray()
            Vault("addFiles", files)
            Vault("checkinFiles", files)
        End If
        Return dir
    End Function

    ''' <summary>A request to the vault connector: the function module and one child per file.</summary>
    Public Function Vault(functionModule As String, ParamArray files As String()) As IXPlmDocument
        Dim head As IXPlmDocument = New CXPlmDocumentClass
        head.Children = New CXPlmDocumentCollectionClass
        Dim header As IStructure = New CStructureClass With {.Name = "XPlmHeader"}
        header.FieldCollection.AddField("functionmodule", functionModule)
        head.ParameterList.StructureCollection.Add(header)
        For Each f As String In files
            Dim c As IXPlmDocument = New CXPlmDocumentClass
            c.ParameterList.FieldCollection.AddField("ModelFullName", f)
            head.Children.Add(c)
        Next
        Return New PDMPConnector.CPDMPConnector().InvokeMethod(head)
    End Function

    Public Function Details(file As String) As IFieldCollection
        Return Vault("getFileDetails", file).Children(1).ParameterList.FieldCollection
    End Function

    Public Function Input(ParamArray nameValues As Object()) As IParameterList
        Dim l As IParameterList = New CParameterListClass
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            l.FieldCollection.AddField(CStr(nameValues(i)), nameValues(i + 1))
        Next
        Return l
    End Function

    ''' <summary>Runs the engine's macro as the framework does and returns its output list.</summary>
    Public Function Run(method As String, input As IParameterList) As IParameterList
        Dim output As IParameterList = New CParameterListClass
        Dim u As SolmeTro.IXPlmUtilities = New SolmeTro.CXPlmUtilitiesClass
        u.RunMacro("TelviDex.CScriptEngine", method, input, output)
        Return output
    End Function

    Public Sub Ok(output As IParameterList)
        Assert.Equal("", output.FieldCollection.getItemByName2("ErrorMessage"))
    End Sub

    ''' <summary>The selected object of a model loaded into the session.</summary>
    Public Function Sel(file As String) As Object
        Return Sd.Open2(file, False)
    End Function

    ''' <summary>The model's (or, for Nothing, the drawing's) fields and properties as the session traverses them.</summary>
    Public Function Props(item As Object) As IFieldCollection
        Dim o As New CTraverseOptionsClass With {.Level = 1, .Properties = True}
        Return If(item Is Nothing, Sd.TraverseModelForDrawing(Nothing, Nothing, o), Sd.TraverseModel(item, Nothing, o)).ParameterList.FieldCollection
    End Function

    Public Function Table(name As String, ParamArray files As String()) As ITable
        Dim t As ITable = New CTableClass With {.Name = name}
        For Each f As String In files
            Dim row As IFieldCollection = New CFieldCollectionClass
            row.AddField("ModelFullName", f)
            t.Add(row)
        Next
        Return t
    End Function
End Module

''' <summary>
''' The README's start runs each method in a process of its own, whose stand-in modeller session is created with the
''' variables of that process. A new application domain stands for that process here: the session and the engine are
''' created there, after the test has set the variables. The input's fields come as names and values; returns the
''' output's ErrorMessage.
''' </summary>
Public NotInheritable Class NewStart
    Public Shared Function Run(method As String, ParamArray nameValues As String()) As String
        Dim domain As AppDomain = AppDomain.CreateDomain(method, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.SetData("method", method)
            domain.SetData("input", nameValues)
            domain.DoCallBack(AddressOf RunMethod)
            Return CStr(domain.GetData("ErrorMessage"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Sub RunMethod()
        Dim nameValues As String() = CType(AppDomain.CurrentDomain.GetData("input"), String())
        Dim pIn As IParameterList = New CParameterListClass, pOut As IParameterList = New CParameterListClass
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            pIn.FieldCollection.AddField(nameValues(i), nameValues(i + 1))
        Next
        Call New SolmeTro.CXPlmUtilitiesClass().RunMacro("TelviDex.CScriptEngine", CStr(AppDomain.CurrentDomain.GetData("method")), pIn, pOut)
        AppDomain.CurrentDomain.SetData("ErrorMessage", pOut.FieldCollection.getItemByName2("ErrorMessage"))
    End Sub
End Class
