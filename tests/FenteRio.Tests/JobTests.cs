/*
 * Drives the add-in through the AcadStandIn host: each fact opens an Env, acts through Host.Click,
 * Host.Execute or Application calls, and checks the ribbon, system variables, the registry, the
 * text written to env.Out, or recorded calls. Env.Calls returns the recorded calls for a macro
 * name, narrowed to an event name where one is given, while TestEngine.Calls is a static list for
 * that engine alone. The facts cover start-up, ribbon buttons, the start, document-created,
 * drawing-modified and exit events, and the commands the add-in registers. Each Env is disposed at
 * the end of its fact.
 */
using System;
using System.IO;
using System.Linq;
using AcadStandIn;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Windows;
using Microsoft.Win32;
using Xunit;

namespace FenteRio.Tests
{
    /// <summary>005's jobs in the AutoCAD stand-in: start, ribbon button, events, commands.</summary>
    public class JobTests
    {
        [Fact]
        public void StartBuildsTheRibbonFromTheMenuFileAndSendsTheStartEvent()
        {
            using (var env = new Env())
            {
                // Start builds exactly one tab from the menu file, activates it, and takes its
                // Title and Id from that file.
                RibbonTab tab = ComponentManager.Ribbon.Tabs.Single();
                Assert.Equal("Test", tab.Title);
                Assert.Equal("TestTAB", tab.Id);
                Assert.True(tab.IsActive);
                string ribbon = string.Join("\n", Host.ListRibbon());
                // ListRibbon writes one line per item in the form "[label] text -> engine macro";
                // the main button is bound to TestEngine's mainMacro.
                Assert.Contains("[Main button] Main button -> FenteRio.Tests.TestEngine mainMacro", ribbon);
                var main = (RibbonButton)((RibbonRowPanel)tab.Panels[0].Source.Items[0]).Items[0];
                Assert.Equal(RibbonItemSize.Large, main.Size);
                // Image is read through RibbonItem's property by reflection; a non-null value
                // means the large button got an icon.
                Assert.NotNull(typeof(RibbonItem).GetProperty("Image").GetValue(main));
                var split = (RibbonSplitButton)((RibbonRowPanel)tab.Panels[0].Source.Items[2]).Items[0];
                Assert.Equal(new[] { "First", "Second" }, split.Items.Select(i => i.Text));
                // The split button holds "First" and "Second", and its current item is the second
                // one rather than the first.
                Assert.Equal("Second", split.Current.Text);
                // The start event is sent exactly once per start.
                Assert.Single(Env.Calls("handleEvent", "AutoCADEvent_StartNotify"));
            }
        }

        [Fact]
        public void ButtonRunsPreMainAndPostMacroAndThenItsNativeCommand()
        {
            using (var env = new Env())
            {
                // TestEngine.Calls is static and already holds calls from start-up, so it is
                // cleared to count only this click.
                TestEngine.Calls.Clear();
                Assert.True(Host.Click("mainMacro"));
                Assert.Equal(new[] { "preMacro", "mainMacro", "postMacro" }, TestEngine.Calls.Select(c => c.Method));
                // All three macros get the same input, carrying the field custom = "x1".
                Assert.All(TestEngine.Calls, c => Assert.Equal("x1", c.Input.FieldCollection.getItemByName2("custom")));
                Assert.Equal((short)1, TestEngine.Calls[1].FileDia);
                // FILEDIA reads 1 while mainMacro runs and 0 once the click is over, which shows
                // that the button's native command runs after the post macro.
                Assert.Equal((short)0, Application.GetSystemVariable("FILEDIA"));
                Host.Click("Plain button");
                // The plain button's macro runs on OtherEngine, not on TestEngine.
                Assert.Equal("OtherEngine", Env.Calls("plainMacro").Single().Engine);
            }
        }

        [Fact]
        public void NewDrawingSendsTheDocumentCreatedEvent()
        {
            using (var env = new Env())
            {
                Host.Execute("NEW");
                Document created = Application.DocumentManager.MdiActiveDocument;
                // NEW opens an unnamed drawing, and the event's ModelDoc field holds that same
                // Document object.
                Assert.False(created.IsNamedDrawing);
                var call = Env.Calls("handleEvent", "AutoCADEvent_DocumentCreatedNotify").Single();
                Assert.Same(created, call.Input.FieldCollection.getItemByName("ModelDoc").Value);
            }
        }

        [Fact]
        public void DrawingModifiedSendsTheEventOncePerSaveCycleOnceAButtonHasRun()
        {
            using (var env = new Env())
            {
                // events start blocked (Initialize); a ribbon button run clears the block
                Host.Click("plainMacro");
                Host.Execute("ATTSET TITLE NUMBER 42");
                Host.Execute("ATTSET TITLE NUMBER 43");
                var calls = Env.Calls("handleEvent", "AutoCADEvent_DrawingModifyNotify");
                // Two edits before any save send one event, whose ModelDoc field holds the
                // drawing's full path.
                Assert.Equal(env.P("main.dwg"), calls.Single().Input.FieldCollection.getItemByName2("ModelDoc"));
                Host.Execute("QSAVE");
                Host.Execute("ATTSET TITLE NUMBER 44");
                // After QSAVE a fresh save cycle begins, so the next edit sends a second event,
                // two in all.
                Assert.Equal(2, Env.Calls("handleEvent", "AutoCADEvent_DrawingModifyNotify").Count);
            }
        }

        [Fact]
        public void QuitSendsTheExitEvent()
        {
            using (var env = new Env())
            {
                Host.Execute("QUIT");
                // QUIT sends the exit event once.
                Assert.Single(Env.Calls("handleEvent", "AutoCADEvent_ExitNotify"));
            }
        }

        [Fact]
        public void FenraTraRecieverRunsTheMacroWithTheParameterLinesTyped()
        {
            // The string given to Env is the input typed at the prompts: a Field line, a Structure
            // line holding a nested Field, then a blank line.
            using (var env = new Env("<Field Name=\"Drawing\">main</Field>\n<Structure Name=\"S\"><Field Name=\"A\">1</Field></Structure>\n\n"))
            {
                // The command takes the engine's type name and the macro name as its two
                // arguments.
                Host.Execute("FenraTraReciever FenteRio.Tests.TestEngine recvMacro");
                var call = Env.Calls("recvMacro").Single();
                Assert.Equal("main", call.Input.FieldCollection.getItemByName2("Drawing"));
                // The Structure line becomes a named structure in the input, with field A holding
                // "1".
                Assert.Equal("1", call.Input.getStructure("S").getFieldByName("A").StringValue);
            }
        }

        [Fact]
        public void AnalyseXrefGraphWritesChildParentPairs()
        {
            using (var env = new Env())
            {
                Host.Execute("AnalyseXrefGraph");
                // Each line written is a "child - parent" pair, so sub.dwg under part.dwg prints
                // "SUB - PART".
                Assert.Contains("SUB - PART", env.Out.ToString());
                Assert.Contains("PART - TEST", env.Out.ToString());
                // Drawings that attach each other end the walk.
                File.WriteAllText(env.P("sub.dwg"), "<Drawing><Xref Name='PART' Path='part.dwg'/><Layout Name='Model'><Insert Block='PART'/></Layout></Drawing>");
                env.Out.GetStringBuilder().Clear();
                Host.Execute("AnalyseXrefGraph");
                // With part and sub attaching each other, the command still finishes and prints
                // the PART - TEST pair.
                Assert.Contains("PART - TEST", env.Out.ToString());
            }
        }

        [Fact]
        public void Mplot7PlotsEveryPaperLayoutIntoOneFile()
        {
            using (var env = new Env())
            {
                // the command's fixed path c:\tmp\test-multi-sheet: a drive letter stays a relative folder here
                Directory.CreateDirectory("c:/tmp");
                try
                {
                    Host.Execute("mplot7");
                    string[] plot = File.ReadAllLines("c:/tmp/test-multi-sheet.pdf");
                    // Substring(7) strips the "Sheet: " prefix and Split(';')[0] keeps the layout
                    // name, so "Sheet: Layout1;..." gives "Layout1"; both paper layouts land in
                    // the one file, in order.
                    Assert.Equal(new[] { "Layout1", "Layout2" }, plot.Where(l => l.StartsWith("Sheet: ")).Select(l => l.Substring(7).Split(';')[0]));
                    // After the plot BACKGROUNDPLOT reads 2.
                    Assert.Equal((short)2, Application.GetSystemVariable("BACKGROUNDPLOT"));
                }
                finally { Directory.Delete("c:", true); }
            }
        }

        [Fact]
        public void AcadVersionIsWritten()
        {
            using (var env = new Env())
            {
                Host.Execute("AcadVersion");
                Assert.Contains("Acad Version: 24.1", env.Out.ToString());
            }
        }

        [Fact]
        public void RegisterWritesTheDemandLoadKeyAndUnregisterRemovesIt()
        {
            using (var env = new Env())
            {
                // The demand-load key lives under the product root key of HostApplicationServices,
                // in its Applications subkey.
                string apps = HostApplicationServicesKey + @"\Applications";
                Host.Execute("RegisterFenteRio");
                using (RegistryKey k = Registry.LocalMachine.OpenSubKey(apps + @"\FenteRio"))
                {
                    // LOADER points at the add-in assembly, so AutoCAD loads it from where the
                    // tests run.
                    Assert.Equal(typeof(CXPlmAddin).Assembly.Location, k.GetValue("LOADER"));
                    Assert.Equal(14, k.GetValue("LOADCTRLS"));
                }
                Host.Execute("UnregisterFenteRio");
                // After unregistering, the FenteRio subkey no longer opens and OpenSubKey gives
                // null.
                using (RegistryKey k = Registry.LocalMachine.OpenSubKey(apps + @"\FenteRio")) Assert.Null(k);
            }
        }

        private static string HostApplicationServicesKey => Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey;

        [Fact]
        public void SetTrustedPathsRunsTrustedpathsThroughTheNativeCommandEntry()
        {
            using (var env = new Env())
            {
                Host.Execute("SetTRUSTEDPATHforxPLMAddin");
                // The first run sets TRUSTEDPATHS to the folder of the add-in assembly.
                Assert.Equal(Path.GetDirectoryName(typeof(CXPlmAddin).Assembly.Location), Application.GetSystemVariable("TRUSTEDPATHS"));
                // Trusted paths set before stay.
                Application.SetSystemVariable("TRUSTEDPATHS", "/plugins");
                Host.Execute("SetTRUSTEDPATHforxPLMAddin");
                // When TRUSTEDPATHS is already set, the add-in folder is appended after a ";"
                // instead of replacing the earlier value.
                Assert.Equal("/plugins;" + Path.GetDirectoryName(typeof(CXPlmAddin).Assembly.Location), Application.GetSystemVariable("TRUSTEDPATHS"));
            }
        }

        [Fact]
        public void CommandExtensionReachesTheEditorsRunCommand()
        {
            using (var env = new Env())
            {
                Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;
                // The extension method is called in its static form, and it returns OK after
                // running FILEDIA 0 on the editor.
                Assert.Equal(PromptStatus.OK, Autodesk.AutoCAD.EditorInput.EditorInputExtensionMethods.Command(ed, "FILEDIA", 0));
                Assert.Equal((short)0, Application.GetSystemVariable("FILEDIA"));
            }
        }
    }
}
