// Stand-in for the suite's Inventor connector XPlmInventorConnector (CInventor / CInventorClass, ProgId
// XPlmInventorConnector.CInventor) that 010_PDMPInventorScriptengine calls. There is no Inventor here: one in-process
// session plays the running application (its open documents, the active one, the models selected in its browser, the
// status bar, the loaded add-ins), and every document is a file in the plain model file form of stubs/ModelFile
// (.ipt, .iam, .idw, .dwg, .ipn). Opening a model loads the models it references too, as the host does.
// Property names "Set.Name" belong to the property set Set; names without a set belong to "Custom".
// Type codes: GetModelType 2 part, 3 drawing, 4 assembly, 5 presentation; GetModelType2 "1" part, "2" assembly,
// "3" drawing, "4" presentation. A BOM row's ComponentDefinitionType is the code the engine maps to the model's Type.
// The session starts with the models named by the environment variable INVENTOR_STANDIN_MODELS open, if set.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using CalroTec;
using XPlmStubs;

namespace XPlmInventorConnector
{
    /// <summary>An open document (the dispatch the connector hands out), with the host document's FullFileName and Save.</summary>
    public class InventorDocument
    {
        internal ModelFile Model;
        internal bool Visible;
        internal string fullName;
        public bool Dirty { get; internal set; }
        /// <summary>The document's file; setting it names the file the next Save writes.</summary>
        public string FullFileName { get => fullName; set { fullName = Path.GetFullPath(value); Dirty = true; } }
        public void Save() => CInventorClass.SaveDocument(this);
    }

    /// <summary>One occurrence of a referenced model inside an open model (ModelOccurrenceDispatch).</summary>
    public class InventorOccurrence
    {
        internal InventorDocument Parent;
        internal int Index;
    }

    public interface CInventor
    {
        bool DisplayAlerts { get; set; }
        int GetWindowHandle();
        void SetStatusBarText(string text);
        void Quit();
        object GetAddInObject(string progId);
        object GetActiveDocument();
        IXPlmDocument GetActiveDocument2();
        IXPlmDocument GetDocument2(string fullName);
        string GetFullName(object doc);
        IFieldCollection GetOpenDocuments2();
        IXPlmDocumentCollection GetSelectedModels();
        int GetModelType(object doc);
        string GetModelType2(object doc);
        bool IsDirty(object doc);
        bool IsInventorDWG(object doc);
        object Open(string fullName, IFieldCollection options);
        void Save(object doc);
        void Close(string fullName);
        void CloseAllDocuments();
        void ReloadDocumentsFromDisk();
        void Rebuild(object doc);
        void UpdateDrawingViews(object doc);
        void Replace(object occurrence, string newFullName, bool allOccurrences);
        IFieldCollection SaveAsViewFile(object doc, string extension);
        IFieldCollection SaveAsViewFile2(object doc, string translatorClassId, IFieldCollection options);
        IStructureCollection GetProperties2(string fullName);
        void SetProperties2(string fullName, IStructureCollection properties);
        IXPlmDocument TraverseModelLite(object doc, ITraverseOptions options);
        IXPlmDocument TraverseModelLite2(string fullName, ITraverseOptions options);
        IXPlmDocument TraverseBOM(object doc, string bomView, ITraverseOptions options);
    }

    [ProgId("XPlmInventorConnector.CInventor")]
    public class CInventorClass : CInventor
    {
        // The running application, shared by every connector object of the process.
        private static readonly object gate = new object();
        private static readonly List<InventorDocument> open = new List<InventorDocument>();
        private static readonly List<string> selected = new List<string>();
        private static readonly Dictionary<string, object> addIns = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private static InventorDocument active;
        private static bool alerts = true;

        /// <summary>The status bar's text.</summary>
        public static string StatusBarText { get; private set; } = "";

        // Position types the engine maps ComponentDefinitionType codes to, and back.
        private static readonly Dictionary<string, string> definitionCodes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            ["Assembly"] = "100663808", ["Component"] = "67113264", ["Imported"] = "84047104", ["ImportedDWG"] = "84038912",
            ["ImportedGeneric"] = "84047872", ["ImportedRVT"] = "84078592", ["Part"] = "83886592", ["SheetMetal"] = "150995200",
            ["VirtualComponent"] = "100675072", ["Weldment"] = "100673280",
        };

        /// <summary>As Inventor started with models: those named by the environment variable INVENTOR_STANDIN_MODELS (separated
        /// by the path separator) are open, the first one active; they are the user's selection in the model browser and in
        /// the tree list view of the add-in XPlmInventorAddin.CXPlmAddin.</summary>
        static CInventorClass()
        {
            string[] models = ModelFile.OpenAtStart("INVENTOR_STANDIN_MODELS").Select(Path.GetFullPath).ToArray();
            if (models.Length == 0) return;
            var inventor = new CInventorClass();
            foreach (string m in models.Reverse()) inventor.Open(m, null);
            inventor.Select(models);
            object addIn = inventor.GetAddInObject("XPlmInventorAddin.CXPlmAddin");
            if (addIn == null) return;
            var tree = new CXPlmDocument { Children = new CXPlmDocumentCollection() };
            foreach (string m in models) tree.Children.Add(inventor.GetDocument2(m));
            addIn.GetType().InvokeMember("SetDataTreeListView", BindingFlags.InvokeMethod, null, addIn, new object[] { tree });
            addIn.GetType().InvokeMember("SelectInTreeListView", BindingFlags.InvokeMethod, null, addIn, new object[] { models });
        }

        // ---------- application ----------
        public bool DisplayAlerts { get => alerts; set => alerts = value; }

        public int GetWindowHandle() => Process.GetCurrentProcess().Id;

        public void SetStatusBarText(string text) => StatusBarText = text ?? "";

        /// <summary>Ends the session: every document is closed unsaved, the selection and the add-ins are dropped.</summary>
        public void Quit()
        {
            lock (gate) { open.Clear(); selected.Clear(); addIns.Clear(); active = null; }
        }

        /// <summary>The add-in by ProgID (a version suffix ".1" allowed), created once, found as the framework finds a ProgId.</summary>
        public object GetAddInObject(string progId)
        {
            string name = progId.Split('.').Length > 2 && progId.Split('.').Last().All(char.IsDigit) ? progId.Substring(0, progId.LastIndexOf('.')) : progId;
            lock (gate)
            {
                if (addIns.TryGetValue(name, out var a)) return a;
                Type t = SolmeTro.ComRegistry.GetTypeFromProgID(name);
                if (t == null) return null;
                return addIns[name] = Activator.CreateInstance(t);
            }
        }

        /// <summary>The user's selection in the model browser of the active document (full names); none selects nothing.</summary>
        public void Select(params string[] fullNames)
        {
            lock (gate) { selected.Clear(); selected.AddRange(fullNames.Select(Path.GetFullPath)); }
        }

        // ---------- documents ----------
        public object GetActiveDocument() => active;

        public IXPlmDocument GetActiveDocument2() => active == null ? null : Describe(active.fullName, active);

        public IXPlmDocument GetDocument2(string fullName) => File.Exists(fullName) || Find(fullName) != null ? Describe(fullName, Find(fullName)) : null;

        public string GetFullName(object doc) => (doc as InventorDocument)?.fullName ?? "";

        public IFieldCollection GetOpenDocuments2()
        {
            var fc = new CFieldCollection();
            lock (gate) foreach (var d in open) fc.AddField(d.fullName, d);
            return fc;
        }

        /// <summary>The selected models of the active assembly, or null when the active document is no assembly.</summary>
        public IXPlmDocumentCollection GetSelectedModels()
        {
            if (active == null || GetModelType(active) != 4) return null;
            var coll = new CXPlmDocumentCollection();
            lock (gate) foreach (string s in selected) coll.Add(Describe(s, Find(s)));
            return coll;
        }

        public int GetModelType(object doc) => doc is InventorDocument d ? new[] { 2, 4, 3, 5 }[Kind(d.Model, d.fullName)] : 1;

        public string GetModelType2(object doc) => doc is InventorDocument d ? (Kind(d.Model, d.fullName) + 1).ToString() : "0";

        public bool IsDirty(object doc) => (doc as InventorDocument)?.Dirty ?? false;

        public bool IsInventorDWG(object doc) => doc is InventorDocument d && Kind(d.Model, d.fullName) == 2
            && string.Equals(Path.GetExtension(d.fullName), ".dwg", StringComparison.OrdinalIgnoreCase);

        // ---------- open, save, close ----------
        /// <summary>Opens the model with the models it references; visible (the default) makes it the active document.
        /// Option "OpenVisible" = "FALSE" opens it invisibly.</summary>
        public object Open(string fullName, IFieldCollection options)
        {
            if (!File.Exists(fullName)) throw new FileNotFoundException("Cannot open file", fullName);
            bool visible = !string.Equals(options?.getItemByName2("OpenVisible"), "FALSE", StringComparison.OrdinalIgnoreCase);
            lock (gate)
            {
                var doc = Load(fullName, new HashSet<string>(StringComparer.OrdinalIgnoreCase));
                if (visible) { doc.Visible = true; active = doc; selected.Clear(); }
                return doc;
            }
        }

        public void Save(object doc)
        {
            if (!(doc is InventorDocument d)) throw new ArgumentException("no document");
            SaveDocument(d);
        }

        internal static void SaveDocument(InventorDocument d)
        {
            if (File.Exists(d.fullName) && new FileInfo(d.fullName).IsReadOnly) throw new IOException("File is read-only: " + d.fullName);
            d.Model.SaveAs(d.fullName);
            d.Dirty = false;
        }

        /// <summary>Closes the document, unsaved, and the models it loaded that nothing open references any more.</summary>
        public void Close(string fullName)
        {
            lock (gate)
            {
                var doc = Find(fullName);
                if (doc == null) return;
                open.Remove(doc);
                if (active == doc) active = open.LastOrDefault(d => d.Visible);
                var used = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (var d in open.Where(d => d.Visible)) Reach(d, used);
                open.RemoveAll(d => !d.Visible && !used.Contains(d.fullName));
            }
        }

        public void CloseAllDocuments()
        {
            lock (gate) { open.Clear(); selected.Clear(); active = null; }
        }

        /// <summary>Reads every open document again from its file; changes not saved are lost.</summary>
        public void ReloadDocumentsFromDisk()
        {
            lock (gate)
                foreach (var d in open.ToList())
                {
                    d.Model = ModelFile.Load(d.fullName);
                    d.Dirty = false;
                    foreach (string r in d.Model.ReferencePaths) if (File.Exists(r)) Load(r, new HashSet<string>(StringComparer.OrdinalIgnoreCase));
                }
        }

        /// <summary>Loads the models the document references that are not loaded yet.</summary>
        public void Rebuild(object doc)
        {
            if (doc is InventorDocument d)
                lock (gate) foreach (string r in d.Model.ReferencePaths) if (File.Exists(r)) Load(r, new HashSet<string>(StringComparer.OrdinalIgnoreCase));
        }

        /// <summary>A drawing's views take the referenced models' current properties (as "View.&lt;model&gt;.&lt;property&gt;"); the drawing is then modified.</summary>
        public void UpdateDrawingViews(object doc)
        {
            if (!(doc is InventorDocument d) || Kind(d.Model, d.fullName) != 2) return;
            lock (gate)
                foreach (string r in d.Model.ReferencePaths)
                {
                    var m = Find(r)?.Model ?? ModelFile.Load(r);
                    foreach (var p in m.Properties) d.Model.SetProperty("View." + Path.GetFileName(r) + "." + p.Key, p.Value);
                }
            d.Dirty = true;
        }

        /// <summary>Points the occurrence (or every occurrence of the same model in its parent) at another file.</summary>
        public void Replace(object occurrence, string newFullName, bool allOccurrences)
        {
            if (!(occurrence is InventorOccurrence o)) throw new ArgumentException("no occurrence");
            lock (gate)
            {
                var refs = o.Parent.Model.References;
                string old = o.Parent.Model.ResolvePath(refs[o.Index]);
                for (int i = 0; i < refs.Count; i++)
                    if (i == o.Index || (allOccurrences && string.Equals(o.Parent.Model.ResolvePath(refs[i]), old, StringComparison.OrdinalIgnoreCase)))
                        refs[i] = newFullName;
                o.Parent.Dirty = true;
                if (File.Exists(newFullName)) Load(newFullName, new HashSet<string>(StringComparer.OrdinalIgnoreCase));
            }
        }

        // ---------- export ----------
        /// <summary>Writes the model as &lt;file&gt;.&lt;extension&gt; beside it.</summary>
        public IFieldCollection SaveAsViewFile(object doc, string extension)
        {
            if (!(doc is InventorDocument d)) throw new ArgumentException("no document");
            return WriteViewFile(d, d.fullName + "." + extension, extension, "", "");
        }

        /// <summary>Writes the model through a translator to ModelSaveAsName, in TargetFormat; ACTION SINGLESHEET-PDF keeps the first sheet only.</summary>
        public IFieldCollection SaveAsViewFile2(object doc, string translatorClassId, IFieldCollection options)
        {
            if (!(doc is InventorDocument d)) throw new ArgumentException("no document");
            string target = options?.getItemByName2("ModelSaveAsName");
            string format = options?.getItemByName2("TargetFormat");
            if (string.IsNullOrEmpty(translatorClassId)) throw new ArgumentException("no translator");
            if (string.IsNullOrEmpty(format)) format = Path.GetExtension(target ?? "").TrimStart('.');
            if (string.IsNullOrEmpty(target)) target = d.fullName + "." + format;
            return WriteViewFile(d, target, format, translatorClassId, options?.getItemByName2("ACTION") ?? "");
        }

        private static IFieldCollection WriteViewFile(InventorDocument d, string target, string format, string translator, string action)
        {
            var lines = new List<string> { "Format: " + format.ToUpperInvariant(), "Source: " + d.fullName, "Type: " + d.Model.Type };
            if (translator.Length > 0) lines.Add("Translator: " + translator);
            var sheets = d.Model.Properties.Where(p => p.Key.StartsWith("Sheet", StringComparison.OrdinalIgnoreCase)).ToList();
            if (action.Equals("SINGLESHEET-PDF", StringComparison.OrdinalIgnoreCase) && sheets.Count > 1) sheets = sheets.Take(1).ToList();
            lines.AddRange(d.Model.Properties.Where(p => !p.Key.StartsWith("Sheet", StringComparison.OrdinalIgnoreCase) || sheets.Contains(p))
                .Select(p => "Property: " + p.Key + "=" + p.Value));
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(target)));
            File.WriteAllLines(target, lines);
            var result = new CFieldCollection();
            result.AddField("ModelSaveAsName", Path.GetFullPath(target));
            result.AddField("TargetFormat", format);
            return result;
        }

        // ---------- properties ----------
        public IStructureCollection GetProperties2(string fullName)
        {
            if (!File.Exists(fullName) && Find(fullName) == null) throw new FileNotFoundException("Cannot open file", fullName);
            var m = Find(fullName)?.Model ?? ModelFile.Load(fullName);
            var sets = new CStructureCollection();
            sets.Add(new CStructure { Name = "Custom" });
            foreach (var p in m.Properties)
            {
                int dot = p.Key.IndexOf('.');
                string set = dot > 0 ? p.Key.Substring(0, dot) : "Custom";
                IStructure s = sets.getItemByName(set);
                if (s == null) { s = new CStructure { Name = set }; sets.Add(s); }
                s.FieldCollection.AddField(dot > 0 ? p.Key.Substring(dot + 1) : p.Key, p.Value);
            }
            return sets;
        }

        /// <summary>Writes the properties into the file (and into the document when it is open).</summary>
        public void SetProperties2(string fullName, IStructureCollection properties)
        {
            if (!File.Exists(fullName)) throw new FileNotFoundException("Cannot open file", fullName);
            if (new FileInfo(fullName).IsReadOnly) throw new IOException("File is read-only: " + fullName);
            var m = ModelFile.Load(fullName);
            var doc = Find(fullName);
            foreach (IStructure s in properties)
                foreach (IField f in s.FieldCollection)
                {
                    string name = string.Equals(s.Name, "Custom", StringComparison.OrdinalIgnoreCase) ? f.Name : s.Name + "." + f.Name;
                    m.SetProperty(name, f.StringValue);
                    doc?.Model.SetProperty(name, f.StringValue);
                }
            m.Save();
        }

        // ---------- traversal ----------
        /// <summary>The open model's tree, one child per occurrence (ModelModifiedCAD "1" for a modified document).</summary>
        public IXPlmDocument TraverseModelLite(object doc, ITraverseOptions options)
        {
            if (!(doc is InventorDocument d)) throw new ArgumentException("no document");
            lock (gate) return Tree(d.fullName, null, 1, options?.Level ?? 0, true, false, new List<string>(), false);
        }

        /// <summary>The file's tree, read from disk. Components false: one child per referenced file, with ModelQuantity
        /// (the number of its occurrences) when the filter's ApprenticeOccurrenceCount is "true". A model that references
        /// one of its ancestors is marked ModelRecursionFlag "1" and not followed.</summary>
        public IXPlmDocument TraverseModelLite2(string fullName, ITraverseOptions options)
        {
            if (!File.Exists(fullName)) throw new FileNotFoundException("Cannot open file", fullName);
            bool count = string.Equals(options?.Filter?.getItemByName2("ApprenticeOccurrenceCount"), "true", StringComparison.OrdinalIgnoreCase);
            lock (gate) return Tree(Path.GetFullPath(fullName), null, 1, options?.Level ?? 0, options?.Components ?? true, count, new List<string>(), true);
        }

        /// <summary>The open model's BOM: one row per referenced file with its ItemQuantity, ModelLevel and ComponentDefinitionType
        /// (empty for the top node); the models' properties are fields of their rows.</summary>
        public IXPlmDocument TraverseBOM(object doc, string bomView, ITraverseOptions options)
        {
            if (!(doc is InventorDocument d)) throw new ArgumentException("no document");
            lock (gate) return Bom(d.fullName, 1, "", 1, new List<string>());
        }

        private IXPlmDocument Bom(string fullName, int level, string definitionType, int quantity, List<string> path)
        {
            var m = Find(fullName)?.Model ?? ModelFile.Load(fullName);
            var doc = new CXPlmDocument();
            var fc = doc.ParameterList.FieldCollection;
            fc.AddField("ModelFullName", fullName);
            fc.AddField("ModelName", Path.GetFileName(fullName));
            fc.AddField("ModelLevel", level.ToString());
            fc.AddField("ItemQuantity", quantity.ToString());
            fc.AddField("ComponentDefinitionType", definitionType);
            foreach (var p in m.Properties) if (fc.getItemByName(p.Key) == null) fc.AddField(p.Key, p.Value);
            if (path.Contains(fullName, StringComparer.OrdinalIgnoreCase)) return doc;
            path.Add(fullName);
            doc.Children = new CXPlmDocumentCollection();
            foreach (var g in m.ReferencePaths.GroupBy(r => r, StringComparer.OrdinalIgnoreCase))
            {
                var child = Find(g.Key)?.Model ?? ModelFile.Load(g.Key);
                string type = child.Type.Length > 0 ? child.Type : new[] { "Part", "Assembly", "Drawing", "Presentation" }[Kind(child, g.Key)];
                definitionCodes.TryGetValue(type, out string code);
                var c = Bom(g.Key, level + 1, code ?? type, g.Count(), path);
                c.Father = doc;
                doc.Children.Add(c);
            }
            path.RemoveAt(path.Count - 1);
            return doc;
        }

        private IXPlmDocument Tree(string fullName, IXPlmDocument father, int level, int maxLevel, bool components, bool count, List<string> path, bool fromDisk)
        {
            var open1 = fromDisk ? null : Find(fullName);
            var doc = Describe(fullName, open1);
            var fc = doc.ParameterList.FieldCollection;
            fc.AddField("ModelLevel", level.ToString());
            fc.AddField("ModelIsSubstitutePart", string.Equals((open1?.Model ?? ModelFile.Load(fullName)).Type, "SubstitutePart", StringComparison.OrdinalIgnoreCase) ? "1" : "0");
            doc.Father = father;
            if (path.Contains(fullName, StringComparer.OrdinalIgnoreCase)) { fc.AddField("ModelRecursionFlag", "1"); return doc; }
            fc.AddField("ModelRecursionFlag", "0");
            if (maxLevel > 0 && level >= maxLevel) return doc;
            var m = open1?.Model ?? ModelFile.Load(fullName);
            path.Add(fullName);
            doc.Children = new CXPlmDocumentCollection();
            var refs = m.References.Select((r, i) => new { Path = m.ResolvePath(r), Index = i }).Where(r => File.Exists(r.Path) || Find(r.Path) != null).ToList();
            if (components)
                foreach (var r in refs)
                {
                    var c = Tree(r.Path, doc, level + 1, maxLevel, components, count, path, fromDisk);
                    if (open1 != null) c.ParameterList.FieldCollection.AddField("ModelOccurrenceDispatch", new InventorOccurrence { Parent = open1, Index = r.Index });
                    doc.Children.Add(c);
                }
            else
                foreach (var g in refs.GroupBy(r => r.Path, StringComparer.OrdinalIgnoreCase))
                {
                    var c = Tree(g.Key, doc, level + 1, maxLevel, components, count, path, fromDisk);
                    if (count) c.ParameterList.FieldCollection.AddField("ModelQuantity", g.Count().ToString());
                    doc.Children.Add(c);
                }
            path.RemoveAt(path.Count - 1);
            return doc;
        }

        // ---------- helpers ----------
        /// <summary>A model's fields: ModelFullName, ModelName, ModelType (GetModelType), ModelModifiedCAD and, when open, ModelDispatch.</summary>
        private IXPlmDocument Describe(string fullName, InventorDocument d)
        {
            var m = d?.Model ?? ModelFile.Load(fullName);
            var doc = new CXPlmDocument();
            var fc = doc.ParameterList.FieldCollection;
            fc.AddField("ModelFullName", Path.GetFullPath(fullName));
            fc.AddField("ModelName", Path.GetFileName(fullName));
            fc.AddField("ModelType", new[] { 2, 4, 3, 5 }[Kind(m, fullName)].ToString());
            fc.AddField("ModelModifiedCAD", d != null && d.Dirty ? "1" : "0");
            if (d != null) fc.AddField("ModelDispatch", d);
            return doc;
        }

        /// <summary>0 part, 1 assembly, 2 drawing, 3 presentation: by the model's Type, else by its extension.</summary>
        private static int Kind(ModelFile m, string fullName)
        {
            switch ((m?.Type ?? "").ToLowerInvariant())
            {
                case "assembly": case "weldment": return 1;
                case "drawing": return 2;
                case "presentation": return 3;
                case "": break;
                default: return 0;
            }
            switch (Path.GetExtension(fullName).ToLowerInvariant())
            {
                case ".iam": return 1;
                case ".idw": case ".dwg": return 2;
                case ".ipn": return 3;
                default: return 0;
            }
        }

        private static InventorDocument Find(string fullName)
        {
            if (string.IsNullOrEmpty(fullName)) return null;
            string full = Path.GetFullPath(fullName);
            lock (gate) return open.FirstOrDefault(d => string.Equals(d.fullName, full, StringComparison.OrdinalIgnoreCase));
        }

        private static InventorDocument Load(string fullName, HashSet<string> seen)
        {
            var doc = Find(fullName);
            if (doc == null)
            {
                doc = new InventorDocument { Model = ModelFile.Load(fullName), fullName = Path.GetFullPath(fullName) };
                open.Add(doc);
            }
            if (seen.Add(doc.fullName))
                foreach (string r in doc.Model.ReferencePaths) if (File.Exists(r)) Load(r, seen);
            return doc;
        }

        private static void Reach(InventorDocument d, HashSet<string> used)
        {
            if (!used.Add(d.fullName)) return;
            foreach (string r in d.Model.ReferencePaths) { var c = Find(r); if (c != null) Reach(c, used); }
        }
    }
}
