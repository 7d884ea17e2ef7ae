Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One root folder for the whole run (the engines keep their application and logger per process): properties that
''' switch on unique file names and the NX log, and XPlmComLog.xml entries that switch on the engines' logs.
''' </summary>
Public Module TestRoot
    ''' <summary>
    ''' One folder per run; "N" formats the GUID as 32 hex digits without hyphens.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cetests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Together with the assembly attribute that turns off parallel tests, this flag makes the
    ''' setup run once per process.
    ''' </summary>
    Private ready As Boolean

    Public Sub Ensure()
        If ready Then Return
        Directory.CreateDirectory(Path.Combine(Folder, "xml"))
        File.WriteAllText(Path.Combine(Folder, "xml", "Properties.xml"),
            "<Properties><Property Name=""LocalWorkDir"">/work</Property><Property Name=""ProECreateUniqueFileNames"">true</Property>" &
            "<Property Name=""EnableNXLogging"">TRUE</Property><Property Name=""NXScriptEngineLogFile"">" & Path.Combine(Folder, "nx.log") & "</Property></Properties>")
        ' The log file of each engine lies in this folder, so the tests read proe.log and copy.log
        ' from TestRoot.Folder.
        File.WriteAllText(Path.Combine(Folder, "xml", "XPlmComLog.xml"),
            "<XPlmComLog><Log Name=""XPlmProECustomerScriptEngine"" File=""" & Path.Combine(Folder, "proe.log") & """ LogLevel=""5"" />" &
            "<Log Name=""XPlmCopyCustomerScriptEngine"" File=""" & Path.Combine(Folder, "copy.log") & """ LogLevel=""1000"" /></XPlmComLog>")
        ' The variable points at the root whose xml folder was just filled, and Read runs only
        ' after that.
        Environment.SetEnvironmentVariable("FenraTraRootDir", Folder)
        XPlmConfiguration.Read()
        ' Set last, so a failure in any step above repeats the setup on the next call.
        ready = True
    End Sub

    ''' <summary>Runs the job as the framework does and returns the output document; pInput comes back changed.</summary>
    Public Function Run(progId As String, method As String, ByRef pInput As IXPlmDocument) As IXPlmDocument
        Ensure()
        ' The output starts with a RETURN structure of TYPE "S" and an empty MESSAGE, so a test
        ' can see whether a hook changed the result.
        Dim pOutput As IXPlmDocument = New CXPlmDocument
        Dim ret As New CStructure With {.Name = "RETURN"}
        ret.FieldCollection.AddField("TYPE", "S")
        ret.FieldCollection.AddField("MESSAGE", "")
        pOutput.ParameterList.StructureCollection.Add(ret)
        Dim utilities As IXPlmUtilities = New CXPlmUtilities
        ' Fields the engine adds to pInput are read from it by the tests after this call.
        utilities.RunMacro2(progId, method, pInput, pOutput)
        Return pOutput
    End Function

    Public Function Doc(ParamArray nameValues() As Object) As IXPlmDocument
        Dim d As IXPlmDocument = New CXPlmDocument
        ' Arguments are taken as name, value pairs: Doc("A", 1, "B", "x") adds field A = 1 and
        ' field B = "x".
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            d.ParameterList.FieldCollection.AddField(CStr(nameValues(i)), nameValues(i + 1))
        Next
        Return d
    End Function

    ''' <summary>The hooks of an engine's CMainModule that do nothing (all but the named jobs).</summary>
    Public Function EmptyHooks(mainModule As Type, ParamArray jobs() As String) As String()
        ' Only public methods declared on the type itself with two parameters count, which drops
        ' inherited members such as ToString and helpers of other shapes.
        Return mainModule.GetMethods().Where(Function(m) m.DeclaringType Is mainModule AndAlso m.GetParameters().Length = 2 AndAlso
                                                 Not jobs.Contains(m.Name)).Select(Function(m) m.Name).ToArray()
    End Function
End Module

Public Class ProECustomerScriptEngineTests
    Const ProgId As String = "XPlmProECustomerScriptEngine.CScriptEngine"

    <Fact>
    Public Sub UpdateFileNameBuildsTheNameFromTheItemNumber()
        ' The item number has 32 characters; the expected names keep its first 30, add the old
        ' extension .prt and keep the folder /models.
        Dim pIn As IXPlmDocument = Doc("ModelFullName", "/models/old.prt", "item_number", "P-100-ABCDEFGHIJKLMNOPQRSTUVWXYZ")
        Run(ProgId, "updateFileName", pIn)
        Dim fc As IFieldCollection = pIn.ParameterList.FieldCollection
        Assert.Equal("P-100-ABCDEFGHIJKLMNOPQRSTUVWX", fc.getItemByName2("NewModelName2"))
        Assert.Equal("P-100-ABCDEFGHIJKLMNOPQRSTUVWX.prt", fc.getItemByName2("NewModelName"))
        Assert.Equal("/models/P-100-ABCDEFGHIJKLMNOPQRSTUVWX.prt", fc.getItemByName2("NewModelFullName"))
    End Sub

    <Fact>
    Public Sub DestroyOfOneEngineLeavesTheApplicationToTheOther()
        Ensure()
        ' Two engines share one process: destroying the first must leave the second able to run
        ' updateFileName.
        Dim first As New XPlmProECustomerScriptEngine.CScriptEngine, second As New XPlmProECustomerScriptEngine.CScriptEngine
        first.Destroy()
        Dim pIn As CXPlmDocument = Doc("ModelFullName", "/models/old.prt", "item_number", "P-7")
        second.RunMacro2("updateFileName", pIn, New CXPlmDocument)
        second.Destroy()
        Assert.Equal("/models/P-7.prt", pIn.ParameterList.FieldCollection.getItemByName2("NewModelFullName"))
    End Sub

    <Fact>
    Public Sub TestComLogWritesToTheEngineLog()
        ' The log at level 5 holds the ENTER entry, the test message and the model name from the
        ' input.
        Run(ProgId, "TestComLog", Doc("ModelFullName", "/models/a.prt"))
        Dim text As String = File.ReadAllText(Path.Combine(TestRoot.Folder, "proe.log"))
        Assert.Contains("ENTER", text)
        Assert.Contains("Test log message from CSE", text)
        Assert.Contains("/models/a.prt", text)
    End Sub

    <Fact>
    Public Sub EmptyHooksLeaveTheReturnAlone()
        Dim hooks = EmptyHooks(GetType(XPlmProECustomerScriptEngine.CMainModule), "updateFileName", "TestComLog", "testSuccess", "testAbort", "testError", "testException")
        ' Checking the count guards against a list that comes back empty, which would let the loop
        ' pass without testing anything.
        Assert.True(hooks.Length > 40)
        For Each hook In hooks
            Dim out As IXPlmDocument = Run(ProgId, hook, Doc("ModelFullName", "/models/a.prt"))
            ' Each hook must leave TYPE "S" as Run set it.
            Assert.Equal("S", out.ParameterList.getFieldFromStructureCollection("TYPE", "RETURN").StringValue)
        Next
    End Sub
End Class

Public Class CopyCustomerScriptEngineTests
    Const ProgId As String = "XPlmCopyCustomerScriptEngine.CScriptEngine"

    <Fact>
    Public Sub PostActionInitApplicationTakesTheApplicationOrKeepsOnBadInput()
        ' A real application object from the class factory is the good case.
        Dim app As CXPlmComApplication = New CXPlmClassFactory().Create()
        Dim out As IXPlmDocument = Run(ProgId, "PostAction_initApplication", Doc("XPlmApp", app))
        Assert.Equal("S", out.ParameterList.getFieldFromStructureCollection("TYPE", "RETURN").StringValue)
        ' A value that is no application object is logged, not thrown.
        Run(ProgId, "PostAction_initApplication", Doc("XPlmApp", "no application"))
        Assert.Contains("InvalidCast", File.ReadAllText(Path.Combine(TestRoot.Folder, "copy.log")))
    End Sub

    <Fact>
    Public Sub TestComLogWritesToTheEngineLog()
        ' The marker field shows that the input document's fields reach the engine log.
        Run(ProgId, "TestComLog", Doc("Marker", "copy-marker"))
        Dim text As String = File.ReadAllText(Path.Combine(TestRoot.Folder, "copy.log"))
        Assert.Contains("Test log message from CSE", text)
        Assert.Contains("copy-marker", text)
    End Sub

    <Fact>
    Public Sub EmptyHooksLeaveTheReturnAlone()
        Dim hooks = EmptyHooks(GetType(XPlmCopyCustomerScriptEngine.CMainModule), "PostAction_initApplication", "TestComLog", "testSuccess", "testAbort", "testError", "testException")
        Assert.True(hooks.Length > 5)
        For Each hook In hooks
            Dim out As IXPlmDocument = Run(ProgId, hook, Doc("ModelFullName", "/models/a.prt"))
            Assert.Equal("S", out.ParameterList.getFieldFromStructureCollection("TYPE", "RETURN").StringValue)
        Next
    End Sub
End Class

Public Class NXCustomerScriptEngineTests
    <Fact>
    Public Sub SetArasConnectorRunsThroughTheNewEntry()
        ' The NX engine's log comes from EnableNXLogging and NXScriptEngineLogFile in
        ' Properties.xml, not from XPlmComLog.xml; "-->" and "<--" mark entering and leaving the
        ' hook.
        Run("XPlmNXCustomerScriptEngine.CScriptEngine", "SetArasConnector", Doc("XPlmArasConnector", New Object()))
        Dim text As String = File.ReadAllText(Path.Combine(TestRoot.Folder, "nx.log"))
        Assert.Contains("--> SetArasConnector", text)
        Assert.Contains("<-- SetArasConnector", text)
    End Sub
End Class
