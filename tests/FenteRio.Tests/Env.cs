/*
 * Builds an isolated setting for each test. It creates a fresh temporary folder holding a root
 * folder with the copied xml and graphics files, the test menu, a property file and three small
 * XML drawings. It then resets Host and starts it on main.dwg. TestEngine's static Calls list is
 * the shared record that tests read through Env.Calls. The constructor clears that list, Host is
 * reset both here and in Dispose, and FenraTraRootDir is process-wide, so tests must run one at a
 * time, which the assembly attribute below enforces.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AcadStandIn;
using CalroTec;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace FenteRio.Tests
{
    /// <summary>
    /// A drawing folder and a root folder (FenraTraRootDir) of its own, whose properties name the test menu file
    /// FenraTraAutoCADTestAddin.xml (engine FenteRio.Tests.TestEngine) and switch every event on; the AutoCAD
    /// stand-in started on main.dwg (title block on Layout1 and Layout2, xref PART with nested xref SUB) with 005 loaded.
    /// </summary>
    public sealed class Env : IDisposable
    {
        /// <summary>
        /// Unique per instance because of the GUID in its name, so folders from different tests
        /// never collide. P resolves drawing names against it.
        /// </summary>
        public readonly string Dir;
        /// <summary>
        /// Receives everything Host writes, because the constructor assigns it to Host.Out. Tests
        /// read it with ToString after running a command.
        /// </summary>
        public readonly StringWriter Out = new StringWriter();

        /// <summary>
        /// Also read by MenuReaderTests, which write it to a temporary file. Those tests and the
        /// ribbon test assert its button order (main, plain, more, first, second) and the split
        /// button's current='second'.
        /// </summary>
        public const string Menu = @"<?xml version='1.0' encoding='utf-8'?>
<FenteRio>
  <Engine>FenteRio.Tests.TestEngine</Engine>
  <Buttons>
    <en>
      <Button internalName='main' displayName='Main button' toolTipText='Runs everything' standardIcon='checkin_16.png' largeIcon='checkin_32.png' size='large'
        callback='mainMacro' command='FILEDIA' param='0' prescriptengine='FenteRio.Tests.TestEngine' precallback='preMacro'
        postscriptengine='FenteRio.Tests.TestEngine' postcallback='postMacro' custom='x1' />
      <Button internalName='plain' displayName='Plain button' callback='plainMacro' scriptengine='FenteRio.Tests.OtherEngine' />
      <Button internalName='more' displayName='More' current='second' />
      <Button internalName='first' displayName='First' callback='firstMacro' />
      <Button internalName='second' displayName='Second' callback='secondMacro' />
    </en>
    <de>
      <Button internalName='main' displayName='Hauptknopf' callback='mainMacro' />
    </de>
  </Buttons>
  <Ribbons>
    <en>
      <Ribbon environment='Drawing'>
        <RibbonTab displayName='Test'>
          <RibbonPanel displayName='P1'>
            <RibbonRowPanel>
              <RibbonCommand internalName='main' />
              <RibbonCommand internalName='plain' />
            </RibbonRowPanel>
            <RibbonRowPanel>
              <RibbonSplitButton internalName='more'>
                <RibbonCommand internalName='first' />
                <RibbonCommand internalName='second' />
              </RibbonSplitButton>
            </RibbonRowPanel>
          </RibbonPanel>
        </RibbonTab>
      </Ribbon>
      <Ribbon environment='Model'>
        <RibbonTab displayName='Other' />
      </Ribbon>
    </en>
  </Ribbons>
</FenteRio>";

        /// <summary>
        /// input is the text Host reads as typed lines. With start=false, the files and the
        /// environment variable are in place and Host is reset, but Host is not started.
        /// </summary>
        public Env(string input = "", bool start = true)
        {
            Dir = Path.Combine(Path.GetTempPath(), "fenterio-" + Guid.NewGuid().ToString("N"));
            string root = Path.Combine(Dir, "root");
            Directory.CreateDirectory(Path.Combine(root, "xml"));
            Directory.CreateDirectory(Path.Combine(root, "graphics"));
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            // The output folder must contain xml and graphics subfolders, because
            // Directory.GetFiles throws if either is absent. Copying without overwrite works
            // because root is brand new.
            foreach (string f in Directory.GetFiles(Path.Combine(bin, "xml"))) File.Copy(f, Path.Combine(root, "xml", Path.GetFileName(f)));
            foreach (string f in Directory.GetFiles(Path.Combine(bin, "graphics"))) File.Copy(f, Path.Combine(root, "graphics", Path.GetFileName(f)));
            // WriteAllText overwrites, so this menu replaces any copied file of the same name.
            File.WriteAllText(Path.Combine(root, "xml", "FenraTraAutoCADTestAddin.xml"), Menu);
            // The event switches are written as both True and true. The start and exit tests
            // expect both spellings to switch their event on.
            File.WriteAllText(Path.Combine(root, "xml", "Properties.zTest.xml"), "<Properties>"
                + "<Property Name='AutoCADMenuFiles'>FenraTraAutoCADTestAddin.xml</Property><Property Name='Language'>EN</Property>"
                + "<Property Name='AutoCADEvent_StartNotify'>True</Property><Property Name='AutoCADEvent_ExitNotify'>true</Property>"
                + "<Property Name='AutoCADEvent_DocumentCreatedNotify'>True</Property><Property Name='AutoCADEvent_DrawingModifyNotifyActivation'>True</Property>"
                + "<Property Name='AutoCADEvent_DrawingModifyNotify'>True</Property></Properties>");
            // The code under test finds root through this variable. Dispose sets it back to null.
            Environment.SetEnvironmentVariable("FenraTraRootDir", root);
            // The chain is: sub.dwg is empty, part.dwg inserts SUB, and main.dwg inserts PART in
            // Model. This is the chain AnalyseXrefGraph reports. main.dwg also carries TITLE with
            // NUMBER=1 on both paper layouts.
            File.WriteAllText(P("sub.dwg"), "<Drawing/>");
            File.WriteAllText(P("part.dwg"), "<Drawing><Xref Name='SUB' Path='sub.dwg'/><Layout Name='Model'><Insert Block='SUB'/></Layout></Drawing>");
            File.WriteAllText(P("main.dwg"), "<Drawing><Block Name='TITLE'><AttributeDefinition Tag='NUMBER'/></Block><Xref Name='PART' Path='part.dwg'/>"
                + "<Layout Name='Model'><Insert Block='PART'/></Layout>"
                + "<Layout Name='Layout1' TabOrder='1'><Insert Block='TITLE'><Attribute Tag='NUMBER' Text='1'/></Insert></Layout>"
                + "<Layout Name='Layout2' TabOrder='2'><Insert Block='TITLE'><Attribute Tag='NUMBER' Text='1'/></Insert></Layout></Drawing>");
            // The list is cleared before Start so that the start event recorded during Host.Start
            // is the only entry.
            TestEngine.Calls.Clear();
            Host.Reset();
            Host.In = new StringReader(input);
            Host.Out = Out;
            Host.Echo = false;
            if (start) Host.Start(P("main.dwg"), typeof(CXPlmAddin).Assembly);
        }

        public string P(string name) => Path.Combine(Dir, name);

        /// <summary>The calls of that method, with the event name when there is one.</summary>
        public static List<TestEngine.Call> Calls(string method, string eventName = null) =>
            TestEngine.Calls.Where(c => c.Method == method && (eventName == null || c.EventName == eventName)).ToList();

        /// <summary>
        /// Order is Host first, then the variable, then the folder. Delete errors are swallowed so
        /// cleanup cannot fail a test.
        /// </summary>
        public void Dispose()
        {
            Host.Reset();
            Environment.SetEnvironmentVariable("FenraTraRootDir", null);
            try { Directory.Delete(Dir, true); } catch (Exception) { }
        }
    }

    /// <summary>The engine the test menu file names: records each call with its input and the FILEDIA value at that time.</summary>
    public class TestEngine
    {
        /// <summary>
        /// One entry per RunMacro. Engine is the runtime type name, so calls through OtherEngine
        /// show as "OtherEngine".
        /// </summary>
        public class Call
        {
            public string Engine, Method, EventName;
            public IParameterList Input;
            public object FileDia;
        }
        public static readonly List<Call> Calls = new List<Call>();

        public void RunMacro(string methodName, ref IParameterList pInput, ref IParameterList pOutput)
        {
            // FileDia is read at the moment of the call. That is how the button test sees FILEDIA
            // still 1 while mainMacro runs. EventName is null unless the input has an Events
            // structure with an EventName field, because each ?. step yields null when its lookup
            // does.
            Calls.Add(new Call
            {
                Engine = GetType().Name, Method = methodName, Input = pInput, FileDia = Autodesk.AutoCAD.ApplicationServices.Application.GetSystemVariable("FILEDIA"),
                EventName = pInput.getStructure("Events")?.getFieldByName("EventName")?.StringValue
            });
        }
    }

    /// <summary>
    /// Inherits RunMacro unchanged. Only its type name differs, so calls through the plain button's
    /// scriptengine can be told apart in Calls.
    /// </summary>
    public class OtherEngine : TestEngine { }
}
