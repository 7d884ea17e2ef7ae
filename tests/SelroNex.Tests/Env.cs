/*
 * Prepares each test: a fresh temporary folder with the xml files copied into root, plus small XML
 * drawings and side files. It then resets Host, starts it on main.dwg with the assembly of
 * SelroNex.CAutoCADUtil loaded, and creates a CAutoCAD. Static helpers read results back directly.
 * Attributes lists attribute texts per layout, Read opens a drawing file as a separate database,
 * Fields builds a field collection from name/value pairs, and Doc gives the active document. Host
 * and FenraTraRootDir are process-wide, so Dispose resets both and tests run one at a time.
 */
using System;
using System.IO;
using AcadStandIn;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using CalroTec;
using XPlmAutoCADConnector;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SelroNex.Tests
{
    /// <summary>
    /// A drawing folder and a root folder (FenraTraRootDir) of its own, the AutoCAD stand-in started on main.dwg
    /// with 013 loaded, and the AutoCAD connector (which hands its calls to SelroNex.CAutoCADUtil).
    /// main.dwg: title block TITLE (NUMBER, NAME{10}) on Layout1 and Layout2, FRAME_A3, STAMP (attribute DRAWINGNO),
    /// xref PART (part.dwg, which has the xref SUB), a BOM table (block BOM), BOM blocks POS1/POS2, an image, a PDF
    /// underlay, an OLE link and a data link (parts.csv).
    /// </summary>
    public sealed class Env : IDisposable
    {
        public readonly string Dir;
        public readonly StringWriter Out = new StringWriter();
        /// <summary>
        /// Created last, after Host.Start has opened main.dwg.
        /// </summary>
        public readonly CAutoCAD Acad;

        /// <summary>
        /// input is the text Host reads as typed lines, empty by default.
        /// </summary>
        public Env(string input = "")
        {
            Dir = Path.Combine(Path.GetTempPath(), "selronex-" + Guid.NewGuid().ToString("N"));
            string xml = Path.Combine(Dir, "root", "xml");
            Directory.CreateDirectory(xml);
            // Only the xml folder is copied. The build output must contain it, or GetFiles throws.
            foreach (string f in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xml")))
                File.Copy(f, Path.Combine(xml, Path.GetFileName(f)));
            Environment.SetEnvironmentVariable("FenraTraRootDir", Path.Combine(Dir, "root"));
            // part.dwg has its own title block TB with NO=P-1 in Model, inserts the xref SUB, and
            // has an empty Layout1.
            Write("part.dwg", "<Drawing><Summary Author='part author' Title='Part'/><Block Name='TB'><AttributeDefinition Tag='NO'/></Block><Xref Name='SUB' Path='sub.dwg'/>"
                + "<Layout Name='Model'><Insert Block='TB'><Attribute Tag='NO' Text='P-1'/></Insert><Insert Block='SUB'/></Layout><Layout Name='Layout1' TabOrder='1'/></Drawing>");
            Write("sub.dwg", "<Drawing><Summary Title='Sub'/></Drawing>");
            Write("newpart.dwg", "<Drawing><Summary Title='New part'/></Drawing>");
            // Each image and underlay file has a second file with different content. The same
            // holds for the data-link source and for part.dwg with newpart.dwg.
            Write("logo.png", "png"); Write("logo2.png", "png2"); Write("spec.pdf", "pdf"); Write("spec2.pdf", "pdf2");
            // Semicolon-separated with a header row. Its two data rows equal the two data rows of
            // the BOM table in main.dwg.
            Write("parts.csv", "POS;PARTNAME;QTY\n1;part;2\n2;bolt;4\n");
            Write("parts2.csv", "POS;PARTNAME;QTY\n1;nut;8\n");
            // POS1 (part, 2) matches row 1 of parts.csv, while POS2 (screw, 6) matches no row.
            // COMPANY is a constant attribute definition, so it has no Attribute entry on the
            // inserts. The OLE path sheet.xlsx is not written.
            Write("main.dwg", "<Drawing><Summary Author='me' Title='Main'><Custom Name='Material' Value='Steel'/></Summary>"
                + "<Block Name='TITLE'><AttributeDefinition Tag='NUMBER'/><AttributeDefinition Tag='NAME{10}'/><AttributeDefinition Tag='COMPANY' Text='ACME' Constant='true'/></Block>"
                + "<Block Name='FRAME_A3'/><Block Name='STAMP'><AttributeDefinition Tag='DRAWINGNO'/></Block><Block Name='BOM'/>"
                + "<Block Name='POS1'><AttributeDefinition Tag='PARTNAME'/><AttributeDefinition Tag='QTY'/></Block><Block Name='POS2'><AttributeDefinition Tag='PARTNAME'/><AttributeDefinition Tag='QTY'/></Block>"
                + "<Xref Name='PART' Path='part.dwg'/><Image Name='logo' Path='logo.png'/><Underlay Kind='Pdf' Name='spec' Path='spec.pdf'/><DataLink Name='parts' Source='parts.csv'/>"
                + "<Layout Name='Model'><Insert Block='PART'/><Table Block='BOM' DataLink='parts'><Row><Cell>POS</Cell><Cell>PARTNAME</Cell><Cell>QTY</Cell></Row>"
                + "<Row><Cell>1</Cell><Cell>part</Cell><Cell>2</Cell></Row><Row><Cell>2</Cell><Cell>bolt</Cell><Cell>4</Cell></Row></Table>"
                + "<Insert Block='POS1'><Attribute Tag='PARTNAME' Text='part'/><Attribute Tag='QTY' Text='2'/></Insert><Insert Block='POS2'><Attribute Tag='PARTNAME' Text='screw'/><Attribute Tag='QTY' Text='6'/></Insert>"
                + "<Ole Path='sheet.xlsx' Link='true'/></Layout>"
                + "<Layout Name='Layout1' TabOrder='1'><Insert Block='TITLE'><Attribute Tag='NUMBER' Text='4711'/><Attribute Tag='NAME{10}' Text='Main'/></Insert><Insert Block='FRAME_A3'/><Insert Block='STAMP'><Attribute Tag='DRAWINGNO' Text='D-1'/></Insert></Layout>"
                + "<Layout Name='Layout2' TabOrder='2'><Insert Block='TITLE'><Attribute Tag='NUMBER' Text='4711'/><Attribute Tag='NAME{10}' Text='Main'/></Insert></Layout></Drawing>");
            // The xref path old/missing.dwg names a file not written here. The image and underlay
            // reuse main.dwg's files.
            Write("holder.dwg", "<Drawing><Xref Name='MISSING' Path='old/missing.dwg'/><Image Name='logo' Path='logo.png'/><Underlay Kind='Pdf' Name='spec' Path='spec.pdf'/>"
                + "<Block Name='TITLE'><AttributeDefinition Tag='NUMBER'/></Block><Layout Name='Model'><Insert Block='MISSING'/></Layout>"
                + "<Layout Name='Layout1' TabOrder='1'><Insert Block='TITLE'><Attribute Tag='NUMBER' Text='1'/></Insert></Layout></Drawing>");
            Host.Reset();
            Host.In = new StringReader(input);
            Host.Out = Out;
            Host.Echo = false;
            Host.Start(P("main.dwg"), typeof(SelroNex.CAutoCADUtil).Assembly);
            Acad = new CAutoCAD();
        }

        public string P(string name) => Path.Combine(Dir, name);
        private void Write(string name, string text) => File.WriteAllText(P(name), text);
        /// <summary>
        /// Evaluated on each access, so it follows the currently active document.
        /// </summary>
        public static Document Doc => Application.DocumentManager.MdiActiveDocument;

        /// <summary>The texts of an attribute of every reference of a block in a database, with the layout of each.</summary>
        public static string Attributes(Database db, string block, string tag)
        {
            // For each direct reference of the block, the layout comes from the LayoutId of the
            // block record that owns the reference. Each matching tag adds "Layout=text". Sorting
            // makes the result independent of reference order, so TITLE/NUMBER in main.dwg gives
            // "Layout1=4711;Layout2=4711".
            var bt = (BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead);
            var values = new System.Collections.Generic.List<string>();
            foreach (ObjectId id in ((BlockTableRecord)bt[block].GetObject(OpenMode.ForRead)).GetBlockReferenceIds(true, false))
            {
                var br = (BlockReference)id.GetObject(OpenMode.ForRead);
                string space = ((BlockTableRecord)br.OwnerId.GetObject(OpenMode.ForRead)).Name;
                foreach (ObjectId a in br.AttributeCollection)
                {
                    var att = (AttributeReference)a.GetObject(OpenMode.ForRead);
                    if (att.Tag == tag) values.Add(((Layout)((BlockTableRecord)br.OwnerId.GetObject(OpenMode.ForRead)).LayoutId.GetObject(OpenMode.ForRead)).LayoutName + "=" + att.TextString);
                }
            }
            values.Sort();
            return string.Join(";", values);
        }

        public static Database Read(string file)
        {
            // false and true mean no default drawing and no associated document. ReadDwgFile then
            // loads the file with shared read access. The returned database is not disposed here.
            var db = new Database(false, true);
            db.ReadDwgFile(file, FileOpenMode.OpenForReadAndAllShare, false, "");
            return db;
        }

        public static IFieldCollection Fields(params string[] nameValue)
        {
            IFieldCollection f = new CFieldCollectionClass();
            // Reads the arguments pairwise, so an even count is required. ("A","1","B","2") adds
            // A=1 and B=2.
            for (int i = 0; i < nameValue.Length; i += 2) f.AddField(nameValue[i], nameValue[i + 1]);
            return f;
        }

        public void Dispose()
        {
            // Host first, then the variable, then the folder. Delete errors are swallowed so
            // cleanup cannot fail a test.
            Host.Reset();
            Environment.SetEnvironmentVariable("FenraTraRootDir", null);
            try { Directory.Delete(Dir, true); } catch (Exception) { }
        }
    }

    /// <summary>A script engine for the commands' RunMacro: records method and input.</summary>
    public class TestEngine
    {
        /// <summary>
        /// Static, and Env does not clear it, so entries from earlier tests in the process remain.
        /// </summary>
        public static readonly System.Collections.Generic.List<string> Calls = new System.Collections.Generic.List<string>();
        /// <summary>
        /// Each entry is the method name, a colon and the input's XML, or nothing after the colon
        /// when the input is null.
        /// </summary>
        public void RunMacro(string methodName, ref IParameterList pInput, ref IParameterList pOutput) =>
            Calls.Add(methodName + ":" + (pInput == null ? "" : pInput.toXMLString()));
    }

    /// <summary>What ExecuteMacro looks for (by name) in the assembly it loads.</summary>
    public interface IXPlmMacroReceiver
    {
        object ExecuteMacro(string macroname, object container);
    }

    public class MacroReceiver : IXPlmMacroReceiver
    {
        /// <summary>
        /// The container is joined by string concatenation, so null gives an empty text, and a test
        /// can check that both arguments arrived: ExecuteMacro("m", "c") gives "ran m with c".
        /// </summary>
        public object ExecuteMacro(string macroname, object container) => "ran " + macroname + " with " + container;
    }
}
