// Stand-in for the suite's Solid Edge connector XPlmSolidEdgeConnector (CSolidEdge, ISolidEdge, SolidEdgeTraverseOptions)
// that 018_PDMPSolidEdgeScriptengine calls. There is no Solid Edge here: one in-process session plays the running
// application (its open documents, the active one, read-only states, loaded add-ins), and every document is a file in
// the plain model file form of stubs/ModelFile (.par, .psm, .pwd, .asm, .dft; an assembly's .cfg lies beside it).
// Property names "Set.Name" belong to the property set Set; names without a set belong to "Custom".
// Solid Edge runs with the models named by the environment variable SOLIDEDGE_STANDIN_MODELS open, if set.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using CalroTec;
using XPlmStubs;

namespace XPlmSolidEdgeConnector
{
    public class SolidEdgeTraverseOptions
    {
        public bool Components { get; set; } = true;
        public bool Properties { get; set; }
        public bool ShowProgressControl { get; set; }
        /// <summary>Levels to read, the root being level 1; -1 (or 0) for all.</summary>
        public int Level { get; set; } = -1;
        /// <summary>Keys: CancelBelowParts, NotStartSolidEdge, SuppressInterPartRelationship.</summary>
        public IFieldCollection Filter { get; set; }
    }

    public interface ISolidEdge
    {
        IXPlmDocument TraverseModel(object pDispatch, SolidEdgeTraverseOptions options);
        IXPlmDocument TraverseModel2(string fullName, SolidEdgeTraverseOptions options);
        IXPlmDocument TraverseModel21(string fullName, SolidEdgeTraverseOptions options);
        IXPlmDocument TraverseModelLite(string fullName, SolidEdgeTraverseOptions options);
        void Close(string fullName, bool force);
        void SaveAs(string sourceFullName, string targetFullName, bool visible);
    }

    /// <summary>An open document (the dispatch the connector hands out).</summary>
    public class SolidEdgeDocument
    {
        public string FullName { get; internal set; }
        public ModelFile Model { get; internal set; }
        public bool Dirty { get; internal set; }
    }

    /// <summary>An entry of the add-in list; Object is the add-in's automation object.</summary>
    public class SolidEdgeAddIn
    {
        public string ProgID { get; internal set; }
        public object Object { get; internal set; }
    }

    public class CSolidEdge : ISolidEdge
    {
        // The running application, shared by every connector object of the process.
        private static readonly object gate = new object();
        private static bool running;
        private static readonly List<SolidEdgeDocument> open = new List<SolidEdgeDocument>();
        private static SolidEdgeDocument active;
        private static readonly Dictionary<string, bool> readOnly = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        private static readonly Dictionary<string, SolidEdgeAddIn> addIns = new Dictionary<string, SolidEdgeAddIn>(StringComparer.OrdinalIgnoreCase);
        private readonly List<string> missing = new List<string>();

        /// <summary>As Solid Edge started with models: those named by the environment variable SOLIDEDGE_STANDIN_MODELS
        /// (separated by the path separator) are open, the first one active; they are the user's selection in the tree
        /// list view of the add-in XPlmSolidEdgeAddin.XPlmAddIn (its page "").</summary>
        static CSolidEdge()
        {
            string[] models = ModelFile.OpenAtStart("SOLIDEDGE_STANDIN_MODELS");
            if (models.Length == 0) return;
            var solidEdge = new CSolidEdge();
            foreach (string m in models.Reverse()) solidEdge.Open(m);
            object addIn = (solidEdge.GetAddInObject("XPlmSolidEdgeAddin.XPlmAddIn") as SolidEdgeAddIn)?.Object;
            if (addIn == null) return;
            var tree = new CXPlmDocument { Children = new CXPlmDocumentCollection() };
            foreach (string m in models) tree.Children.Add(solidEdge.TraverseModelLite(m, new SolidEdgeTraverseOptions { Level = 1 }));
            addIn.GetType().InvokeMember("SetDataTreeListView", BindingFlags.InvokeMethod, null, addIn, new object[] { active, "", tree });
            addIn.GetType().InvokeMember("SelectInTreeListView", BindingFlags.InvokeMethod, null, addIn, new object[] { "", models });
        }

        // ---------- documents ----------
        public object GetActiveDocument() => active;

        public IXPlmDocument GetActiveDocument2() => active == null ? null : Traverse(active.FullName, new SolidEdgeTraverseOptions());

        public IXPlmDocument GetDocument(object view) => view is SolidEdgeDocument d ? Traverse(d.FullName, new SolidEdgeTraverseOptions()) : null;

        public string GetFullName(object pDispatch) => (pDispatch as SolidEdgeDocument)?.FullName ?? "";

        public IFieldCollection GetOpenDocuments2()
        {
            if (!running) return null;
            var fc = new CFieldCollection();
            lock (gate) foreach (var d in open) fc.AddField(d.FullName, d);
            return fc;
        }

        public string GetModelTemplate(object pDispatch) => (pDispatch as SolidEdgeDocument)?.Model.GetProperty("Template") ?? "";

        public string GetModelType3(string fullName) => TypeCode(fullName);

        public bool IsDirty(object pDispatch) => (pDispatch as SolidEdgeDocument)?.Dirty ?? false;

        public IFieldCollection GetMissingFiles()
        {
            var fc = new CFieldCollection();
            foreach (string m in missing) fc.AddField(m, Path.GetFileName(m));
            return fc;
        }

        // ---------- open, close, save ----------
        public void InitSolidEdge() => running = true;

        public object Open(string fullName) => Open2(fullName, false);

        /// <summary>Opens the file whatever the case of the name given, as Solid Edge on Windows does.</summary>
        public object Open2(string fullName, bool isReload)
        {
            fullName = OnDisk(fullName);
            if (fullName == null) return null;
            running = true;
            lock (gate)
            {
                var doc = Find(fullName);
                if (doc != null && isReload) { open.Remove(doc); doc = null; }
                if (doc == null)
                {
                    doc = new SolidEdgeDocument { FullName = Full(fullName), Model = ModelFile.Load(fullName) };
                    open.Add(doc);
                }
                active = doc;
                return doc;
            }
        }

        public void Close(string fullName, bool force)
        {
            lock (gate)
            {
                var doc = Find(fullName);
                if (doc == null) return;
                if (doc.Dirty && !force && !GetReadOnlyState2(doc.FullName)) doc.Model.Save();
                open.Remove(doc);
                if (active == doc) active = open.LastOrDefault();
            }
        }

        public void Close2(object pDispatch)
        {
            if (pDispatch is SolidEdgeDocument d) Close(d.FullName, true);
        }

        public void CloseAllDocuments()
        {
            lock (gate) { open.Clear(); active = null; }
        }

        public void Save(object pDispatch)
        {
            if (!(pDispatch is SolidEdgeDocument d)) throw new ArgumentException("no document");
            if (GetReadOnlyState2(d.FullName)) throw new InvalidOperationException(d.FullName + " is read-only");
            d.Model.Save();
            d.Dirty = false;
        }

        public void Quit()
        {
            CloseAllDocuments();
            running = false;
        }

        /// <summary>Reads the references of an open document again from its file.</summary>
        public void UpdateModelLinks(object pDispatch)
        {
            if (!(pDispatch is SolidEdgeDocument d) || !File.Exists(d.FullName)) return;
            d.Model.References.Clear();
            d.Model.References.AddRange(ModelFile.Load(d.FullName).References);
        }

        // ---------- read-only state ----------
        public bool GetReadOnlyState2(string fullName)
        {
            lock (gate)
                return readOnly.TryGetValue(Path.GetFullPath(fullName), out bool ro) ? ro : File.Exists(fullName) && new FileInfo(fullName).IsReadOnly;
        }

        public void SetReadOnlyState2(string fullName, bool isReadOnly)
        {
            lock (gate) readOnly[Path.GetFullPath(fullName)] = isReadOnly;
        }

        // ---------- properties ----------
        public IStructureCollection GetProperties2(string fullName) => PropertySets((Find(fullName)?.Model) ?? ModelFile.Load(fullName));

        public void SetProperties2(string fullName, IStructureCollection sets)
        {
            var doc = Find(fullName);
            if (doc == null) { SetPropertiesRevManager(fullName, sets); return; }
            WriteSets(doc.Model, sets);
            doc.Dirty = true;
        }

        /// <summary>Reads the file itself, as the revision manager does, whether or not the document is open.</summary>
        public IStructureCollection GetPropertiesRevManager(string fullName)
        {
            return File.Exists(fullName) ? PropertySets(ModelFile.Load(fullName)) : null;
        }

        public void SetPropertiesRevManager(string fullName, IStructureCollection sets)
        {
            if (!File.Exists(fullName)) throw new FileNotFoundException(fullName);
            var m = ModelFile.Load(fullName);
            WriteSets(m, sets);
            m.Save();
        }

        /// <summary>The revision manager holds nothing open between calls here.</summary>
        public void QuitRevManager() { }

        // ---------- other ----------
        /// <summary>Points the parent's references named by the fields (old path = name, new path = value) at the new paths.</summary>
        public int ReplaceReferencedDocument(string parentFullName, IFieldCollection paths)
        {
            var m = ModelFile.Load(parentFullName);
            int n = 0;
            foreach (IField f in paths) n += m.ReplaceReference(f.Name, f.StringValue);
            if (n > 0) m.Save();
            var doc = Find(parentFullName);
            if (doc != null) UpdateModelLinks(doc);
            return n;
        }

        /// <summary>A blank placeholder preview of the file's model type.</summary>
        public object GetPreviewBitmap2(string fullName)
        {
            if (!File.Exists(fullName)) return null;
            return new System.Drawing.Bitmap(64, 64);
        }

        /// <summary>The add-in by ProgID, created once, found as the framework finds a ProgId.</summary>
        public object GetAddInObject(string progId)
        {
            lock (gate)
            {
                if (addIns.TryGetValue(progId, out var a)) return a;
                Type t = SolmeTro.ComRegistry.GetTypeFromProgID(progId);
                if (t == null) return null;
                a = new SolidEdgeAddIn { ProgID = progId, Object = Activator.CreateInstance(t) };
                addIns[progId] = a;
                return a;
            }
        }

        // ---------- traversal ----------
        public IXPlmDocument TraverseModel(object pDispatch, SolidEdgeTraverseOptions options) =>
            pDispatch is SolidEdgeDocument d ? Traverse(d.FullName, options) : null;

        public IXPlmDocument TraverseModel2(string fullName, SolidEdgeTraverseOptions options) => Traverse(fullName, options);

        public IXPlmDocument TraverseModel21(string fullName, SolidEdgeTraverseOptions options) => Traverse(fullName, options);

        public IXPlmDocument TraverseModelLite(string fullName, SolidEdgeTraverseOptions options)
        {
            var o = options ?? new SolidEdgeTraverseOptions();
            return Traverse(fullName, new SolidEdgeTraverseOptions { Level = o.Level, Filter = o.Filter, Components = o.Components });
        }

        /// <summary>Writes the model in another format: a plain file naming its source, type and properties.</summary>
        public void SaveAs(string sourceFullName, string targetFullName, bool visible)
        {
            if (!File.Exists(sourceFullName)) throw new FileNotFoundException(sourceFullName);
            var m = (Find(sourceFullName)?.Model) ?? ModelFile.Load(sourceFullName);
            var lines = new List<string> { "Format: " + Path.GetExtension(targetFullName).TrimStart('.').ToUpperInvariant(), "Source: " + Path.GetFullPath(sourceFullName), "Type: " + m.Type };
            lines.AddRange(m.Properties.Select(p => "Property: " + p.Key + "=" + p.Value));
            File.WriteAllLines(targetFullName, lines);
            if (visible) running = true;
        }

        private IXPlmDocument Traverse(string fullName, SolidEdgeTraverseOptions options)
        {
            if (string.IsNullOrEmpty(fullName) || !File.Exists(fullName)) return null;
            options = options ?? new SolidEdgeTraverseOptions();
            if (!Flag(options, "NotStartSolidEdge")) running = true;
            missing.Clear();
            return Node(Full(fullName), 1, 1, options, new List<string>());
        }

        private IXPlmDocument Node(string fullName, int level, int quantity, SolidEdgeTraverseOptions o, List<string> path)
        {
            var model = (Find(fullName)?.Model) ?? ModelFile.Load(fullName);
            var doc = new CXPlmDocument { ParameterList = new CParameterList() };
            var fc = doc.ParameterList.FieldCollection;
            string type = TypeCode(fullName);
            fc.AddField("ModelFullName", fullName);
            fc.AddField("ModelName", Path.GetFileName(fullName));
            fc.AddField("ModelType", type);
            fc.AddField("ModelLevel", level.ToString());
            fc.AddField("ModelQuantity", quantity.ToString());
            fc.AddField("ModelIsDocumentFOP", model.GetProperty("FOP") ?? "0");
            fc.AddField("ModelConfigurationName", model.GetProperty("ConfigurationName") ?? "");
            if (type == "3") fc.AddField("ModelCfgFullName", Path.ChangeExtension(fullName, ".cfg"));
            if (o.Properties)
                foreach (IStructure s in PropertySets(model)) doc.ParameterList.StructureCollection.Add(s);
            var members = model.Properties.Where(p => p.Key == "FamilyMember").ToList();
            if (members.Count > 0)
            {
                var t = new CTable { Name = "AssemblyFamilyMembers" };
                foreach (var p in members)
                {
                    var row = new CFieldCollection();
                    row.AddField("MemberName", p.Value);
                    t.FieldCollectionTable.Add(row);
                }
                doc.ParameterList.TableCollection.Add(t);
            }
            bool isPart = type == "1" || type == "4" || type == "6";
            string key = Path.GetFullPath(fullName);
            bool stop = (o.Level > 0 && level >= o.Level) || path.Contains(key, StringComparer.OrdinalIgnoreCase)
                        || (isPart && (Flag(o, "SuppressInterPartRelationship") || Flag(o, "CancelBelowParts")));
            if (stop) return doc;
            path.Add(key);
            doc.Children = new CXPlmDocumentCollection();
            foreach (var g in model.References.Select(r => RefName(fullName, r)).GroupBy(r => r, StringComparer.OrdinalIgnoreCase))
            {
                if (!File.Exists(g.Key)) { missing.Add(g.Key); continue; }
                doc.Children.Add(Node(g.Key, level + 1, g.Count(), o, path));
            }
            path.RemoveAt(path.Count - 1);
            return doc;
        }

        // ---------- helpers ----------
        private static bool Flag(SolidEdgeTraverseOptions o, string key) =>
            string.Equals(o.Filter?.getItemByName2(key), "true", StringComparison.OrdinalIgnoreCase);

        /// <summary>A reference's full name, written in the form of its parent's name (its separator).</summary>
        private static string RefName(string parent, string reference)
        {
            if (Path.IsPathRooted(reference) || reference.StartsWith("\\")) return reference;
            int i = parent.LastIndexOfAny(new[] { '\\', '/' });
            char sep = i >= 0 ? parent[i] : Path.DirectorySeparatorChar;
            return parent.Substring(0, i + 1) + reference.Replace(sep == '\\' ? '/' : '\\', sep);
        }

        /// <summary>The file's name with each part in its case on disk (the separators as given), or null when there is no such file.</summary>
        private static string OnDisk(string fullName)
        {
            if (File.Exists(fullName)) return fullName;
            if (string.IsNullOrEmpty(fullName)) return null;
            string[] parts = System.Text.RegularExpressions.Regex.Split(fullName, @"([\\/])");
            string dir = "";
            for (int i = 0; i < parts.Length; i++)
            {
                if (parts[i] == "/" || parts[i] == "\\") { dir += Path.DirectorySeparatorChar; continue; }
                if (parts[i].Length == 0) continue;
                string look = dir.Length == 0 ? "." : dir, given = parts[i];
                string name = Directory.Exists(look) ? Directory.EnumerateFileSystemEntries(look).Select(Path.GetFileName)
                    .FirstOrDefault(n => string.Equals(n, given, StringComparison.OrdinalIgnoreCase)) : null;
                if (name == null) return null;
                dir += parts[i] = name;
            }
            return File.Exists(dir) ? string.Concat(parts) : null;
        }

        /// <summary>A full name as the host reports it: as given when rooted (Windows form kept).</summary>
        private static string Full(string fullName) => Path.IsPathRooted(fullName) ? fullName : Path.GetFullPath(fullName);

        private static SolidEdgeDocument Find(string fullName)
        {
            if (string.IsNullOrEmpty(fullName)) return null;
            string full = Path.GetFullPath(fullName);
            lock (gate) return open.FirstOrDefault(d => string.Equals(Path.GetFullPath(d.FullName), full, StringComparison.OrdinalIgnoreCase));
        }

        private static string TypeCode(string fullName)
        {
            switch (Path.GetExtension(fullName ?? "").ToLowerInvariant())
            {
                case ".par": return "1";
                case ".dft": return "2";
                case ".asm": return "3";
                case ".psm": return "4";
                case ".pwd": return "6";
                default: return "5";
            }
        }

        private static IStructureCollection PropertySets(ModelFile m)
        {
            var sets = new CStructureCollection();
            var custom = new CStructure { Name = "Custom" };
            sets.Add(custom);
            foreach (var p in m.Properties.Where(p => p.Key != "FamilyMember"))
            {
                int dot = p.Key.IndexOf('.');
                string set = dot > 0 ? p.Key.Substring(0, dot) : "Custom";
                IStructure s = sets.getItemByName(set);
                if (s == null) { s = new CStructure { Name = set }; sets.Add(s); }
                s.FieldCollection.AddField(dot > 0 ? p.Key.Substring(dot + 1) : p.Key, p.Value);
            }
            return sets;
        }

        private static void WriteSets(ModelFile m, IStructureCollection sets)
        {
            foreach (IStructure s in sets)
                foreach (IField f in s.FieldCollection)
                    m.SetProperty(string.Equals(s.Name, "Custom", StringComparison.OrdinalIgnoreCase) ? f.Name : s.Name + "." + f.Name, f.StringValue);
        }
    }
}
