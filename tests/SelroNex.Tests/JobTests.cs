/*
 * Calls CAutoCADUtil through env.Acad in the same way the AutoCAD connector calls it, against
 * drawings that Env sets up in its folder, with Env.Doc as the open main.dwg. Results are read
 * back through IXPlmDocument trees whose ParameterList holds plain fields and named structures,
 * through the Database objects of Env.Doc, or from saved files via Env.Read and File.ReadAllText.
 * Env.Fields builds a field collection from name and value pairs. Child finds a direct child by
 * its ModelName field, and WidthFactors collects the width factors of the NAME{10} attributes on
 * TITLE references.
 */
using System;
using System.IO;
using System.Linq;
using AcadStandIn;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using CalroTec;
using XPlmAutoCADConnector;
using Xunit;

namespace SelroNex.Tests
{
    /// <summary>CAutoCADUtil's jobs, called as the AutoCAD connector calls them.</summary>
    public class JobTests
    {
        /// <summary>
        /// Child searches direct children only and returns null when none matches, so
        /// Assert.NotNull on it serves as an existence check.
        /// </summary>
        private static IXPlmDocument Child(IXPlmDocument d, string modelName) =>
            d.Children.Cast<IXPlmDocument>().FirstOrDefault(c => c.ParameterList.FieldCollection.getItemByName2("ModelName") == modelName);

        [Fact]
        public void ReferenceTreeHoldsXrefsNestedXrefsAndAttachments()
        {
            using (var env = new Env())
            {
                // getChildren builds the tree for the active drawing; the root carries the full
                // path, HAS_ATTACHMENTS = "1" and the summary info in its CustomProperties
                // structure.
                IXPlmDocument root = env.Acad.getChildren();
                Assert.Equal(env.P("main.dwg"), root.ParameterList.FieldCollection.getItemByName2("XRefFullName"));
                Assert.Equal("1", root.ParameterList.FieldCollection.getItemByName2("HAS_ATTACHMENTS"));
                Assert.Equal("Main", root.ParameterList.getStructure("CustomProperties").getFieldByName("Title").StringValue);
                IXPlmDocument part = Child(root, "part.dwg");
                Assert.Equal("part author", part.ParameterList.getStructure("CustomProperties").getFieldByName("Author").StringValue);
                // The nested xref appears under part.dwg and not under the root.
                Assert.NotNull(Child(part, "sub.dwg"));
                // The image, PDF, spreadsheet and CSV attachments each appear as a direct child of
                // the root.
                foreach (string a in new[] { "logo.png", "spec.pdf", "sheet.xlsx", "parts.csv" }) Assert.NotNull(Child(root, a));
            }
        }

        [Fact]
        public void TraverseModelGivesTheDrawingWithItsXrefs()
        {
            using (var env = new Env())
            {
                // Called with default options; ModelDispatch holds the very document object that
                // was passed in.
                IXPlmDocument head = env.Acad.TraverseModel(Env.Doc, new CAutoCADTraverseOptions());
                Assert.Same(Env.Doc, head.ParameterList.FieldCollection.getItemByName("ModelDispatch").Value);
                IXPlmDocument part = Child(head, "part.dwg");
                Assert.Equal(env.P("part.dwg"), part.ParameterList.FieldCollection.getItemByName2("ModelFullName"));
                Assert.NotNull(Child(part, "sub.dwg"));
            }
        }

        [Fact]
        public void BomFromTableGoesToTheXrefAndLeftoversToBomDocuments()
        {
            using (var env = new Env())
            {
                // Table mode finds the table by the search string "BOM", reads column names from
                // row 0, and takes part names from the PARTNAME column.
                var o = new CAutoCADTraverseOptions { BOMType = "Table", SearchString = "BOM", DefinitionRow = 0, PartnameColumn = "PARTNAME" };
                IXPlmDocument bom = env.Acad.TraverseBOM("", o);
                // A row whose part name matches an xref fills that xref's BOMParameters (QTY 2),
                // while a row matching no xref becomes a document of its own, named by the part
                // name (bolt, QTY 4).
                IXPlmDocument part = bom.Children.Cast<IXPlmDocument>().First(c => c.ParameterList.FieldCollection.getItemByName2("XRefFullName") == env.P("part.dwg"));
                Assert.Equal("2", part.ParameterList.getStructure("BOMParameters").getFieldByName("QTY").StringValue);
                IXPlmDocument bolt = Child(bom, "bolt");
                Assert.Equal("4", bolt.ParameterList.getStructure("BOMParameters").getFieldByName("QTY").StringValue);
            }
        }

        [Fact]
        public void BomFromTableKeepsTheFirstRowOfAPartListedTwice()
        {
            using (var env = new Env())
            {
                // The linked table is pointed at a CSV that lists bolt twice, with 4 and then 5;
                // the first row is kept, so QTY is 4.
                File.WriteAllText(env.P("parts3.csv"), "POS;PARTNAME;QTY\n1;bolt;4\n2;bolt;5\n");
                env.Acad.ReplaceAttachmentReferences(env.P("main.dwg"), Env.Fields("parts.csv", env.P("parts3.csv")));
                var o = new CAutoCADTraverseOptions { BOMType = "Table", SearchString = "BOM", DefinitionRow = 0, PartnameColumn = "PARTNAME" };
                IXPlmDocument bom = env.Acad.TraverseBOM("", o);
                Assert.Equal("4", Child(bom, "bolt").ParameterList.getStructure("BOMParameters").getFieldByName("QTY").StringValue);
            }
        }

        [Fact]
        public void BomFromAttributeBlocksStartingWithTheSearchString()
        {
            using (var env = new Env())
            {
                // AttributeDefinition mode reads blocks whose names start with "POS"; parts
                // matching an xref go under that xref (QTY 2), and screw becomes a separate
                // document with QTY 6.
                var o = new CAutoCADTraverseOptions { BOMType = "AttributeDefinition", SearchString = "POS", SearchFunction = "starts", PartnameColumn = "PARTNAME" };
                IXPlmDocument bom = env.Acad.TraverseBOM("", o);
                IXPlmDocument part = bom.Children.Cast<IXPlmDocument>().First(c => c.ParameterList.FieldCollection.getItemByName2("XRefFullName") == env.P("part.dwg"));
                Assert.Equal("2", part.ParameterList.getStructure("BOMParameters").getFieldByName("QTY").StringValue);
                Assert.Equal("6", Child(bom, "screw").ParameterList.getStructure("BOMParameters").getFieldByName("QTY").StringValue);
            }
        }

        [Fact]
        public void InsertAttachesTheDrawingAsXrefAtZeroOrWhereTheUserDrags()
        {
            // Env is given "10,20" as typed input, so that the drag prompt receives that point.
            using (var env = new Env("10,20\n"))
            {
                // The xref appears in the reference tree under its file name, and its block takes
                // the upper-cased name "NEWPART".
                env.Acad.Insert(Env.Doc, env.P("newpart.dwg"), true);
                Assert.NotNull(Child(env.Acad.getChildren(), "newpart.dwg"));
                env.Acad.Insert(Env.Doc, env.P("newpart.dwg"), false);
                Database db = Env.Doc.Database;
                var refs = ((BlockTableRecord)((BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead))["NEWPART"].GetObject(OpenMode.ForRead)).GetBlockReferenceIds(true, false);
                // The insert made with false takes the typed point, so one NEWPART reference must
                // sit at X 10, Y 20.
                Assert.Contains(refs.Cast<ObjectId>(), id => ((BlockReference)id.GetObject(OpenMode.ForRead)).Position.X == 10 && ((BlockReference)id.GetObject(OpenMode.ForRead)).Position.Y == 20);
            }
        }

        [Fact]
        public void BlockNamesAndAttributesAreRead()
        {
            using (var env = new Env())
            {
                IFieldCollection names = env.Acad.GetBlockNames();
                Assert.NotNull(names.getItemByName("TITLE"));
                // GetBlockNames leaves out the model space block.
                Assert.Null(names.getItemByName("*Model_Space"));
                Assert.Equal("4711", env.Acad.GetBlockAttributes("TITLE").getItemByName2("NUMBER"));
                // GetBlockAttributes3 returns one document per TITLE reference, one for each
                // layout, and the names are sorted so the check does not depend on the order
                // returned.
                IXPlmDocumentCollection refs = env.Acad.GetBlockAttributes3(env.P("main.dwg"), "TITLE");
                Assert.Equal(2, refs.Count);
                Assert.Equal(new[] { "Layout1", "Layout2" }, refs.Cast<IXPlmDocument>().Select(d => d.ParameterList.FieldCollection.getItemByName2("LayoutName")).OrderBy(x => x));
                Assert.Equal("ACME", refs[1].ParameterList.FieldCollection.getItemByName2("COMPANY"));
            }
        }

        [Fact]
        public void BlockAttributesAreSetOnAllLayoutsOrOnNamedOnesWithTheWidthShrunkToTheTagsLimit()
        {
            using (var env = new Env())
            {
                env.Acad.SetBlockAttributesAllLayouts("TITLE", true, Env.Fields("NUMBER", "99"));
                // Env.Attributes reports each layout's value as "layout=value" joined by ";", and
                // here both layouts got 99.
                Assert.Equal("Layout1=99;Layout2=99", Env.Attributes(Env.Doc.Database, "TITLE", "NUMBER"));
                // Only Layout2 is written, and the tag NAME{10} caps the visible length, so the
                // 24-character name gets a width factor of 10/24, about 0.416667.
                env.Acad.SetBlockAttributes3(env.P("main.dwg"), "TITLE", false, "Layout2", Env.Fields("NUMBER", "7", "NAME{10}", "A very long drawing name"));
                Assert.Equal("Layout1=99;Layout2=7", Env.Attributes(Env.Doc.Database, "TITLE", "NUMBER"));
                var widths = WidthFactors(Env.Doc.Database);
                Assert.Equal(10.0 / "A very long drawing name".Length, widths.Min(), 6);
                // a drawing that is not open is changed and saved over itself
                env.Acad.SetBlockAttributes3(env.P("holder.dwg"), "TITLE", true, null, Env.Fields("NUMBER", "2"));
                // Env.Read loads the saved file from disk, showing that the closed drawing was
                // written back.
                Assert.Equal("Layout1=2", Env.Attributes(Env.Read(env.P("holder.dwg")), "TITLE", "NUMBER"));
            }
        }

        /// <summary>
        /// Returns null if the object behind BlockTableId is not a BlockTable; otherwise it walks
        /// every TITLE reference's attributes.
        /// </summary>
        private static double[] WidthFactors(Database db) =>
            db.BlockTableId.GetObject(OpenMode.ForRead) is BlockTable bt
                ? ((BlockTableRecord)bt["TITLE"].GetObject(OpenMode.ForRead)).GetBlockReferenceIds(true, false).Cast<ObjectId>()
                    .SelectMany(id => ((BlockReference)id.GetObject(OpenMode.ForRead)).AttributeCollection.Cast<ObjectId>())
                    .Select(a => (AttributeReference)a.GetObject(OpenMode.ForRead)).Where(a => a.Tag == "NAME{10}").Select(a => a.WidthFactor).ToArray()
                : null;

        [Fact]
        public void DeleteBlocksErasesTheDetectedBlocksOnTheLayoutOnly()
        {
            using (var env = new Env())
            {
                // The detection matches TITLE blocks, and the layout argument limits erasing to
                // Layout1, so Layout2's block keeps 4711.
                Assert.True(env.Acad.DeleteBlocks(env.P("main.dwg"), RuleTests.Detection("TITLE", false, "", false), "Layout1"));
                Assert.Equal("Layout2=4711", Env.Attributes(Env.Doc.Database, "TITLE", "NUMBER"));
            }
        }

        [Fact]
        public void DrawingTemplatesAreTheBlockReferencesOfModelAndPaperSpace()
        {
            using (var env = new Env())
            {
                // GetDrawingTemplates lists block reference names from model space and from the
                // paper layouts alike.
                IFieldCollection t = env.Acad.GetDrawingTemplates(false);
                foreach (string b in new[] { "PART", "BOM", "POS1", "TITLE", "FRAME_A3", "STAMP" }) Assert.NotNull(t.getItemByName(b));
            }
        }

        [Fact]
        public void PropertiesAreReadAndSetInOpenAndClosedDrawingsAndWrittenToAFile()
        {
            using (var env = new Env())
            {
                IStructureCollection props = env.Acad.GetProperties(Env.Doc);
                // GetProperties gives a single structure holding the custom properties, Material
                // among them.
                Assert.Equal("Steel", props.Cast<IStructure>().Single().getFieldByName("Material").StringValue);
                IStructureCollection set = new CStructureCollectionClass();
                set.Add(new CStructureClass { Name = "CustomProperties", FieldCollection = Env.Fields("Title", "New title", "Material", "Alu") });
                // Only the fields passed in are written: Title changes, while Author, which is not
                // in the set, stays "me".
                env.Acad.SetProperties(Env.Doc, set);
                Assert.Equal("New title", Env.Doc.Database.SummaryInfo.Title);
                Assert.Equal("me", Env.Doc.Database.SummaryInfo.Author);
                // SetProperties2 takes the new fields together with the current ones read by
                // GetProperties.
                env.Acad.SetProperties2(Env.Doc, "CustomProperties", Env.Fields("Subject", "S"), env.Acad.GetProperties(Env.Doc).Cast<IStructure>().Single().FieldCollection);
                Assert.Equal("S", Env.Doc.Database.SummaryInfo.Subject);
                // SetProperties3 writes into the closed part.dwg on disk, again leaving its Author
                // untouched.
                env.Acad.SetProperties3(env.P("part.dwg"), set);
                Assert.Equal("New title", Env.Read(env.P("part.dwg")).SummaryInfo.Title);
                Assert.Equal("part author", Env.Read(env.P("part.dwg")).SummaryInfo.Author);

                env.Acad.GetPropertiesToFile(env.P("props.xml"));
                object none = null;
                // The XML written by GetPropertiesToFile is parsed back for the CustomProperties
                // structure; the last argument is passed by reference as null.
                IParameterList read = new SolmeTro.CXPlmUtilitiesClass().GetXmlParameterListFromXMLString(File.ReadAllText(env.P("props.xml")), "CustomProperties", ref none);
                Assert.Equal("Alu", read.getStructure("CustomProperties").getFieldByName("Material").StringValue);
            }
        }

        [Fact]
        public void PropertiesCoreRunsAutoCADAsCoreConsoleOnAScript()
        {
            using (var env = new Env())
            {
                string acad = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "acad.exe");
                // The executable is looked up in the test base folder, and the script is written
                // next to the drawing under its base name, part.scr.
                env.Acad.GetPropertiesCore(env.P("part.dwg"), env.P("core.xml"), acad);
                Assert.Contains("GETPROPERTIES", File.ReadAllText(env.P("part.scr")));
                // Secure loading stays on in the launched AutoCAD.
                Assert.DoesNotContain("SECURELOAD", File.ReadAllText(env.P("part.scr")));
                // The properties written by that run land in core.xml.
                Assert.Contains("part author", File.ReadAllText(env.P("core.xml")));
            }
        }

        [Fact]
        public void ReferencedDocumentsAreRepathedInAClosedDrawing()
        {
            using (var env = new Env())
            {
                // Each pair maps a referenced file name to its new full path; missing.dwg is
                // included along with the image and the PDF.
                IFieldCollection refs = Env.Fields("missing.dwg", env.P("newpart.dwg"), "logo.png", env.P("logo2.png"), "spec.pdf", env.P("spec2.pdf"));
                env.Acad.ReplaceReferencedDocument(env.P("holder.dwg"), refs);
                string saved = File.ReadAllText(env.P("holder.dwg"));
                // The saved file text holds the new Path values, which shows that the closed
                // drawing was rewritten.
                Assert.Contains("Path=\"" + env.P("newpart.dwg") + "\"", saved);
                Assert.Contains("Path=\"" + env.P("logo2.png") + "\"", saved);
                Assert.Contains("Path=\"" + env.P("spec2.pdf") + "\"", saved);
            }
        }

        [Fact]
        public void AttachmentReferencesAreRepathedAndLinkedTablesRefreshed()
        {
            using (var env = new Env())
            {
                env.Acad.ReplaceAttachmentReferences(env.P("main.dwg"), Env.Fields("logo.png", env.P("logo2.png"), "parts.csv", env.P("parts2.csv")));
                Database db = Env.Doc.Database;
                var images = (DBDictionary)RasterImageDef.GetImageDictionary(db).GetObject(OpenMode.ForRead);
                // The raster image definition "logo" now points at logo2.png.
                Assert.Equal(env.P("logo2.png"), ((RasterImageDef)images.GetAt("logo").GetObject(OpenMode.ForRead)).SourceFileName);
                var bom = (BlockTableRecord)((BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead))["BOM"].GetObject(OpenMode.ForRead);
                var table = (Table)bom.GetBlockReferenceIds(true, false)[0].GetObject(OpenMode.ForRead);
                // The BOM table linked to parts.csv was refreshed from parts2.csv, so row 1,
                // column 1 reads "nut".
                Assert.Equal("nut", table.Cells[1, 1].Contents[0].TextString);
            }
        }

        [Fact]
        public void XrefsOfTheCurrentDrawingAreReloadedFromDisk()
        {
            using (var env = new Env())
            {
                // part.dwg is overwritten on disk with a new title before reloading.
                File.WriteAllText(env.P("part.dwg"), "<Drawing><Summary Title='Changed part'/></Drawing>");
                env.Acad.ReloadXrefsCurDrawing();
                IXPlmDocument part = Child(env.Acad.getChildren(), "part.dwg");
                // After the reload, the child's properties show the title from disk rather than
                // the one loaded before.
                Assert.Equal("Changed part", part.ParameterList.getStructure("CustomProperties").getFieldByName("Title").StringValue);
            }
        }

        [Fact]
        public void ViewFilesAStampedCopyAndAMultiSheetPlot()
        {
            using (var env = new Env())
            {
                // SaveAsViewFile returns an empty collection, leaves a stamped copy named
                // main.dwg2….DWG, and keeps the open document under its own name.
                Assert.Equal(0, env.Acad.SaveAsViewFile(Env.Doc, "singlesheet-pdf", "Layout1;Layout2", true).Count);
                Assert.Single(Directory.GetFiles(env.Dir, "main.dwg2*.DWG"));
                Assert.Equal(env.P("main.dwg"), Env.Doc.Name);
                env.Acad.SaveAsViewFile2("pdf", "", true, "", "");
                // The PDF mode writes main.pdf beside the drawing, with one "Sheet: Layout…" line
                // per layout.
                string[] plot = File.ReadAllLines(env.P("main.pdf"));
                Assert.Equal(2, plot.Count(l => l.StartsWith("Sheet: Layout")));
                // The second line records the paper size used for the plot.
                Assert.Contains("ISO_A4_(297.00_x_210.00_MM)", plot[1]);
                Assert.Equal((short)2, env.Acad.GetVariable("BACKGROUNDPLOT"));
            }
        }

        [Fact]
        public void DocumentsAreOpenedSavedAndClosed()
        {
            using (var env = new Env())
            {
                // Open returns the document and makes it active, and GetDocument finds it by full
                // path.
                object part = env.Acad.Open(env.P("part.dwg"));
                Assert.Same(part, env.Acad.GetActiveDocument());
                Assert.Same(part, env.Acad.GetDocument(env.P("part.dwg")));
                Assert.Equal(env.P("part.dwg"), env.Acad.GetFullName(part));
                env.Acad.SaveAs(part, env.P("copy.dwg"));
                Assert.True(File.Exists(env.P("copy.dwg")));
                // SaveAs2 writes the version string it is given into the file.
                env.Acad.SaveAs2(part, env.P("old.dwg"), "AC1015");
                Assert.Contains("Version=\"AC1015\"", File.ReadAllText(env.P("old.dwg")));
                env.Acad.SaveAsVers(part, env.P("vers.dwg"), "acR14_dwg");
                // SaveAsVers turns the name "acR14_dwg" into the version AC1014 recorded in the
                // file.
                Assert.Contains("Version=\"AC1014\"", File.ReadAllText(env.P("vers.dwg")));
                env.Acad.Regenerate(part);
                env.Acad.Close(part, false);
                // Once closed, the document is no longer found under the name it was last saved
                // as.
                Assert.Null(env.Acad.GetDocument(env.P("vers.dwg")));
                // Opening a file that does not exist returns null instead of throwing.
                Assert.Null(env.Acad.Open(env.P("nofile.dwg")));

                // a new drawing is saved under the connector's default name
                Document fresh = Application.DocumentManager.Add("");
                // Saving an unnamed drawing writes it into the current directory under its default
                // file name, which the test then deletes.
                env.Acad.Save(fresh);
                Assert.True(File.Exists(Path.Combine(Environment.CurrentDirectory, Path.GetFileName(fresh.Name))));
                File.Delete(fresh.Name);
                env.Acad.Close(fresh, false);
                env.Acad.Save(Env.Doc);
            }
        }

        [Fact]
        public void LayoutsXDataLispSymbolsAndSystemVariables()
        {
            using (var env = new Env())
            {
                // main.dwg has two paper layouts; GetLayoutNames reads holder.dwg without opening
                // it.
                Assert.Equal(2, env.Acad.GetLayoutCount(Env.Doc));
                IFieldCollection names = env.Acad.GetLayoutNames(env.P("holder.dwg"));
                Assert.Equal("Layout1", names.getItemByName2("Layout2"));
                Assert.Equal("Model", env.Acad.GetActiveLayoutName(Env.Doc));
                // Setting CTAB switches the active layout that GetActiveLayoutName reports.
                env.Acad.SetVariable("CTAB", "Layout2");
                Assert.Equal("Layout2", env.Acad.GetActiveLayoutName(Env.Doc));
                // XData is written to Layout1 under the application name FENRATRA at index 1 and
                // read back the same way.
                Assert.True(env.Acad.SetXDataFromLayout(env.P("main.dwg"), "Layout1", "FENRATRA", 1, "abc"));
                Assert.Equal("abc", env.Acad.GetXDataFromLayout(env.P("main.dwg"), "Layout1", "FENRATRA", 1));
                // The LISP symbol is set at the command line and read back through GetLispSymbole.
                Host.Execute("(setq DRAWINGKIND \"assembly\")");
                Assert.Equal("assembly", env.Acad.GetLispSymbole(env.P("main.dwg"), "DRAWINGKIND"));
                env.Acad.SetVariable("FILEDIA", 0);
                Assert.Equal((short)0, env.Acad.GetVariable("FILEDIA"));
                Assert.Equal("AutoCAD 24.1", env.Acad.GetCreationSystem());
            }
        }

        [Fact]
        public void ExecuteMacroRunsTheMacroReceiversOfAnAssembly()
        {
            using (var env = new Env())
            {
                // ExecuteMacro loads the assembly at the given path and returns the receiver's
                // reply for the job name and argument.
                Assert.Equal("ran job with box", env.Acad.ExecuteMacro(typeof(MacroReceiver).Assembly.Location, "job", "box"));
            }
        }

        [Fact]
        public void BasicDocumentAttachmentCarriesFileDataAndCollaborationData()
        {
            using (var env = new Env())
            {
                // The attachment takes the file name without extension as ModelName2 and the
                // extension in upper case, and keeps the full path in its XPlmCollaboration
                // structure.
                IXPlmDocument d = env.Acad.CreateBasicDocumentAttachment(env.P("part.dwg"), "AutoCAD 24.1", 2);
                Assert.Equal("part", d.ParameterList.FieldCollection.getItemByName2("ModelName2"));
                Assert.Equal("DWG", d.ParameterList.FieldCollection.getItemByName2("ModelExtension"));
                Assert.Equal("06", d.ParameterList.FieldCollection.getItemByName2("ModelAccess"));
                Assert.Equal(env.P("part.dwg"), d.ParameterList.getStructure("XPlmCollaboration").getFieldByName("ModelFullName").StringValue);
            }
        }

        [Fact]
        public void AutomationMethodsWorkOnTheRunningAutoCAD()
        {
            using (var env = new Env())
            {
                // InitAutoCADNET is called before the other NET methods; CreateDrawingNET adds a
                // second document and makes it active.
                env.Acad.InitAutoCADNET();
                IField created = env.Acad.CreateDrawingNET("");
                Assert.Equal(2, env.Acad.GetOpenDocumentsNET().Count);
                Assert.Same(created.Value, env.Acad.GetActiveDocumentNET().Value);
                env.Acad.SendCommandNET("FILEDIA 0\n", created.Value);
                // The empty Host.Execute lets the command sent to the drawing run before FILEDIA
                // is checked.
                Host.Execute("");
                Assert.Equal((short)0, env.Acad.GetVariable("FILEDIA"));
                env.Acad.CloseNET(created.Value);
                Assert.Equal(1, Application.DocumentManager.Count);
                // The process handle is the current process id written as a string.
                Assert.Equal(System.Diagnostics.Process.GetCurrentProcess().Id.ToString(), env.Acad.GetProcessHandleNET().Value);
                // CloseAllNET closes every document, and QuitNET leaves the host in its quitting
                // state.
                env.Acad.CloseAllNET();
                Assert.Equal(0, Application.DocumentManager.Count);
                env.Acad.QuitNET();
                Assert.True(Host.Quitting);
            }
        }
    }
}
