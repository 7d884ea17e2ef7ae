// Stand-in for the suite's NX connector XPlmNXConnector (CNXConnector, INXConnector, CNXTraverseOptions) that 012 calls.
// An NX session in this process over plain model files (.prt, form of stubs/ModelFile/ModelFile.cs): loaded parts,
// work part, display part, selection and load options. A part's components are its "Reference:" lines, its WAVE links
// its "WaveLink:" lines (read by the stand-in ug_inspect); external references are added through AlnoDor.CAlnoDor.
// The session starts with the part named by the environment variable NX_STANDIN_PART open, if set.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using CalroTec;
using XPlmStubs;

namespace XPlmNXConnector
{
    /// <summary>The NX session of this process.</summary>
    public static class Session
    {
        public static readonly Dictionary<string, ModelFile> Loaded = new Dictionary<string, ModelFile>(StringComparer.OrdinalIgnoreCase);
        public static string WorkPart = "";
        public static string DisplayPart = "";
        /// <summary>Full names of the objects the user selected.</summary>
        public static readonly List<string> Selection = new List<string>();
        public static readonly Dictionary<string, string> LoadOptions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { { "EraseAll", "0" } };
        /// <summary>Missing files of the last traversal: name = parent file, value = missing file.</summary>
        public static readonly List<KeyValuePair<string, string>> Missing = new List<KeyValuePair<string, string>>();

        /// <summary>As NX started with a part: the part named by the environment variable NX_STANDIN_PART is open as work part.</summary>
        static Session()
        {
            string part = Environment.GetEnvironmentVariable("NX_STANDIN_PART");
            if (!string.IsNullOrEmpty(part) && File.Exists(part)) new CNXConnector().Open(part, true);
        }

        public static void Reset()
        {
            Loaded.Clear(); Selection.Clear(); Missing.Clear(); WorkPart = ""; DisplayPart = "";
            LoadOptions.Clear(); LoadOptions["EraseAll"] = "0";
        }

        internal static string Full(string name) => Path.GetFullPath(name.Replace('\\', Path.DirectorySeparatorChar));
    }

    public class CNXTraverseOptions : CTraverseOptionsClass
    {
        public bool Drawings { get; set; }
        public bool ExternalReferences { get; set; }
        public bool ReturnMultiMap { get; set; }
        public bool OpenNonLoaded { get; set; }
        /// <summary>Depth; -1 for the whole structure.</summary>
        public int Levels { get; set; } = -1;
    }

    public interface INXConnector
    {
        object TraverseModel2(string modelFullName, ITraverseOptions options);
    }

    public class CNXConnector : INXConnector
    {
        public string GetWorkPart() => Session.WorkPart;

        public CTable GetSelectedObjects()
        {
            CTable table = new CTable();
            table.Name = "SelectedObjects";
            foreach (string name in Session.Selection)
            {
                CFieldCollection row = new CFieldCollection();
                row.AddField("ModelFullName", name);
                row.AddField("ModelName", Path.GetFileName(name));
                table.FieldCollectionTable.Add(row);
            }
            return table;
        }

        public bool IsLoaded(string modelFullName) => Session.Loaded.ContainsKey(Session.Full(modelFullName));

        /// <summary>Loads the part and its components and makes it the display and work part.</summary>
        public bool Open(string modelFullName, bool makeDisplayPart)
        {
            string full = Session.Full(modelFullName);
            if (!File.Exists(full)) throw new FileNotFoundException("Part not found: " + modelFullName);
            if (Session.LoadOptions.TryGetValue("EraseAll", out string erase) && erase == "1")
            {
                Session.Loaded.Clear(); Session.WorkPart = ""; Session.DisplayPart = "";
            }
            Load(full, new HashSet<string>(StringComparer.OrdinalIgnoreCase));
            if (makeDisplayPart || Session.DisplayPart.Length == 0) { Session.DisplayPart = full; Session.WorkPart = full; }
            return true;
        }

        private static void Load(string full, HashSet<string> seen)
        {
            if (!seen.Add(full) || !File.Exists(full)) return;
            if (!Session.Loaded.ContainsKey(full)) Session.Loaded[full] = ModelFile.Load(full);
            foreach (string child in Session.Loaded[full].ReferencePaths) Load(child, seen);
        }

        /// <summary>Closes the part (with its components when wholeTree); the files stay as they are.</summary>
        public bool Close(string modelFullName, bool wholeTree, bool closeModified)
        {
            string full = Session.Full(modelFullName);
            if (!Session.Loaded.TryGetValue(full, out ModelFile model)) return false;
            Session.Loaded.Remove(full);
            if (wholeTree)
                foreach (string child in model.ReferencePaths.ToList())
                    if (!Session.Loaded.Values.Any(m => m.ReferencePaths.Contains(child, StringComparer.OrdinalIgnoreCase))) Close(child, true, closeModified);
            if (string.Equals(Session.WorkPart, full, StringComparison.OrdinalIgnoreCase)) Session.WorkPart = "";
            if (string.Equals(Session.DisplayPart, full, StringComparison.OrdinalIgnoreCase)) Session.DisplayPart = "";
            Session.Selection.RemoveAll(s => string.Equals(Session.Full(s), full, StringComparison.OrdinalIgnoreCase));
            return true;
        }

        public bool SetWorkPart(string modelFullName, bool loadIfNeeded)
        {
            string full = Session.Full(modelFullName);
            if (!IsLoaded(full)) Open(full, false);
            Session.WorkPart = full;
            return true;
        }

        public bool SetDisplayPart(string modelFullName)
        {
            string full = Session.Full(modelFullName);
            if (!IsLoaded(full)) Open(full, false);
            Session.DisplayPart = full;
            Session.WorkPart = full;
            return true;
        }

        public CFieldCollection GetLoadOptions()
        {
            CFieldCollection options = new CFieldCollection();
            foreach (var o in Session.LoadOptions) options.AddField(o.Key, o.Value);
            return options;
        }

        /// <summary>Sets the given options; Nothing leaves them as they are.</summary>
        public void SetLoadOptions(IFieldCollection options)
        {
            if (options == null) return;
            foreach (IField f in options) Session.LoadOptions[f.Name] = f.StringValue;
        }

        public CFieldCollection GetMissingFiles()
        {
            CFieldCollection missing = new CFieldCollection();
            foreach (var m in Session.Missing) missing.AddField(m.Key, m.Value);
            return missing;
        }

        /// <summary>Writes the part (and its loaded, writable components unless WorkPartOnly is 1: a read-only component
        /// holds no changes of this session); files that could not be written come back in saveFileResults
        /// (name = file, value = reason). Returns the number of files written.</summary>
        public int Save2(string modelFullName, IFieldCollection saveOptions, ref CFieldCollection saveFileResults)
        {
            string full = Session.Full(modelFullName);
            saveFileResults = new CFieldCollection();
            bool workPartOnly = saveOptions?.getItemByName2("WorkPartOnly") == "1";
            var files = new List<string> { full };
            if (!workPartOnly && Session.Loaded.ContainsKey(full)) Collect(full, files);
            int saved = 0;
            foreach (string f in files)
            {
                if (!Session.Loaded.TryGetValue(f, out ModelFile model)) { saveFileResults.AddField(f, "Part is not loaded"); continue; }
                if (File.Exists(f) && new FileInfo(f).IsReadOnly)
                {
                    if (f == full) saveFileResults.AddField(f, "File is read-only");
                    continue;
                }
                model.Save();
                saved++;
            }
            if (saveOptions?.getItemByName2("CloseAfterSave") == "1") Close(full, true, true);
            return saved;
        }

        private static void Collect(string full, List<string> files)
        {
            foreach (string child in Session.Loaded[full].ReferencePaths)
                if (Session.Loaded.ContainsKey(child) && !files.Contains(child, StringComparer.OrdinalIgnoreCase)) { files.Add(child); Collect(child, files); }
        }

        /// <summary>Writes the part under a new name; loaded parts that referenced it now reference the new file.</summary>
        public int SaveAs2(string modelFullName, string newModelFullName, ref CFieldCollection saveFileResults)
        {
            string full = Session.Full(modelFullName), target = Session.Full(newModelFullName);
            saveFileResults = new CFieldCollection();
            if (!Session.Loaded.TryGetValue(full, out ModelFile model)) model = ModelFile.Load(full);
            if (File.Exists(target) && new FileInfo(target).IsReadOnly) { saveFileResults.AddField(target, "File is read-only"); return 0; }
            // references relative to the old folder are made absolute before the part moves
            for (int i = 0; i < model.References.Count; i++) model.References[i] = model.ResolvePath(model.References[i]);
            model.SaveAs(target);
            Session.Loaded.Remove(full);
            Session.Loaded[target] = model;
            foreach (ModelFile parent in Session.Loaded.Values.ToList())
                if (parent.ReplaceReference(full, target) > 0) parent.Save();
            if (string.Equals(Session.WorkPart, full, StringComparison.OrdinalIgnoreCase)) Session.WorkPart = target;
            if (string.Equals(Session.DisplayPart, full, StringComparison.OrdinalIgnoreCase)) Session.DisplayPart = target;
            return 1;
        }

        /// <summary>The document of one part (no children); Nothing when the file does not exist.</summary>
        public CXPlmDocument GetDocument(string modelFullName, bool properties, bool openIfNotLoaded, bool makeWorkPart)
        {
            if (string.IsNullOrWhiteSpace(modelFullName)) return null;
            string full = Session.Full(modelFullName);
            if (!File.Exists(full)) return null;
            if (openIfNotLoaded && !IsLoaded(full)) Open(full, false);
            return NewDocument(full, properties, "", null);
        }

        public CXPlmDocument TraverseModel(string modelFullName, CNXTraverseOptions options, ref CXPlmDocumentCollection flatList)
        {
            CXPlmDocumentCollection flat = new CXPlmDocumentCollection();
            CXPlmDocument root = Traverse(modelFullName, options ?? new CNXTraverseOptions(), flat);
            flatList = flat;
            return root;
        }

        public object TraverseModel2(string modelFullName, ITraverseOptions options)
        {
            CNXTraverseOptions nx = options as CNXTraverseOptions;
            if (nx == null && options != null)
                nx = new CNXTraverseOptions { Components = options.Components, Properties = options.Properties, Levels = options.Level > 0 ? options.Level : -1 };
            return Traverse(modelFullName, nx ?? new CNXTraverseOptions(), new CXPlmDocumentCollection());
        }

        private CXPlmDocument Traverse(string modelFullName, CNXTraverseOptions options, CXPlmDocumentCollection flat)
        {
            if (string.IsNullOrWhiteSpace(modelFullName)) return null;
            string full = Session.Full(modelFullName);
            Session.Missing.Clear();
            if (!File.Exists(full)) { Session.Missing.Add(new KeyValuePair<string, string>(full, full)); return null; }
            return Build(full, options, 0, null, "", flat, new List<string>());
        }

        private CXPlmDocument Build(string full, CNXTraverseOptions options, int level, IXPlmDocument father, string reference,
                                    CXPlmDocumentCollection flat, List<string> path)
        {
            CXPlmDocument doc = NewDocument(full, options.Properties, reference, father);
            if (!flat.Cast<IXPlmDocument>().Any(d => string.Equals(d.ParameterList.FieldCollection.getItemByName2("ModelFullName"), full, StringComparison.OrdinalIgnoreCase)))
                flat.Add(doc);
            bool loaded = IsLoaded(full);
            if (!loaded && options.OpenNonLoaded) { Load(full, new HashSet<string>(StringComparer.OrdinalIgnoreCase)); loaded = true; }
            if (!loaded && level > 0) return doc;   // an unloaded component shows no structure
            if (!options.Components || (options.Levels >= 0 && level >= options.Levels) || path.Contains(full, StringComparer.OrdinalIgnoreCase)) return doc;
            path.Add(full);
            ModelFile model = Session.Loaded.TryGetValue(full, out ModelFile m) ? m : ModelFile.Load(full);
            CFieldCollectionTable rows = new CFieldCollectionTable();
            foreach (string child in model.ReferencePaths)
            {
                if (!File.Exists(child)) { Session.Missing.Add(new KeyValuePair<string, string>(full, child)); continue; }
                CFieldCollection row = new CFieldCollection();
                row.AddField("ModelFullName", child);
                row.AddField("ModelReference", "COMPONENT");
                rows.Add(row);
            }
            int components = rows.Count;
            if (options.ExternalReferences) AddExternalReferences(full, rows);
            int i = 0;
            doc.Children = new CXPlmDocumentCollection();
            foreach (IFieldCollection row in rows)
            {
                i++;
                string child = Session.Full(row.getItemByName2("ModelFullName"));
                if (!File.Exists(child)) { Session.Missing.Add(new KeyValuePair<string, string>(full, child)); continue; }
                doc.Children.Add(Build(child, options, level + 1, doc, i <= components ? "COMPONENT" : row.getItemByName2("ModelReference"), flat, path));
            }
            path.RemoveAt(path.Count - 1);
            return doc;
        }

        /// <summary>Lets 014 add the part's WAVE and family references to the rows (CreateObject("AlnoDor.CAlnoDor")).</summary>
        private static void AddExternalReferences(string full, CFieldCollectionTable rows)
        {
            object alnoDor = SolmeTro.ComRegistry.CreateObject("AlnoDor.CAlnoDor");
            alnoDor.GetType().InvokeMember("GetWaveReferences", BindingFlags.InvokeMethod, null, alnoDor, new object[] { full, rows });
        }

        private CXPlmDocument NewDocument(string full, bool properties, string reference, IXPlmDocument father)
        {
            ModelFile model = Session.Loaded.TryGetValue(full, out ModelFile m) ? m : ModelFile.Load(full);
            string type = model.Type.ToLowerInvariant() == "assembly" ? "ASM" : model.Type.ToLowerInvariant() == "drawing" ? "DRW" : "PRT";
            CXPlmDocument doc = new CXPlmDocument();
            IFieldCollection f = doc.ParameterList.FieldCollection;
            f.AddField("ModelFullName", full);
            f.AddField("ModelName", Path.GetFileName(full));
            f.AddField("ModelPath", Path.GetDirectoryName(full));
            f.AddField("ComponentName", Path.GetFileNameWithoutExtension(full).ToUpperInvariant());
            f.AddField("ModelType", type);
            f.AddField("ModelType2", Path.GetExtension(full).TrimStart('.').ToUpperInvariant());
            f.AddField("ModelIsLoaded", IsLoaded(full) ? "1" : "0");
            f.AddField("ModelReference", reference);
            f.AddField("ModelQuantity", father == null ? "0" : "1");
            f.AddField("ModelMember", model.GetProperty("FamilyGeneric") != null ? "1" : "0");
            f.AddField("ModelMustNotSave", File.Exists(full) && new FileInfo(full).IsReadOnly ? "1" : "0");
            if (properties)
            {
                CStructure props = new CStructure();
                props.Name = "Properties";
                foreach (var p in model.Properties) props.FieldCollection.AddField(p.Key, p.Value);
                doc.ParameterList.StructureCollection.Add(props);
            }
            doc.Father = father;
            return doc;
        }
    }
}
