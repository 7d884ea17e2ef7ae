Imports CalroTec
Imports Xunit
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A vault folder per test with drawings made there, the AutoCAD stand-in (in this process) with the drawing open, and
''' the engine's start as the framework calls it (RunMacro of PDMPAutoCADScriptEngine.CScriptEngine).
''' </summary>
Public Module Fixture
    Public ReadOnly VaultRoot As String = MakeRoot()
    Public ReadOnly Engine As String = "PDMPAutoCADScriptEngine.CScriptEngine"

    Private Function MakeRoot() As String
        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), "PDMPAutoCADTests-" & Process.GetCurrentProcess().Id)
        Environment.SetEnvironmentVariable("PDMPVaultRoot", root)
        Return root
    End Function

    ''' <summary>A new folder in the vault; AutoCAD starts without drawings.</summary>
    Public Function NewFolder(name As String) As String
        AcadStandIn.Host.Reset()
        Dim dir As String = IO.Path.Combine(VaultRoot, "PDMPVault", name)
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' A drawing with a custom property, the blocks A3 (own title-block transaction) and TB_FRAME (the generic one), each
    ''' inserted on Layout1 with the attributes Name, CurrentRevision, CurrentState and FORMAT; added and checked in unless asked not to.
    ''' </summary>
    Public Function Drawing(dir As String, name As String, Optional checkedIn As Boolean = True, Optional project As String = "P1") As String
        Dim file As String = IO.Path.Combine(dir, name)
        Dim tags As String() = {"Name", "CurrentRevision", "CurrentState", "FORMAT"}
        Dim block = Function(b As String) <Block Name=<%= b %>><%= tags.Select(Function(t) <AttributeDefinition Tag=<%= t %> Text=""/>) %></Block>
        Dim insert = Function(b As String) <Insert Block=<%= b %> X="0" Y="0"><%= tags.Select(Function(t) <Attribute Tag=<%= t %> Text="-"/>) %></Insert>
        Dim x = <Drawing CurrentLayout="Layout1">
                    <Summary Title=<%= name %>><Custom Name="Project" Value=<%= project %>/></Summary>
                    <%= block("A3") %><%= block("TB_FRAME") %>
                    <Layout Name="Model"/>
                    <Layout Name="Layout1"><%= insert("A3") %><%= insert("TB_FRAME") %></Layout>
                </Drawing>
        x.Save(file)
        If checkedIn Then
            Vault("addFiles", file)
            Vault("checkinFiles", file)
        End If
        Return file
    End Function

    ''' <summary>Opens the drawing in the AutoCAD stand-in; it becomes the active one.</summary>
    Public Sub Open(file As String)
        AcApp.DocumentManager.Open(file, False)
    End Sub

    ''' <summary>A request to the vault connector: the function module and one child per file.</summary>
    Public Function Vault(functionModule As String, ParamArray files As String()) As IXPlmDocument
        Return Vault(functionModule, New CFieldCollectionClass, files)
    End Function

    ''' <summary>The same with the fields on the head (e.g. Version).</summary>
    Public Function Vault(functionModule As String, headFields As IFieldCollection, ParamArray files As String()) As IXPlmDocument
        Dim head As IXPlmDocument = New CXPlmDocumentClass With {.Children = New CXPlmDocumentCollectionClass}
        head.ParameterList.FieldCollection.Update(headFields)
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

    ''' <summary>Checks the drawing out in the vault as another user would have (the vault's lock names someone else).</summary>
    Public Sub CheckOutByAnother(file As String)
        Vault("checkoutFiles", file)
        Dim state As String = IO.Path.Combine(VaultRoot, "PDMPVault", ".pdmp", "vault.xml")
        Dim x As XElement = XElement.Load(state)
        For Each f As XElement In x.Elements("File").Where(Function(e) e.@Name = IO.Path.GetFileName(file) AndAlso Not String.IsNullOrEmpty(e.@LockUser))
            f.@LockUser = "someone"
        Next
        x.Save(state)
    End Sub

    Public Function Input(ParamArray nameValues As Object()) As IParameterList
        Dim l As IParameterList = New CParameterListClass
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            l.FieldCollection.AddField(CStr(nameValues(i)), nameValues(i + 1))
        Next
        Return l
    End Function

    ''' <summary>005's event input: structure Events with EventName, and the field ModelDoc.</summary>
    Public Function EventInput(eventName As String, modelDoc As Object) As IParameterList
        Dim l As IParameterList = Input("ModelDoc", modelDoc)
        Dim s As IStructure = New CStructureClass With {.Name = "Events"}
        s.FieldCollection.AddField("EventName", eventName)
        l.StructureCollection.Add(s)
        Return l
    End Function

    ''' <summary>The job through the engine's start; the output must carry no ErrorMessage.</summary>
    Public Function Run(macro As String, Optional pInput As IParameterList = Nothing) As IParameterList
        Dim pOutput As IParameterList = New CParameterListClass
        If pInput Is Nothing Then pInput = New CParameterListClass
        Dim u As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
        u.RunMacro(Engine, macro, pInput, pOutput)
        Assert.Equal("", If(pOutput.FieldCollection.getItemByName2("ErrorMessage"), ""))
        Return pOutput
    End Function

    ''' <summary>The same through RunMacro2 (documents).</summary>
    Public Function Run2(macro As String) As IXPlmDocument
        Dim pInput As IXPlmDocument = New CXPlmDocumentClass, pOutput As IXPlmDocument = New CXPlmDocumentClass
        Dim u As SolmeTro.CXPlmUtilities = New SolmeTro.CXPlmUtilities
        u.RunMacro2(Engine, macro, pInput, pOutput)
        Assert.Equal("", If(pOutput.ParameterList.FieldCollection.getItemByName2("ErrorMessage"), ""))
        Return pOutput
    End Function

    ''' <summary>The drawing file's attribute values of the block's references, tag = value.</summary>
    Public Function Attributes(file As String, block As String) As String
        Return String.Join(";", XElement.Load(file).Descendants("Insert").Where(Function(i) i.@Block = block).Elements("Attribute").Select(Function(a) a.@Tag & "=" & a.@Text))
    End Function

    ''' <summary>A module member of the engine (its modules are Friend): a field's value or a function's result.</summary>
    Public Function EngineModule(moduleName As String, member As String, ParamArray args As Object()) As Object
        Dim t As Type = GetType(PDMPAutoCADScriptEngine.CScriptEngine).Assembly.GetType("PDMPAutoCADScriptEngine." & moduleName)
        Dim f As Reflection.FieldInfo = t.GetField(member)
        If f IsNot Nothing Then Return f.GetValue(Nothing)
        Return t.GetMethods().First(Function(m) m.Name = member AndAlso m.GetParameters().Length = args.Length).Invoke(Nothing, args)
    End Function

    Public Function CustomProperty(file As String, name As String) As String
        Return XElement.Load(file).Element("Summary").Elements("Custom").Where(Function(c) c.@Name = name).Select(Function(c) c.@Value).FirstOrDefault()
    End Function
End Module
