/*
 * Hosts the add-in inside AutoCAD. On load it creates the shared utilities object and the
 * event-block flag, builds one DocumentHolder for each open document, and hooks the application's
 * Idle and QuitWillStart events. Ribbon tabs come from the ';'-separated AutoCADMenuFiles
 * property: each menu file yields a script engine name, kept once in m_pProgIDs, plus tab, panel
 * and button definitions that become ribbon objects. Each button gets a RibbonCommandHandler. On a
 * click it sets the shared flag, runs a native command and pre-, main and post-callbacks through
 * either an external COM service or the utilities object, then clears the flag. When a property
 * enables them, start, exit and document-creation events go to every engine in m_pProgIDs as an
 * "Events" structure holding an EventName field. Further commands walk the XRef tree, pass typed
 * lines to a macro, plot the paper-space layouts through a PDF device, and write registry and
 * TRUSTEDPATHS entries so the host loads this assembly.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using System.Windows;
using System.IO;
using System.Reflection;

using System.Windows.Media.Imaging;
using System.Windows.Controls;
using System.Windows.Input;

using Microsoft.Win32;

using SolmeTro;

using Autodesk.AutoCAD.Runtime;
using Autodesk.Windows;
using Autodesk.AutoCAD.ApplicationServices;
using pmApp = Autodesk.AutoCAD.ApplicationServices.Application;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.PlottingServices;

using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.Colors;
using Acad = Autodesk.AutoCAD.Interop;

namespace FenteRio
{
    public partial class CXPlmAddin : IExtensionApplication
    {
        /// <summary>
        /// Reference to commonly used Fenratra utilities
        /// </summary>
        private IXPlmUtilities iUtilities = null;

        /// <summary>
        /// Script engine names read from the menu files. readEnginenames and CreateMenues add a
        /// name only if it is not already present, so each engine appears once, and the event
        /// broadcasts call the engines in list order. The list is created in Initialize and handed
        /// by reference to every DocumentHolder, so all holders see names added later.
        /// </summary>
        List<string> m_pProgIDs;

        // Dictionary to store documents and coresponding DocumentHolder
        private Dictionary<Document, DocumentHolder> controller;

        // blockEvent to clock customeventhandler 
        public Eventblock blockDocumentChangeEvent;

        private bool appeventsactivatet;

        /// <summary>
        /// Entry point into the host's command function. SetTrustedPaths uses it to type a system
        /// variable name and its new value as if entered at the command line; the arguments go in
        /// as typed pairs closed by the terminator code.
        /// </summary>
        [DllImport("accore.dll", EntryPoint = "acedCommandS", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        private static extern int acedCommandS(
          int iType1, string sValue1,        // MUST be  RTSTR == 5005   XTextString
          int iType2, string sValue2,        // MUST be  RTSTR == 5005   XTextString
          int iType3, string sValue3,        // MUST be  RTSTR == 5005   XTextString
          int iType4, string sValue4,        // MUST be  RTSTR == 5005   XTextString
          int end    // MUST be  RTNONE == 5000  null
        );

        /// <summary>
        /// Used as the subkey name under the host's Applications registry key, both when
        /// registering and when unregistering, and as the DESCRIPTION value.
        /// </summary>
        private readonly string Appname = "FenteRio";

        /// <summary>
        /// Stays empty until an engine answers the start event with a Language field. From then on
        /// CreateMenues reads button and ribbon definitions in this language instead of the
        /// configured Language property.
        /// </summary>
        private string extralanguage = "";

        /// <summary>
        /// Only the pending-document list is created here. The utilities object, the controller
        /// map, the engine list and the event flag are set up in Initialize, so a command that
        /// needs them must run after Initialize.
        /// </summary>
        public CXPlmAddin()
        {
            m_lastCreatedDocuments = new System.Collections.Generic.List<Document>();
        }

        /// <summary>
        /// Resolves connector assemblies from the add-in's own folder. Names starting with
        /// "FenraTraAutoCADConnector" are looked up in the "autocad2021" subfolder first, then in
        /// "autocad2021_x86_on_x64"; other names starting with "FenraTra" are loaded straight from
        /// the add-in folder. Anything else returns null, so the runtime keeps searching.
        /// </summary>
        private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            System.Windows.MessageBox.Show(args.Name + " ", "CurrentDomain_AssemblyResolve");
            Assembly MyAssembly = null;
            if (args.Name != null)
            {
                // This check has to come before the broader "FenraTra" prefix check, which would
                // otherwise catch these names and look in the wrong folder.
                if (args.Name.StartsWith("FenraTraAutoCADConnector"))
                {
                    // The add-in's own file location is the base of every search path below, so
                    // connector files have to ship next to this assembly.
                    string DllPath = System.Reflection.Assembly.GetExecutingAssembly().Location;

                    // Parsing the full display name gives the simple name for the file. For
                    // example, "FenraTraAutoCADConnector, Culture=neutral" yields Name
                    // "FenraTraAutoCADConnector", so the file looked for is
                    // "FenraTraAutoCADConnector.dll".
                    AssemblyName assemblyName = new AssemblyName(args.Name);

                    // Only the null check below reads folderPath; its text never goes into a path.
                    string folderPath = assemblyName.CultureInfo.Name;

                    try
                    {
                        if (DllPath != null)
                        {
                            if (folderPath != null)
                            {
                                // With the add-in in folder X, the first candidate is
                                // X\autocad2021\<Name>.dll and the fallback is
                                // X\autocad2021_x86_on_x64\<Name>.dll.
                                DllPath = System.IO.Path.GetDirectoryName(DllPath);
                                DllPath = System.IO.Path.Combine(DllPath, "autocad2021");
                                string AssemblyPath = System.IO.Path.Combine(DllPath, assemblyName.Name + ".dll");
                                if (!System.IO.File.Exists(AssemblyPath))
                                {
                                    // path for Cadsceen 2019
                                    AssemblyPath = System.IO.Path.Combine(DllPath + "_x86_on_x64", assemblyName.Name + ".dll");
                                }
                                // If neither folder holds the file, MyAssembly stays null and the
                                // runtime goes on with its own search.
                                if (System.IO.File.Exists(AssemblyPath))
                                {
                                    // LoadFile loads from exactly this path, so the assembly found
                                    // here is the one used, whatever else the probing paths
                                    // contain.
                                    MyAssembly = Assembly.LoadFile(AssemblyPath);
                                }

                                // Returns even when no file was found, so the method yields null
                                // and never falls through to the "FenraTra" branch.
                                return MyAssembly;
                            }
                        }
                    }

                    catch (System.Exception e)
                    {
                        e.ToString();
                    }

                }
                else
                            if (args.Name.StartsWith("FenraTra"))
                {
                    // Unlike the connector branch, this one makes no existence check. A missing
                    // file makes LoadFile throw, the catch below takes the exception, and the
                    // method returns null.
                    string DllPath = System.Reflection.Assembly.GetExecutingAssembly().Location;

                    AssemblyName assemblyName = new AssemblyName(args.Name);

                    string folderPath = assemblyName.CultureInfo.Name;
                    try
                    {
                        if (DllPath != null)
                        {
                            if (folderPath != null)
                            {
                                DllPath = System.IO.Path.GetDirectoryName(DllPath);
                                // For example, a request for "FenraTraCore" in folder X loads
                                // X\FenraTraCore.dll.
                                MyAssembly = Assembly.LoadFile(System.IO.Path.Combine(DllPath, assemblyName.Name + ".dll"));
                                return MyAssembly;
                            }
                        }
                    }

                    catch (System.Exception e)
                    {
                        e.ToString();
                    }

                }

            }

            // Reached for names that match neither prefix, or when a branch above threw. Returning
            // null tells the runtime this handler did not resolve the name.
            return MyAssembly;
        }

        /// <summary>
        /// Prints each reference name with its parent name. Direct children of the open drawing get
        /// the placeholder parent "TEST"; deeper ones get the name of the reference that attaches
        /// them. Any exception ends the command without a message.
        /// </summary>
        [CommandMethod("AnalyseXrefGraph")]
        public void AnalyseXRefGraphMethod()
        {
            try
            {
                // Maps a reference name to its parent name. Keys are unique, so a reference
                // reached along several paths keeps only the parent written last.
                Dictionary<string, string> dict = new Dictionary<string, string>();

                // The document is locked while its database is read and its references are
                // resolved, and released before the result is printed.
                Document CADDoc = pmApp.DocumentManager.MdiActiveDocument;
                XrefGraph graph;
                using (CADDoc.LockDocument())
                {

                    Database db = CADDoc.Database;

                    // Resolving first loads each attached file, so graph nodes carry a Database
                    // whose Filename the loop compares. The arguments ask for the thread engine
                    // and for every reference rather than only new ones. The graph includes ghost
                    // nodes. The transaction is committed but only read from.
                    using (Transaction trans = db.TransactionManager.StartTransaction())
                    {
                        // Build an XRef graph of all nested XRefs contained in the current drawing
                        db.ResolveXrefs(true, false);
                        graph = db.GetHostDwgXrefGraph(true);

                        trans.Commit();
                    }

                    // Each node's file name is compared with this name to skip the node that
                    // stands for the open drawing itself.
                    string opendrawing = CADDoc.Name;
                    // testwert
                    string rootNode = "TEST";
                    // Display the attachment paths of all the XRefs attaching the root
                    for (int i = 0; i < graph.NumNodes; i++)
                    {
                        // Nodes are fetched by index from 0 to NumNodes-1. The host drawing's own
                        // node and every nested node fail the filter below.
                        XrefGraphNode xGNode = graph.GetXrefNode(i);
                        // Only direct, non-nested children of the open drawing are handled here;
                        // deeper levels come from the recursion in AnalyseXref, so each node is
                        // counted once per parent.
                        // A reference that has no database, such as one whose file is not found, is skipped.
                        if ((xGNode.Database?.Filename.Equals(opendrawing) == false) && (xGNode.IsNested == false))
                        {
                            // analyse xref
                            AnalyseXref(ref xGNode, ref dict);

                            // If the same reference name shows up twice, for example when one
                            // drawing is attached under two parents, the later parent replaces
                            // the earlier one.
                            dict[xGNode.Name] = rootNode;

                        }
                    }


                }

                // Output goes to the command line as "\n name - parent". For example, if the
                // drawing attaches A and A attaches B, the map holds B→A, added while walking A,
                // and then A→TEST, so the lines "B - A" and "A - TEST" are printed.
                Editor edtr = pmApp.DocumentManager.MdiActiveDocument.Editor;
                foreach (KeyValuePair<string, string> relation in dict)
                {
                    edtr.WriteMessage(string.Format("\n {0} - {1}", relation.Key, relation.Value));
                }
            }
            catch { }
        }

        /// <summary>
        /// Walks one reference file recursively: reads it from disk into a side database, builds
        /// its own graph, and records each direct child against this node's name. A child already
        /// recorded is not walked again, so a circular attachment ends there.
        /// </summary>
        public void AnalyseXref(ref XrefGraphNode node, ref Dictionary<string, string> relations)
        {
            // CADDoc is fetched but the walk below works only on side databases read from disk,
            // not on the active drawing.
            Document CADDoc = pmApp.DocumentManager.MdiActiveDocument;
            // The path comes from the node's resolved database, so callers must pass only nodes
            // whose Database is non-null. The filters in both loops ensure this.
            string filepath = node.Database.Filename;
            // Children found in this file are recorded with this reference name as their parent.
            string rootNodeXref = node.Name;
            // A side database with no default objects and no document. It is read from the node's
            // file path and disposed when this call returns, after every deeper call has finished,
            // so one side database is open for each level of depth at a time.
            using (Database nestedXrefDWG = new Database(false, true))
            {
                // Read the XRef
                nestedXrefDWG.ReadDwgFile(filepath, FileOpenMode.OpenForReadAndWriteNoShare, false, "");

                // Build an XRef graph of all XRefs contained in current XRef
                nestedXrefDWG.ResolveXrefs(true, false);

                // Inside this file the graph is rebuilt the same way as for the open drawing:
                // references resolved, graph taken in a transaction that is committed without
                // changes.
                XrefGraph graph;
                using (Transaction trans = nestedXrefDWG.TransactionManager.StartTransaction())
                {
                    graph = nestedXrefDWG.GetHostDwgXrefGraph(true);

                    trans.Commit();
                }

                // Analyse for each XRef in graph
                for (int i = 0; i < graph.NumNodes; i++)
                {
                    // The same filter as for the open drawing: the node for this file itself is
                    // skipped by comparing file names, nested nodes are left to the deeper calls,
                    // and nodes without a database are passed over.
                    XrefGraphNode xGNode = graph.GetXrefNode(i);
                    if ((xGNode.Database?.Filename.Equals(filepath) == false) && (xGNode.IsNested == false))
                    {
                        // The child is recorded before its own subtree is walked.
                        bool walked = relations.ContainsKey(xGNode.Name);
                        // The parent is overwritten even when the name is already present, but
                        // only a new name is walked. For example, with A attaching B and B
                        // attaching C, walking A records B→A and walks B, which records C→B. If C
                        // attached B again, B→C would be written but B would not be walked a
                        // second time, which ends the cycle.
                        relations[xGNode.Name] = rootNodeXref;
                        // analyse xref
                        if (!walked)
                            AnalyseXref(ref xGNode, ref relations);
                    }
                }
            }

        }

        /// <summary>
        /// Takes a macro target and a function name, then any number of free-text lines that are
        /// wrapped into an XML request, turned into a parameter list and passed to RunMacro. The
        /// Session flag makes the command run in application context rather than within one
        /// document.
        /// </summary>
        [CommandMethod("FenraTraReciever", CommandFlags.Session)]
        public void FenraTraReciever()
        {
            // Prompts go to the active document's editor, so the command needs an open document.
            Document doc = pmApp.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;

            try
            {
                // Use a PromptStringOptions object to prompt the user for a string
                // that allows spaces (as PromptResult object) 
                PromptStringOptions pso = new PromptStringOptions("\nProvide a string: ") { AllowSpaces = true };
                // The first answer becomes the engine passed to RunMacro and the second the
                // function name. Both prompts leave AllowSpaces at its default, so a space ends
                // each of these answers. Only the later lines use pso, which allows spaces.
                PromptResult pr = ed.GetString("\nProvide a string: ");

                if (pr.Status != PromptStatus.OK)
                {
                    // If the user exited (or other error), just notify user and exit.
                    ed.WriteMessage("No string was provided\n");
                    return;
                }

                PromptResult prTR = ed.GetString("\nProvide a string: ");

                if (prTR.Status != PromptStatus.OK)
                {
                    // If the user exited (or other error), just notify user and exit.
                    ed.WriteMessage("No string was provided\n");
                    return;
                }

                // The first content line is read before the XML header is built. The loop below
                // reads the rest.
                PromptResult prLine = ed.GetString(pso);

                // For example, the lines "<A>1</A>" and "<B/>" produce <FenraTra>, <Transaction>,
                // <Aliasname>FenraTraReciever</Aliasname>, <Import>, then those two lines, then
                // the closing tags, each on its own line. Lines are inserted exactly as typed,
                // with no escaping.
                string xmlrequest = "<FenraTra>\n"+
               "<Transaction>\n" +
               "<Aliasname>FenraTraReciever</Aliasname>\n" +
               "<Import>\n";

                // Loop while user input is successful
                while (prLine.Status == PromptStatus.OK)
                {
                    // Using the OK status, we can access the input as string...
                    string textID = prLine.StringResult;
                  
                    // add custom commands
                    if (textID.Length <= 0) break;
                    // Each accepted line is appended with a newline, so the order of the lines in
                    // the request follows the order they were typed.
                    xmlrequest += textID+"\n";
    
                    // get next line
                    pso = new PromptStringOptions("\nProvide a string: ") { AllowSpaces = true };
                    // A fresh options object is made each round. The loop ends on a cancelled
                    // prompt or, through the length check, on an empty answer.
                    prLine = ed.GetString(pso);

                }

                xmlrequest += "</Import>\n" +
                "</Transaction>\n" +
              "</FenraTra>\n";


                // Created here if Initialize has not set it yet, and the XML configuration is read
                // before first use.
                if (this.iUtilities == null)
                {
                    this.iUtilities = new CXPlmUtilities();
                    this.iUtilities.ReadXmlConfigurationFiles();
                }

               
                // The request string is parsed into the parameter list sent to the macro. The
                // alias name given here matches the Aliasname element in the request.
                CalroTec.IParameterList parlst = this.iUtilities.GetXmlParameterListFromXMLString(xmlrequest,"FenraTraReciever", null);
                CalroTec.IParameterList outparlst = new CalroTec.CParameterList();
                // The engine, the function and the parsed list are echoed before the call, so the
                // command line shows what was sent even if the macro fails.
                ed.WriteMessage("\nCommand got following parameters: {0} and {1} and {2}\n", pr.StringResult, prTR.StringResult,parlst.toXMLString());
                // outparlst starts empty, and this command does not read it after the call.
                this.iUtilities.RunMacro(pr.StringResult, prTR.StringResult, ref parlst, ref outparlst);
            }
            catch (System.Exception e)
            {
                // Any failure while prompting, parsing or running the macro ends here in a message
                // box, and nothing further is done.
                System.Windows.Forms.MessageBox.Show("Error in XPLMRECIVER " + e.ToString(), "FenteRio");
            }

            return;
        }

        /// <summary>
        /// Plots every layout except model space into one multi-sheet output through a fixed PDF
        /// device and ISO A4 media, each sheet scaled to fit and centered. BACKGROUNDPLOT is forced
        /// to 0 for the run and put back at the end.
        /// </summary>
        [CommandMethod("mplot7")]
        public static void MultiSheetPlot6()
        {
            Document doc = pmApp.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            Database db = doc.Database;

            // Started outside the try; the using block below disposes it. It is only read from and
            // never committed.
            Transaction tr = db.TransactionManager.StartTransaction();

            // The old value is saved so it can be restored after the plot, whether it succeeded or
            // an exception was caught.
            object origBackgroundPlot = pmApp.GetSystemVariable("BACKGROUNDPLOT");

            // Setting it to 0 makes the publish engine plot in the foreground, so the page loop
            // below runs to completion before the command returns.
            pmApp.SetSystemVariable("BACKGROUNDPLOT", 0);

            try
            {
                using (tr)
                {

                    BlockTable bt = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);
                    PlotInfo pi = new PlotInfo();
                    PlotInfoValidator piv = new PlotInfoValidator();

                    // With matching enabled, the validator may pick the closest media the device
                    // offers when the requested name differs.
                    piv.MediaMatchingPolicy = MatchingPolicy.MatchEnabled;

                    // Only one plot job can run at a time. If another is running, a message is
                    // printed and nothing is plotted.
                    if (PlotFactory.ProcessPlotState == ProcessPlotState.NotPlotting)
                    {
                        // The device file name and the media name are passed to
                        // SetPlotConfigurationName for every sheet.
                        string dwfName = "AutoCAD PDF (High Quality Print).pc3";
                        string style = "ISO_A4_(297.00_x_210.00_MM)";

                        using (PlotEngine pe = PlotFactory.CreatePublishEngine())
                        {
                            ObjectIdCollection ids = new ObjectIdCollection();



                            // Every block table record is checked; only layout records are
                            // collected.
                            foreach (ObjectId btrId in bt)
                            {
                                BlockTableRecord btr = (BlockTableRecord)tr.GetObject(btrId, OpenMode.ForRead);
                                // IsLayout is true for model space and for each paper-space
                                // layout. Comparing the upper-cased names leaves model space out
                                // whatever its case, so only paper-space layouts are collected.
                                if (btr.IsLayout && btr.Name.ToUpper() != BlockTableRecord.ModelSpace.ToUpper())
                                    ids.Add(btrId);
                            }

                            // ids.Count sets how many sheets the dialog expects. false marks the
                            // dialog as not being a preview, and true shows it.
                            using (PlotProgressDialog ppd = new PlotProgressDialog(false, ids.Count, true))
                            {
                                int numSheet = 1;

                                // Loop through the array of layout names
                                foreach (ObjectId btrId in ids)
                                {
                                    // Each layout is opened read-only through its block record's
                                    // LayoutId.
                                    BlockTableRecord btr = (BlockTableRecord)tr.GetObject(btrId, OpenMode.ForRead);
                                    Layout lo = (Layout)tr.GetObject(btr.LayoutId, OpenMode.ForRead);
                                    // New plot settings are filled from a copy of the layout's own
                                    // settings, so the overrides below do not change the layout
                                    // stored in the drawing.
                                    PlotSettings ps = new PlotSettings(lo.ModelType);

                                    ps.CopyFrom(lo);

                                    PlotSettingsValidator psv = PlotSettingsValidator.Current;

                                    // Extents plot type with a standard scale of "scale to fit",
                                    // centered: each sheet fills the A4 page as far as its
                                    // proportions allow.
                                    psv.SetPlotType(ps, Autodesk.AutoCAD.DatabaseServices.PlotType.Extents);
                                    psv.SetUseStandardScale(ps, true);
                                    psv.SetStdScaleType(ps, StdScaleType.ScaleToFit);
                                    psv.SetPlotCentered(ps, true);
                                    // Device and media are set on each sheet's settings copy, so
                                    // every page of the document uses the same device.
                                    psv.SetPlotConfigurationName(ps, dwfName, style);

                                    // The layout is made current before validation, and the
                                    // override settings replace the layout's own for this plot
                                    // only.
                                    pi.Layout = btr.LayoutId;
                                    LayoutManager.Current.CurrentLayout = lo.LayoutName;
                                    pi.OverrideSettings = ps;

                                    // Validation fills in the device and media details the plot
                                    // engine needs. It runs for every sheet, before the sheet is
                                    // begun.
                                    piv.Validate(pi);

                                    // Dialog setup, BeginPlot and BeginDocument happen once, on
                                    // the first sheet, because BeginDocument takes a PlotInfo that
                                    // is only ready once the first sheet has been validated.
                                    if (numSheet == 1)
                                    {

                                        ppd.set_PlotMsgString(PlotMessageIndex.DialogTitle, "Custom Plot Progress");
                                        ppd.set_PlotMsgString(PlotMessageIndex.CancelJobButtonMessage, "Cancel Job");
                                        ppd.set_PlotMsgString(PlotMessageIndex.CancelSheetButtonMessage, "Cancel Sheet");
                                        ppd.set_PlotMsgString(PlotMessageIndex.SheetSetProgressCaption, "Sheet Set Progress");
                                        ppd.set_PlotMsgString(PlotMessageIndex.SheetProgressCaption, "Sheet Progress");

                                        // Overall progress runs from 0 to 100 and is advanced once
                                        // per sheet at the end of the loop.
                                        ppd.LowerPlotProgressRange = 0;
                                        ppd.UpperPlotProgressRange = 100;
                                        ppd.PlotProgressPos = 0;

                                        // Let's start the plot, at last
                                        ppd.OnBeginPlot();
                                        ppd.IsVisible = true;
                                        // BeginDocument follows with the document name, one copy
                                        // and plot-to-file set, writing to the fixed output path
                                        // given there.
                                        pe.BeginPlot(ppd, null);


                                        // We'll be plotting a single document
                                        pe.BeginDocument(pi, doc.Name, null, 1, true, @"c:\tmp\test-multi-sheet");

                                    }



                                    // Start the sheet
                                    ppd.set_PlotMsgString(PlotMessageIndex.SheetName, doc.Name.Substring(doc.Name.LastIndexOf(@"\") + 1) + " - sheet " + numSheet + " of " + ids.Count);

                                    // The sheet caption uses the file name after the last
                                    // backslash. For example, "C:\dwg\Plan.dwg" with three layouts
                                    // gives "Plan.dwg - sheet 1 of 3".
                                    ppd.OnBeginSheet();
                                    ppd.LowerSheetProgressRange = 0;
                                    ppd.UpperSheetProgressRange = 100;
                                    ppd.SheetProgressPos = 0;


                                    PlotPageInfo ppi = new PlotPageInfo();
                                    // The third argument is true only on the final sheet. With
                                    // three layouts it is false, false, true.
                                    pe.BeginPage(ppi, pi, (numSheet == ids.Count), null);
                                    // Graphics for the page are produced between
                                    // BeginGenerateGraphics and EndGenerateGraphics. Sheet
                                    // progress is set to 50 in between.
                                    pe.BeginGenerateGraphics(null);
                                   

                                    ppd.SheetProgressPos = 50;

                                    pe.EndGenerateGraphics(null);

                                    // Finish the sheet
                                    pe.EndPage(null);
                                    // Set to 100 only after EndPage, so the sheet bar completes
                                    // once the page has been finished.
                                    ppd.SheetProgressPos = 100;
                                    ppd.OnEndSheet();

                                    numSheet++;

                                    // This is integer division. With three sheets each step adds
                                    // 33, reaching 99 before the final assignment sets 100. With
                                    // more than 100 sheets the step is 0.
                                    ppd.PlotProgressPos += 100 / ids.Count;
                                }



                                // Finish the document
                                pe.EndDocument(null);

                                //Finish the plot
                                ppd.PlotProgressPos = 100;
                                // The dialog is told the plot ended before the engine's EndPlot,
                                // the reverse of the order used at the start.
                                ppd.OnEndPlot();
                                pe.EndPlot(null);
                            }

                        }
                    }
                    else
                    {
                        // The same path is taken when the process is already plotting, for example
                        // during a background plot.
                        ed.WriteMessage("\nAnother plot is in progress.");
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Any exception is printed to the command line in full. The restore below still
                // runs.
                ed.WriteMessage(ex.ToString());

            }

            // Reached after success and after a caught exception alike.
            pmApp.SetSystemVariable("BACKGROUNDPLOT", origBackgroundPlot);

        }


        [CommandMethod("AcadVersion")]
        public static void ShowAcadVersion()
        {
            // Only the major and minor parts of the host's version are printed.
            Version v = pmApp.Version;
            Editor ed = pmApp.DocumentManager.MdiActiveDocument.Editor;
            ed.WriteMessage("\nAcad Version: {0}.{1}", v.Major, v.Minor);
        }

        /// <summary>
        /// Adds this assembly's folder to TRUSTEDPATHS by typing the variable name and its new
        /// value through acedCommandS.
        /// </summary>
        [CommandMethod("SetTRUSTEDPATHforxPLMAddin")]
        public void SetTrustedPaths()
        {
            try
            {
                // The assembly's directory, not the file, is the path that gets added.
                string path = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);

                // The "as" cast gives null when the variable is not a string. That is handled like
                // an empty value, so only the add-in folder is set.
                string trusted = pmApp.GetSystemVariable("TRUSTEDPATHS") as string;
                if (!string.IsNullOrEmpty(trusted))
                {
                    // For example, an existing value "C:\a" with the add-in in D:\addin gives
                    // "C:\a;D:\addin". Each run appends the folder again, even when it is already
                    // listed.
                    path = trusted + ";" + path;
                }

                // The variable name and the joined path are typed as the command and its answer.
                // Any failure of the call shows the message below.
                acedCommandS(5005, "TRUSTEDPATHS", 5005, path, 5005, "", 5005, "", 5000);
            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.SetTrustedPaths " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        /// <summary>
        /// Writes a subkey for this add-in under the host's Applications key in HKEY_LOCAL_MACHINE,
        /// so the process needs write access there.
        /// </summary>
        [CommandMethod("RegisterFenteRio")]
        public void RegisterMyApp()
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine;

                // The host's product key path below HKEY_LOCAL_MACHINE. The Applications key is
                // opened beneath it.
                string productRootKey = HostApplicationServices.Current.MachineRegistryProductRootKey;

                string appName = Appname;
                // Applications is opened writable so a subkey can be added. OpenSubKey returns
                // null for a missing key, and the chained call then throws into the message box
                // below.
                rKey = rKey.OpenSubKey(productRootKey).OpenSubKey("Applications", true);
                // An existing subkey with exactly this name, compared case-sensitively, ends the
                // method, so a second run changes nothing.
                foreach (string s in rKey.GetSubKeyNames())
                {
                    if (s.Equals(appName))
                    {
                        rKey.Close();
                        return;
                    }
                }

                // The LOADER value is this assembly's full path, so moving the assembly needs a
                // fresh registration.
                string DllPath = System.Reflection.Assembly.GetExecutingAssembly().Location;

                // The subkey is created only after the scan above found no match, and all four
                // values are written into it.
                RegistryKey subKey = rKey.CreateSubKey(appName);
                subKey.SetValue("DESCRIPTION", appName, RegistryValueKind.String);
                subKey.SetValue("LOADCTRLS", 14, RegistryValueKind.DWord);
                subKey.SetValue("LOADER", DllPath, RegistryValueKind.String);
                subKey.SetValue("MANAGED", 1, RegistryValueKind.DWord);

                // Closes the Applications key after the values are written. On the early return
                // above it is closed there instead.
                rKey.Close();
            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.RegisterMyApp " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        [CommandMethod("UnregisterFenteRio")]
        public void UnregisterMyApp()
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine;

                string productRootKey = HostApplicationServices.Current.MachineRegistryProductRootKey;

                string appName = Appname;
                // Opened writable, as the delete below needs. A missing product or Applications
                // key throws into the message box.
                rKey = rKey.OpenSubKey(productRootKey).OpenSubKey("Applications", true);
                foreach (string s in rKey.GetSubKeyNames())
                {
                    // Matched ignoring case, unlike the check in RegisterMyApp. The whole subkey
                    // with its values is deleted. If nothing matches, the method does nothing.
                    if (s.Equals(appName, StringComparison.OrdinalIgnoreCase))
                    {
                        rKey.DeleteSubKeyTree(appName);
                        rKey.Close();
                        return;
                    }
                }
            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.UnregisterMyApp " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        /// <summary>
        /// Called by the host when it loads the extension. Each step first stores its name in
        /// position, so the message box names the step that threw. The remaining steps are skipped
        /// after a failure.
        /// </summary>
        public void Initialize()
        {
            string position="start";
            try
            {
                position = "new Eventblock()";
                // One flag object shared by every DocumentHolder and every ribbon button handler.
                // It starts set to true, and a button click clears it when its actions finish.
                this.blockDocumentChangeEvent = new Eventblock();
                
                position = "blockDocumentChangeEvent.blockEvent = true";
                this.blockDocumentChangeEvent.blockEvent = true;

                position = "new SolmeTro.CXPlmUtilities()";
                // An existing utilities object is kept. Otherwise one is created and its XML
                // configuration read.
                if (this.iUtilities == null)
                {
                    this.iUtilities = new CXPlmUtilities();
                    this.iUtilities.ReadXmlConfigurationFiles();
                }

                position = "SolmeTro.CXPlmComApplication fenratraApp";
                position = "iFactory = new SolmeTro.CXPlmClassFactory()";
                // The factory's Create is called here, before the configuration is read again and
                // the document holders are built.
                SolmeTro.CXPlmClassFactory iFactory = new SolmeTro.CXPlmClassFactory();
                position = "fenratraApp = iFactory.Create()";
                iFactory.Create();

                position = "iUtilities.ReadXmlConfigurationFiles()";
                // The configuration is read again unconditionally, so a newly created utilities
                // object reads it twice.
                this.iUtilities.ReadXmlConfigurationFiles();

                position = "blockDocumentChangeEvent.iUtilities = iUtilities";
                // The flag and all holders use this same utilities object, so configuration read
                // once is seen everywhere.
                this.blockDocumentChangeEvent.iUtilities = iUtilities;

                // init
                position = "m_pProgIDs = new List<string>()";
                // Starts empty. Engine names are added when menu files are read, so events sent
                // before that reach no engine.
                m_pProgIDs = new List<string>();

                position = "controller = new Dictionary<Autodesk.AutoCAD.ApplicationServices.Document, DocumentHolder>()";
                // A DocumentHolder is made for each document already open at load time, and each
                // gets references to the shared engine list, utilities and flag. Later documents
                // are added in DocumentManager_DocumentActivated.
                this.controller = new Dictionary<Document, DocumentHolder>();
                foreach (Document doc in pmApp.DocumentManager)
                {
                    position = "controller.Add";
                    controller.Add(doc, new DocumentHolder(doc, ref m_pProgIDs, ref iUtilities, ref blockDocumentChangeEvent));
                }
                position = "Idle += new EventHandler(Application_OnIdle)";
                // The Idle and QuitWillStart handlers are hooked last, after the holders exist.
                Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle += new EventHandler(Application_OnIdle);
                position = "QuitWillStart += new EventHandler(Application_QuitWillStart)";
                Autodesk.AutoCAD.ApplicationServices.Core.Application.QuitWillStart += new EventHandler(Application_QuitWillStart);
            }
            catch (System.Exception e)
            {
                // The failing step and the full exception are shown; Initialize itself does not
                // throw to the host.
                System.Windows.Forms.MessageBox.Show("Error at position: "+position+" in FenteRio.CXPlmAddin.Initialize " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        /// <summary>
        /// Empty: nothing is unhooked or released when the host ends the extension.
        /// </summary>
        public void Terminate()
        {
        }

        /// <summary>
        /// Ribbon item-initialized handler: it builds the tabs from the menu files, skipping tabs
        /// whose titles already exist.
        /// </summary>
        private void ComponentManager_ItemInitialized(object sender, RibbonItemEventArgs e)
        {
            CreateRibbonMenu();
        }

        // New Document was opened - new Database created
        private void app_NewDrawing()
        {
            // Adds one DocumentActivated subscription. That handler removes one subscription of
            // itself after its first call, so only the next activation is caught.
            try
            {

                pmApp.DocumentManager.DocumentActivated += new DocumentCollectionEventHandler(DocumentManager_DocumentActivated);
            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.app_NewDrawing " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        // new Document was saved / safed as - document changed
        private void app_EndSave(string FileName)
        {
            // Same as app_NewDrawing: the next activated document gets a DocumentHolder if it has
            // none.
            try
            {
                pmApp.DocumentManager.DocumentActivated += new DocumentCollectionEventHandler(DocumentManager_DocumentActivated);
            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.app_EndSave " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        /// <summary>
        /// Gives an activated document a DocumentHolder if it has none, then removes one
        /// subscription of itself. A known document is left as it is, so each document keeps a
        /// single holder.
        /// </summary>
        private void DocumentManager_DocumentActivated(object sender, DocumentCollectionEventArgs e)
        {
            try
            {
                if (e.Document != null)
                {
                    if (!this.controller.ContainsKey(e.Document))
                    {
                        // new Document was acticated - create a new DocumentHolder
                        this.controller.Add(e.Document, new DocumentHolder(e.Document, ref m_pProgIDs, ref this.iUtilities, ref this.blockDocumentChangeEvent));
                    }
                }

                // Removing with a new delegate works because delegates for the same method and
                // target compare equal. Each removal takes away one of possibly several
                // subscriptions.
                pmApp.DocumentManager.DocumentActivated -= new DocumentCollectionEventHandler(DocumentManager_DocumentActivated);
            }
            catch (System.Exception e2)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.DocumentManager_DocumentActivated " + e2.Message + " " + e2.ToString(), "FenteRio");
            }

            return;
        }

        // new Document was opened or created in AutoCAD
        private void DocumentManager_DocumentToBeCreated(
          object sender, DocumentCollectionEventArgs e
        )
        {
            try
            {
                // The property with this name switches the created-document event on or off.
                string aliasname = "AutoCADEvent_DocumentCreatedNotify";
                if (this.iUtilities == null)
                {
                    this.iUtilities = new CXPlmUtilities();
                    this.iUtilities.ReadXmlConfigurationFiles();
                }

                bool ok;
                // bool.TryParse accepts "true" in any case. A missing value or any other text
                // counts as false.
                if (!bool.TryParse(this.iUtilities.GetProperty(aliasname), out ok))
                {
                    ok = false;
                }

                // Only drawings that are not yet saved to a named file are queued.
                if ((ok) && !e.Document.IsNamedDrawing)
                {
                    this.m_lastCreatedDocuments.Add(e.Document);
                    // The event is sent on the next Idle, once the document exists and the host is
                    // free. Each queued document adds one subscription, and each run of the
                    // handler removes one and empties the queue.
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle += new EventHandler(this.OnDocumentActivatedAfterDocumentCreation);
                }
            }
            catch (System.Exception e2)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.DocumentManager_DocumentToBeCreated " + e2.Message + " " + e2.ToString(), "FenteRio");
            }
        }

        /// <summary>
        /// Sends the document-created event to every engine for each queued document. The input
        /// list carries the Document object as field ModelDoc, plus an "Events" structure with
        /// EventName set to AutoCADEvent_DocumentCreatedNotify.
        /// </summary>
        private void OnDocumentActivatedAfterDocumentCreation(object sender, EventArgs e)
        {
            // Removed first, so this handler runs once per subscription rather than on every Idle.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle -= new EventHandler(this.OnDocumentActivatedAfterDocumentCreation);

            foreach (Document doc in this.m_lastCreatedDocuments)
            {
                if (doc != null)
                {
                    // The engine count is read once per document, before the engines are called.
                    int count = this.m_pProgIDs.Count();

                    for (int i = 0; i < count; i++)
                    {
                        // Fresh lists are built for each engine call, so one engine's output never
                        // reaches the next.
                        CalroTec.IParameterList parlst = new CalroTec.CParameterList();
                        CalroTec.IParameterList outparlst = new CalroTec.CParameterList();

                        CalroTec.IFieldCollection outerfc = new CalroTec.CFieldCollection();
                        CalroTec.IStructureCollection outerstrcl;

                        CalroTec.IStructure strc = new CalroTec.CStructure();
                        outerstrcl = new CalroTec.CStructureCollection();

                        CalroTec.IField fld = new CalroTec.CField();

                        fld.Name = "ModelDoc";
                        fld.Value = doc;
                        outerfc.Add(fld);
                        parlst.FieldCollection = outerfc;


                        fld = new CalroTec.CField();
                        fld.Name = "EventName";
                        fld.Value = "AutoCADEvent_DocumentCreatedNotify";
                        strc.Name = "Events";
                        strc.Add(fld);
                        outerstrcl.Add(strc);
                        parlst.StructureCollection = outerstrcl;

                        // The value "extern" sends the call through a new COM service object. Any
                        // other value uses the utilities object. Both get the engine name and the
                        // function handleEvent.
                        if (iUtilities.GetProperty("AutoCADScriptEngine") == "extern")
                        {
                            XPlmComService.CGlobalService globalService = new XPlmComService.CGlobalService();
                            CalroTec.IParameterList inparalist = parlst;
                            CalroTec.IParameterList outparalist = outparlst;
                            globalService.RunMacro(this.m_pProgIDs.ElementAt(i), "handleEvent", ref inparalist, ref outparalist);
                        }
                        else
                        {
                            iUtilities.RunMacro(this.m_pProgIDs.ElementAt(i), "handleEvent", ref parlst, ref outparlst);
                        }
                    }
                }
            }

            // Emptied only after every document and engine has been handled. An exception above
            // leaves the queue filled.
            this.m_lastCreatedDocuments.Clear();

        }

        // A document will be destroyed
        private void DocumentManager_DocumentToBeDestroyed(
          object sender, DocumentCollectionEventArgs e
        )
        {
            // Releases a closing document's holder before dropping it from the map. A document
            // with no holder is ignored.
            try
            {
                if (e.Document != null)
                {
                    if (this.controller.ContainsKey(e.Document))
                    {
                        // destroy is called while the holder is still in the map. Remove follows
                        // only if destroy returns normally.
                        this.controller[e.Document].destroy();
                        this.controller.Remove(e.Document);
                    }
                }
            }
            catch (System.Exception e2)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.DocumentManager_DocumentToBeDestroyed " + e2.Message + " " + e2.ToString(), "FenteRio");
            }

            return;
        }

        /// <summary>
        /// Reads the engine names from every menu file listed in AutoCADMenuFiles (';'-separated,
        /// relative to &lt;FenraTraRootDir&gt;\xml), then, if AutoCADEvent_StartNotify is "true" in
        /// any case, sends that event to every engine. An engine that returns a "Language" field
        /// switches the ribbon to that language and rebuilds the existing tabs.
        /// </summary>
        private void AddinStart()
        {
            // A failure anywhere below that is not caught by an inner handler ends in the last
            // message box, and the ribbon is not built.
            try
            {
                string aliasname = "AutoCADEvent_StartNotify";

                // If reading the flag throws, the error is shown but menu reading goes on.
                // eventString stays null, so no start event is sent.
                string eventString = null;
                try
                {
                    // test if autocad document was created
                    eventString = iUtilities.GetProperty(aliasname);
                }
                catch (System.Exception e1)
                {
                    System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.AddinStart getProperty " + aliasname + " errormessage " + e1.Message + " full: " + e1.ToString(), "FenteRio");
                }

                // read menufiles
                    string autocadmenufiles = this.iUtilities.GetProperty("AutoCADMenuFiles");
                    // Without menu files no engine names are read, no event is sent, and
                    // CreateRibbonMenu below finds nothing to build.
                    if (!String.IsNullOrEmpty(autocadmenufiles))
                    {
                        string[] menufilenames = autocadmenufiles.Split(new Char[] { ';' });

                        foreach (string autocadmenufile in menufilenames)
                        {
                            // Each name is read relative to the xml folder under FenraTraRootDir.
                            // For example, "FenraTraAutoCADFooAddin.xml" gives
                            // <root>\xml\FenraTraAutoCADFooAddin.xml.
                            readEnginenames(this.iUtilities.GetEnv("FenraTraRootDir") + "\\xml\\" + autocadmenufile);
                        }

                        if (eventString != null)
                        {
                            // Compared after lowering both sides, so "TRUE" and "True" both match
                            // and anything else does not.
                            if (eventString.ToLower() == "True".ToLower())
                            {
                                long j = 0;
                                // The count is taken before the loop, so the engines listed by the
                                // menu reading above are the ones that get the event.
                                long s = this.m_pProgIDs.Count();
                                for (j = 0; j < s; j++)
                                {
                                    CalroTec.IParameterList parlst = new CalroTec.CParameterList();
                                    CalroTec.IParameterList outparlst = new CalroTec.CParameterList();

                                    CalroTec.IStructureCollection outerstrcl;

                                    CalroTec.IStructure strc = new CalroTec.CStructure();
                                    outerstrcl = new CalroTec.CStructureCollection();

                                    CalroTec.IField fld = new CalroTec.CField();
                                    fld.Name = "EventName";
                                    fld.Value = aliasname;
                                    strc.Name = "Events";
                                    strc.Add(fld);
                                    outerstrcl.Add(strc);
                                    // The input list holds only the "Events" structure with
                                    // EventName. No document field is sent for this event.
                                    parlst.StructureCollection = outerstrcl;

                                    try
                                    {

                                        if (iUtilities.GetProperty("AutoCADScriptEngine") == "extern")
                                        {
                                            XPlmComService.CGlobalService globalService = new XPlmComService.CGlobalService();
                                            CalroTec.IParameterList inparalist = parlst;
                                            CalroTec.IParameterList outparalist = outparlst;
                                            // Each engine gets its own try block, so one failing
                                            // engine shows a message and the others are still
                                            // called.
                                            globalService.RunMacro(this.m_pProgIDs.ElementAt((int)j), "handleEvent", ref inparalist, ref outparalist);

                                        }
                                        else
                                        {
                                            iUtilities.RunMacro(this.m_pProgIDs.ElementAt((int)j), "handleEvent", ref parlst, ref outparlst);

                                        }
                                        // Any engine may answer with a Language field. If several
                                        // answer, the last one's language stays, and the tabs are
                                        // rebuilt once for each answer.
                                        if (outparlst.FieldCollection.getItemByName("Language") != null)
                                        {
                                            string extralanguage_tmp = outparlst.FieldCollection.getItemByName2("Language");
                                            this.extralanguage = extralanguage_tmp;
                                            // The rebuild passes a non-empty remove value, so tabs
                                            // already on the ribbon with matching titles are
                                            // cleared and refilled in the new language.
                                            CreateRibbonMenuRecreate();
                                        }
                                    }
                                    catch (System.Exception e2)
                                    {
                                        System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.AddinStart RunMacro " + aliasname + " errormessage " + e2.Message + " full: " + e2.ToString(), "FenteRio");
                                    }
                                }
                            }
                        }
                    }
                    // Runs after the event, so tabs not yet on the ribbon are built in any
                    // language an engine set. Tabs already present are skipped.
                    CreateRibbonMenu();
            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.AddinStart " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        /// <summary>
        /// Sends AutoCADEvent_ExitNotify to every engine when that property is "true" in any case.
        /// There is no try block per engine, so a failing engine ends the loop and shows one
        /// message.
        /// </summary>
        private void AddinExit()
        {
            try
            {
                string aliasname = "AutoCADEvent_ExitNotify";

                // The exit flag is read here; a missing value skips the event.
                string eventString = iUtilities.GetProperty(aliasname);
                if (eventString != null)
                {
                    if (eventString.ToLower() == "True".ToLower())
                    {
                        long j = 0;
                        // Engines are the names collected while the menus were read, called in
                        // list order.
                        long s = this.m_pProgIDs.Count();
                        for (j = 0; j < s; j++)
                        {
                            CalroTec.IParameterList parlst = new CalroTec.CParameterList();
                            CalroTec.IParameterList outparlst = new CalroTec.CParameterList();

                            CalroTec.IStructureCollection outerstrcl;

                            CalroTec.IStructure strc = new CalroTec.CStructure();
                            outerstrcl = new CalroTec.CStructureCollection();

                            CalroTec.IField fld = new CalroTec.CField();
                            fld.Name = "EventName";
                            fld.Value = aliasname;
                            strc.Name = "Events";
                            strc.Add(fld);
                            outerstrcl.Add(strc);
                            parlst.StructureCollection = outerstrcl;
                            if (iUtilities.GetProperty("AutoCADScriptEngine") == "extern")
                            {
                                XPlmComService.CGlobalService globalService = new XPlmComService.CGlobalService();
                                CalroTec.IParameterList inparalist = parlst;
                                CalroTec.IParameterList outparalist = outparlst;
                                globalService.RunMacro(this.m_pProgIDs.ElementAt((int)j), "handleEvent", ref inparalist, ref outparalist);
                            }
                            else
                            {
                                iUtilities.RunMacro(this.m_pProgIDs.ElementAt((int)j), "handleEvent", ref parlst, ref outparlst);
                            }
                        }
                    }
                }

            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.AddinExit " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        // readout the configuration of the ribbonmenues

        private void CreateRibbonMenuRecreate()
        {
            // Does the same walk as CreateRibbonMenu, but passes pdm as the remove argument. For
            // "FenraTraAutoCADFooAddin.xml", remove is "Foo", so existing tabs with matching
            // titles are refilled. Only for a file named exactly "FenraTraAutoCADAddin.xml" is it
            // empty, and that file behaves as in CreateRibbonMenu.
            try
            {
                // create the ribbon menues
                string autocadmenufiles = this.iUtilities.GetProperty("AutoCADMenuFiles");
                if (!String.IsNullOrEmpty(autocadmenufiles))
                {
                    // Names are taken as written between the ';' separators; no spaces are
                    // trimmed.
                    string[] menufilenames = autocadmenufiles.Split(new Char[] { ';' });

                    // read menufiles
                    foreach (string autocadmenufile in menufilenames)
                    {
                        // The menu file name without "FenraTraAutoCAD" and "Addin.xml" is passed on
                        // as pdm; for example "FenraTraAutoCADFooAddin.xml" becomes "Foo".
                        string pdm = autocadmenufile.Replace("FenraTraAutoCAD", "");
                        pdm = pdm.Replace("Addin.xml", "");
                        CreateMenues(this.iUtilities.GetEnv("FenraTraRootDir") + "\\xml\\" + autocadmenufile, this.iUtilities, pdm, pdm);
                    }
                }
            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.CreateRibbonMenuRecreate " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        /// <summary>
        /// Builds tabs from every menu file with an empty remove value: only titles not yet on the
        /// ribbon get a tab, so a second run adds nothing.
        /// </summary>
        private void CreateRibbonMenu()
        {
            try
            {
                // create the ribbon menues
                string autocadmenufiles = this.iUtilities.GetProperty("AutoCADMenuFiles");
                if (!String.IsNullOrEmpty(autocadmenufiles))
                {
                    string[] menufilenames = autocadmenufiles.Split(new Char[] { ';' });

                    // read menufiles
                    foreach (string autocadmenufile in menufilenames)
                    {
                        string pdm = autocadmenufile.Replace("FenraTraAutoCAD", "");

                        pdm = pdm.Replace("Addin.xml", "");
                        // pdm is computed the same way as in the rebuild, but only the empty
                        // string reaches the remove parameter.
                        CreateMenues(this.iUtilities.GetEnv("FenraTraRootDir") + "\\xml\\" + autocadmenufile, this.iUtilities, pdm,"");
                    }

                }

            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.CreateRibbonMenu " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }

        /// <summary>
        /// Reads one menu file only to learn its engine name, which the reader returns through the
        /// ref argument. The button dictionary it returns is dropped.
        /// </summary>
        private void readEnginenames(String configfile)
        {
            string m_writeEngine = "";
            // The configured language is used here even when an engine has set extralanguage.
            string language = iUtilities.GetProperty("Language");
            try
            {
                XaddinReader reader = new XaddinReader();

                reader.XmlButtonReaderAddin(configfile, language, ref m_writeEngine);

                // Duplicates are skipped, so several menu files naming the same engine lead to one
                // event call per engine.
                if (!m_pProgIDs.Contains(m_writeEngine))
                {

                    m_pProgIDs.Add(m_writeEngine);

                }
            }
            catch (System.Exception e)
            {
                // A read failure is shown for that file alone. The remaining menu files are still
                // read by the caller.
                System.Windows.Forms.MessageBox.Show("Error at reading buttondefinition in " + configfile + ": " + e.Message + " " + e.ToString(), "FenteRio");
            }


        }

        /// <summary>
        /// Builds ribbon tabs from one menu file. With an empty remove, tabs whose title already
        /// exists are skipped and new ones are appended to the ribbon. With a non-empty remove, an
        /// existing tab with that title is reused and its panels cleared before refilling.
        /// </summary>
        private void CreateMenues(
                    string configfile,
                    IXPlmUtilities iUtilities,string pdm,string remove
        )
        {
            try
            {


                // check if autoCAD can be called
                // try to read commandbars
                Acad.AcadMenuGroups acadmenugroups;
                try
                {
                     // The menu groups are fetched through COM as a check that the host can be
                     // called. If that throws, nothing is built and no engine name is added.
                     acadmenugroups = (Acad.AcadMenuGroups)Autodesk.AutoCAD.ApplicationServices.Application.MenuGroups;
                }
                catch
                {
                    // Could not use commandbars
                    return;
                }

                XaddinReader reader = new XaddinReader();

                System.Collections.Generic.Dictionary<string, System.Collections.Generic.Dictionary<string, string>> dict = null;

                string writeEngine = "";
                string language = iUtilities.GetProperty("Language");
                // A language returned by an engine at start overrides the configured one for both
                // button and ribbon definitions.
                if (this.extralanguage.Length > 0)
                {
                    language = this.extralanguage;
                }

                try
                {
                    // dict maps a button's internalName to its attributes, and the engine name
                    // comes back through writeEngine. If reading fails, dict stays null and the
                    // first button lookup below throws into the outer handler.
                    dict = reader.XmlButtonReaderAddin(configfile, language, ref writeEngine);
                    if (!m_pProgIDs.Contains(writeEngine))
                    {

                        m_pProgIDs.Add(writeEngine);

                    }
                }
                catch (System.Exception e)
                {
                    System.Windows.Forms.MessageBox.Show("Error at reading buttondefinition in " + configfile + ": " + e.Message + " " + e.ToString(), "FenteRio");
                }
                // Tabs are built only when the ribbon palette set and the ribbon control both
                // exist; otherwise only the engine name is recorded.
                if (Autodesk.AutoCAD.Ribbon.RibbonServices.RibbonPaletteSet != null)
                {
                    RibbonControl ribbonControl = ComponentManager.Ribbon;

                    if (ribbonControl != null)
                    {

                        // Tab title → panel title → list of rows. Each row maps item names either
                        // to one button's attributes or, for names starting with
                        // RibbonSplitButton, to a map of keys to button attributes.
                        System.Collections.Generic.Dictionary<string, System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<System.Collections.Generic.Dictionary<string, object>>>> dict3 = null;
                        try
                        {
                            dict3 = reader.XmlRibbonReaderAddin(configfile, language, "Drawing");
                        }
                        catch (System.Exception e)
                        {
                            System.Windows.Forms.MessageBox.Show("Error at reading ribbondefinition in " + configfile + ": " + e.Message + " " + e.ToString(), "FenteRio");
                        }
                        // read configuration from file
                        if (dict3 != null)
                        {
                            // read ribboncreation configuration
                            bool isActive;
                            // Defaults to true when the property is missing or not a bool. When
                            // true, each tab built here is set active.
                            if (!bool.TryParse(this.iUtilities.GetProperty("AutoCADAactiveNewRibbonTabsAfterInsert"), out isActive))
                            {
                                isActive = true;
                            }

                            foreach (string mainTabName in dict3.Keys)
                            {
                                // A new tab object is made for every title and replaced by an
                                // existing tab only in refill mode.
                                RibbonTab tab = new RibbonTab();

                                // The loop does not stop at the first match, so if several tabs
                                // share the title the last match is the one used.
                                bool isnewribbon = true;
                                // check if tab with caption exists
                                foreach (RibbonTab r in ribbonControl.Tabs)
                                {

                                    if (r.Title == mainTabName)
                                    {
                                        if (remove.Length == 0)
                                        {
                                            isnewribbon = false;
                                        }
                                        else
                                        {
                                            tab = r;
                                        }
                                    }
                                }

                                if (isnewribbon)
                                {

                                    tab.Title = mainTabName;
                                    // For example, title "Foo" gets Id "FooTAB". A reused tab is
                                    // renamed to the same values.
                                    tab.Id = mainTabName + "TAB";


                                    if (remove.Length == 0)
                                    {
                                        ribbonControl.Tabs.Add(tab);
                                    }
                                    else
                                    {
                                        // In refill mode the existing panels are removed, so
                                        // panels from the earlier build do not stay next to the
                                        // new ones.
                                        tab.Panels.Clear();
                                    }

                                    System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<System.Collections.Generic.Dictionary<string, object>>> panelList = dict3[mainTabName];
                                    foreach (string subtabname in panelList.Keys)
                                    {
                                        System.Collections.Generic.List<System.Collections.Generic.Dictionary<string, object>> buttonlist = panelList[subtabname];
                                        // Each panel starts with one row panel. Items are stacked
                                        // in it with a row break after each, until the row ends.
                                        RibbonPanelSource RibbonPanelSource = new RibbonPanelSource();
                                        RibbonPanelSource.Title = subtabname;
                                        RibbonPanel ribbonPanel = new RibbonPanel();
                                        ribbonPanel.Source = RibbonPanelSource;
                                        tab.Panels.Add(ribbonPanel);
                                        RibbonRowPanel ribbonrowpanel = new RibbonRowPanel();

                                        RibbonPanelSource.Items.Add(ribbonrowpanel);


                                        //creates the buttons in the Ribbon Panel Group
                                        foreach (System.Collections.Generic.Dictionary<string, object> buttondict in buttonlist)
                                        {
                                            foreach (string subbuttonlistname in buttondict.Keys)
                                            {
                                                // Any item name starting with this prefix is treated
                                                // as a split button whose value is a map of entries.
                                                if (subbuttonlistname.StartsWith("RibbonSplitButton"))
                                                {
                                                    RibbonSplitButton listbutton = new RibbonSplitButton();
                                                    listbutton.ShowText = true;
                                                    if (listbutton != null)
                                                    {
                                                        ribbonrowpanel.Items.Add(listbutton);
                                                        ribbonrowpanel.Items.Add(new RibbonRowBreak());
                                                    }

                                                    System.Collections.Generic.Dictionary<string, System.Collections.Generic.Dictionary<string, string>> subbuttondict = (Dictionary<string, System.Collections.Generic.Dictionary<string, string>>)buttondict[subbuttonlistname];

                                                    // Holds the entry chosen as the displayed one, if
                                                    // any.
                                                    RibbonButton currentbutton = null;
                                                    // get first button
                                                    string firstelement = subbuttondict.Keys.ElementAt(0);
                                                    // The first entry in enumeration order only picks
                                                    // the current button. Its internalName is looked up
                                                    // in dict, and that definition's "current" value is
                                                    // matched against the other entries' keys. The first
                                                    // entry itself never becomes a button. For example,
                                                    // with entries k0, k1 and k2 where k0's definition
                                                    // says current = "k2", k1 and k2 are added and k2
                                                    // becomes Current.
                                                    System.Collections.Generic.Dictionary<string, string> firstbuttondict = subbuttondict[firstelement];

                                                    string currentElement = string.Empty;
                                                    // If the first entry has no definition or no
                                                    // "current" value, currentElement stays empty and
                                                    // the control keeps its default current item.
                                                    if (dict.ContainsKey(firstbuttondict["internalName"]))
                                                    {
                                                        System.Collections.Generic.Dictionary<string, string> internalbuttondict = dict[firstbuttondict["internalName"]];
                                                        if (internalbuttondict.ContainsKey("current"))
                                                        {
                                                            currentElement = internalbuttondict["current"];
                                                        }
                                                    }
                                                    foreach (string fnextkey in subbuttondict.Keys)
                                                    {
                                                        if (firstelement != fnextkey)
                                                        {
                                                            System.Collections.Generic.Dictionary<string, string> subbtndict = subbuttondict[fnextkey];
                                                            // Entries without a usable definition come back null
                                                            // and are left out of the split list.
                                                            RibbonButton currentButton = this.CreateRibbonButton(subbtndict, dict, iUtilities, writeEngine);
                                                            if (currentButton != null)
                                                            {
                                                                if ((currentElement != string.Empty) && (currentElement == fnextkey))
                                                                {
                                                                    currentbutton = currentButton;
                                                                }

                                                                listbutton.Items.Add(currentButton);
                                                            }
                                                        }
                                                    }



                                                    // Current is set only when the named entry produced
                                                    // a button.
                                                    if (currentbutton != null)
                                                    {
                                                        listbutton.Current = currentbutton;
                                                    }
                                                }
                                                else
                                                {
                                                    // Any other item name holds one button's attributes.
                                                    // It gets its own line in the row, followed by a row
                                                    // break.
                                                    System.Collections.Generic.Dictionary<string, string> dictionary = (System.Collections.Generic.Dictionary<string, string>)buttondict[subbuttonlistname];
                                                    RibbonButton button = CreateRibbonButton(dictionary, dict, iUtilities, writeEngine);

                                                    if (button != null)
                                                    {
                                                        ribbonrowpanel.Items.Add(button);
                                                        ribbonrowpanel.Items.Add(new RibbonRowBreak());
                                                    }
                                                }

                                            }
                                            // Dictionary Equals compares references, so this tests
                                            // whether this row is the list's last object. Between
                                            // rows a separator and a new row panel are added; none
                                            // follows the last row.
                                            if (!buttondict.Equals(buttonlist.Last()))
                                            {
                                                ribbonrowpanel = new RibbonRowPanel();
                                                RibbonPanelSource.Items.Add(new RibbonSeparator());
                                                RibbonPanelSource.Items.Add(ribbonrowpanel);
                                            }
                                        }
                                    }
                                    // Applied after the tab is filled. Tabs skipped because they
                                    // already exist are not touched.
                                    if (isActive)
                                    {
                                        tab.IsActive = true;
                                    }

                                }
                            }

                        }



                    }
                }
            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.CreateMenues " + e.Message + " " + e.ToString(), "FenteRio");
            }
        }
        /// <summary>
        /// Returns a button only when the item's internalName has an entry in the button
        /// definitions and that entry has displayName. Otherwise it returns null and the caller
        /// leaves the item out. rcdict must contain internalName, or the indexer throws.
        /// </summary>
        private RibbonButton CreateRibbonButton(System.Collections.Generic.Dictionary<string, string> rcdict, System.Collections.Generic.Dictionary<string, System.Collections.Generic.Dictionary<string, string>> buttonlist, SolmeTro.IXPlmUtilities iUtilities,string enginename)
        {
            RibbonButton rb = null;

            if (buttonlist.ContainsKey(rcdict["internalName"]))
            {
                // The definition looked up by internalName supplies the text, icons, size,
                // callback and every field later sent to the macros.
                System.Collections.Generic.Dictionary<string, string> btndict = buttonlist[rcdict["internalName"]];

                rb = new RibbonButton();

                if (btndict.ContainsKey("toolTipText"))
                {
                    // toolTipText becomes the description shown for the button.
                    rb.Description = btndict["toolTipText"];
                }

                // GroupName carries the engine name. executeButton uses it as the engine when the
                // definition has no scriptengine.
                rb.GroupName = enginename;

                if (btndict.ContainsKey("displayName"))
                {


                    rb.Text = btndict["displayName"];


                    rb.ShowText = true;

                    rb.ShowImage = true;


                    // Icons are looked up under <FenraTraRootDir>\graphics; a missing file just
                    // leaves the image empty.
                    if (btndict.ContainsKey("standardIcon") && System.IO.File.Exists(iUtilities.GetEnv("FenraTraRootDir") + "\\graphics\\" + btndict["standardIcon"]))
                    {

                        // Icons are loaded from <FenraTraRootDir>\graphics\<name>. The existence
                        // check above keeps BitmapFrame.Create from being given a missing file.
                        Uri myUri1 = new Uri(iUtilities.GetEnv("FenraTraRootDir") + "\\graphics\\" + btndict["standardIcon"], UriKind.RelativeOrAbsolute);

                        rb.Image = BitmapFrame.Create(myUri1);

                    }
                    if (btndict.ContainsKey("largeIcon") && System.IO.File.Exists(iUtilities.GetEnv("FenraTraRootDir") + "\\graphics\\" + btndict["largeIcon"]))
                    {

                        Uri myUri2 = new Uri(iUtilities.GetEnv("FenraTraRootDir") + "\\graphics\\" + btndict["largeIcon"], UriKind.RelativeOrAbsolute);

                        rb.LargeImage = BitmapFrame.Create(myUri2);
                    }


                    // Any size value starting with "large" in any case, such as "Large", gives a
                    // large vertical button. Anything else, or no size, stays standard.
                    rb.Size = RibbonItemSize.Standard;
                    if (btndict.ContainsKey("size"))
                    {
                        if (btndict["size"].ToLower().StartsWith("large"))
                        {
                            rb.Size = RibbonItemSize.Large;
                            rb.Orientation = System.Windows.Controls.Orientation.Vertical;
                        }
                    }

                    // Every button gets its own handler holding this definition, the shared flag
                    // and the utilities object.
                    rb.CommandHandler = new RibbonCommandHandler(ref this.blockDocumentChangeEvent, ref btndict, ref iUtilities);
                    if (btndict.ContainsKey("callback"))
                    {
                        // The callback becomes CommandParameter, which executeButton passes as the
                        // function name. Without it the main engine call is skipped.
                        rb.CommandParameter = btndict["callback"];
                    }
                    return rb;
                }
            }
            return null;
        }

        /// <summary>
        /// Runs a button's actions on a click. Execute moves the work into application context,
        /// where executeButton builds a parameter list from the button's definition and calls the
        /// configured engines.
        /// </summary>
        public class RibbonCommandHandler : ICommand
        {
            /// <summary>
            /// The same flag object as the add-in's, so setting it here is seen by every
            /// DocumentHolder.
            /// </summary>
            private readonly Eventblock blockDocumentEvent;
            /// <summary>
            /// The definition passed in from CreateRibbonButton. Every key becomes a field sent to
            /// the macros.
            /// </summary>
            private readonly System.Collections.Generic.Dictionary<string, string> m_buttondict;
            private IXPlmUtilities iUtilities;
            [DllImport("accore.dll", EntryPoint = "acedCmdS", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
            private static extern int acedCmdS(IntPtr vlist);

            public RibbonCommandHandler(
              ref Eventblock blockEvent, ref System.Collections.Generic.Dictionary<string, string> buttondict, ref IXPlmUtilities utils
            )
            {
                this.blockDocumentEvent = blockEvent;

                this.m_buttondict = buttondict;

                this.iUtilities = utils;
            }

            /// <summary>
            /// Always true, so the ribbon never disables the button.
            /// </summary>
            public bool CanExecute(object parameter)
            {
                return true;
            }

            public event EventHandler CanExecuteChanged;

            /// <summary>
            /// Order of actions: the native command if "command" is set, then the pre-callback, the
            /// main callback and the post-callback. The flag is set before these actions and
            /// cleared after them, even when an error is caught.
            /// </summary>
            public void executeButton(object pButton)
            {
                try
                {
                    // The clicked button supplies GroupName, the fallback engine, and
                    // CommandParameter, the main function name.
                    Autodesk.Windows.RibbonButton RibbonButton = pButton as Autodesk.Windows.RibbonButton;

                    CalroTec.IParameterList parlst = new CalroTec.CParameterList();
                    CalroTec.IParameterList outparlst = new CalroTec.CParameterList();

                    foreach (string key in this.m_buttondict.Keys)
                    {
                        // Every definition key and value becomes a field of the input list, so
                        // each callback sees the whole definition, for example its internalName
                        // and callback.
                        parlst.FieldCollection.AddField(key, this.m_buttondict[key]);
                    }

                    // Lock the event
                    this.blockDocumentEvent.blockEvent = true;

                    // Errors from the command or the main call end here. The post-callback is then
                    // skipped, but the flag is still cleared.
                    try
                    {
                        Editor ed = pmApp.DocumentManager.MdiActiveDocument.Editor;
                        if (this.m_buttondict.ContainsKey("ExecuteMacro"))
                        {
                            string aliasname = this.m_buttondict["ExecuteMacro"];

                            if (this.m_buttondict.ContainsKey("param"))
                            {
                                string param = this.m_buttondict["param"];
                            }
                        }
                        // show nativ AutoCAD command
                        if (this.m_buttondict.ContainsKey("command"))
                        {
                            string command = this.m_buttondict["command"];
                            Acad.AcadApplication acad = (Acad.AcadApplication)pmApp.AcadApplication;
                            if (this.m_buttondict.ContainsKey("param"))
                            {
                                string param = this.m_buttondict["param"];
                                acad.ActiveDocument.SendCommand(command + " " + param + " \n");
                            }
                            else
                            {
                                acad.ActiveDocument.SendCommand(command + " \n");
                            }
                        }
                        // Read once per click; "extern" sends every call of this click through a
                        // new COM service object.
                        string autoCADScriptEngine = iUtilities.GetProperty("AutoCADScriptEngine");
                        // call script engine
                        if (this.m_buttondict.ContainsKey("prescriptengine"))
                        {
                            // The pre-callback runs only when both prescriptengine and precallback
                            // are set. A failure shows a message, and the main call still runs.
                            string scriptengine = this.m_buttondict["prescriptengine"];
                            try
                            {
                                if (this.m_buttondict.ContainsKey("precallback"))
                                {
                                    string callback = this.m_buttondict["precallback"];
                                    if (autoCADScriptEngine == "extern")
                                    {
                                        XPlmComService.CGlobalService globalService = new XPlmComService.CGlobalService();
                                        CalroTec.IParameterList inparalist = parlst;
                                        CalroTec.IParameterList outparalist = outparlst;
                                        // The same list objects are handed to every callback of
                                        // one click.
                                        globalService.RunMacro(scriptengine, callback, ref inparalist, ref outparalist);
                                    }
                                    else
                                    {
                                        this.iUtilities.RunMacro(scriptengine, callback, ref parlst, ref outparlst);
                                    }
                                }
                            }
                            catch (System.Exception e)
                            {
                                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.executeButton RunMacro " + scriptengine + " " + RibbonButton.CommandParameter.ToString() + "E: " + e.Message + " " + e.ToString(), "FenteRio");
                            }
                        }

                        // scriptengine names the engine for the main call; without it, the engine
                        // name stored in GroupName is used. Either way the call needs a
                        // CommandParameter.
                        if (this.m_buttondict.ContainsKey("scriptengine"))
                        {
                            string scriptengine = this.m_buttondict["scriptengine"];

                            if (RibbonButton.CommandParameter != null)
                            {
                                if (autoCADScriptEngine == "extern")
                                {
                                    XPlmComService.CGlobalService globalService = new XPlmComService.CGlobalService();
                                    CalroTec.IParameterList inparalist = parlst;
                                    CalroTec.IParameterList outparalist = outparlst;
                                    globalService.RunMacro(scriptengine, RibbonButton.CommandParameter.ToString(), ref inparalist, ref outparalist);
                                }
                                else
                                {
                                    this.iUtilities.RunMacro(scriptengine, RibbonButton.CommandParameter.ToString(), ref parlst, ref outparlst);
                                }
                            }
                        }
                        else
                        {
                            if (RibbonButton.CommandParameter != null)
                            {
                                if (autoCADScriptEngine == "extern")
                                {
                                    XPlmComService.CGlobalService globalService = new XPlmComService.CGlobalService();
                                    CalroTec.IParameterList inparalist = parlst;
                                    CalroTec.IParameterList outparalist = outparlst;
                                    globalService.RunMacro(RibbonButton.GroupName, RibbonButton.CommandParameter.ToString(), ref inparalist, ref outparalist);
                                }
                                else
                                {
                                    this.iUtilities.RunMacro(RibbonButton.GroupName, RibbonButton.CommandParameter.ToString(), ref parlst, ref outparlst);
                                }
                            }
                        }

                        // The post-callback follows the same rules as the pre-callback and runs
                        // only if the main call did not throw.
                        if (this.m_buttondict.ContainsKey("postscriptengine"))
                        {
                            string scriptengine = this.m_buttondict["postscriptengine"];
                            try
                            {
                                if (this.m_buttondict.ContainsKey("postcallback"))
                                {
                                    string callback = this.m_buttondict["postcallback"];
                                    if (autoCADScriptEngine == "extern")
                                    {
                                        XPlmComService.CGlobalService globalService = new XPlmComService.CGlobalService();
                                        CalroTec.IParameterList inparalist = parlst;
                                        CalroTec.IParameterList outparalist = outparlst;
                                        globalService.RunMacro(scriptengine, callback, ref inparalist, ref outparalist);
                                    }
                                    else
                                    {
                                        this.iUtilities.RunMacro(scriptengine, callback, ref parlst, ref outparlst);
                                    }
                                }
                            }
                            catch (System.Exception e)
                            {
                                System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.executeButton RunMacro " + scriptengine + " " + RibbonButton.CommandParameter.ToString() + "E: " + e.Message + " " + e.ToString(), "FenteRio");
                            }
                        }
                    }
                    catch (System.Exception e)
                    {
                        System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.executeButton RunMacro " + RibbonButton.GroupName + " " + RibbonButton.CommandParameter.ToString() + "E: " + e.Message + " " + e.ToString(), "FenteRio");
                    }
                }
                catch (System.Exception e)
                {
                    // Reached only if building the parameter list fails, before the flag is set.
                    // The flag is still cleared below.
                    System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.executeButton " + e.Message + " " + e.ToString(), "FenteRio");
                }

                // Release the lock
                this.blockDocumentEvent.blockEvent = false;
            }

            /// <summary>
            /// The ribbon passes the clicked button as the parameter. Any other parameter type is
            /// ignored.
            /// </summary>
            public void Execute(object parameter)
            {
                try
                {
                    if (parameter is Autodesk.Windows.RibbonButton)
                    {
                        ExecuteInApplicationContextCallback eic = new ExecuteInApplicationContextCallback(this.executeButton);


                        // executeButton runs in application context rather than inside a
                        // document's command, the same context as the session command above.
                        pmApp.DocumentManager.ExecuteInApplicationContext(eic, parameter);
                    }



                }
                catch (System.Exception e)
                {
                    System.Windows.Forms.MessageBox.Show("Error in FenteRio.CXPlmAddin.Execute " + e.Message + " " + e.ToString(), "FenteRio");
                }
            }
        }

        /// <summary>
        /// Unnamed documents waiting for the created event. DocumentToBeCreated adds to it, and the
        /// next Idle sends the events and empties it.
        /// </summary>
        private System.Collections.Generic.List<Document> m_lastCreatedDocuments;


    }
}
