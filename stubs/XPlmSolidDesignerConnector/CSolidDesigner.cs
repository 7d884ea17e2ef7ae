// Stand-in for the suite's SolidDesigner (Creo Elements/Direct Modeling) connector XPlmSolidDesignerConnector: CSolidDesigner /
// CSolidDesignerClass (ProgId XPlmSolidDesignerConnector.CSolidDesigner), called by 016_TelviDex and 009_PDMPFileOpener.
// There is no SolidDesigner here. One session per process (static state) plays the running modeller: the loaded models
// ("parcels": a file in the plain model file form of stubs/ModelFile, its references loaded as child parcels), the current
// .mi drawing (annotation; its "Frame" property names the drawing frame, its other properties are the title block), XPLM
// attributes, read and modify flags, connector properties, and the Lisp commands SendCommand receives (Lisp.cs).
// A selected item (ModelSelItemDispatch) is a SelItem as Open2 returns it; a parcel path string is taken as well.
// Traversal options are CalroTec.ITraverseOptions: Level 0 reads all levels, the root being level 1.
// An object's XPLM attribute :MODELFULLNAME is the file it was last loaded from or saved to (Save2 only writes copies).
// The session starts with the models (and the .mi drawing) named by the environment variable SOLIDDESIGNER_STANDIN_MODELS loaded, if set.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using CalroTec;
using XPlmStubs;

namespace XPlmSolidDesignerConnector
{
    public interface CSolidDesigner
    {
        bool InitSolidDesigner();
        void SendCommand(string command);
        string GetAttribute(string path, string attributeName, string key);
        string GetName(object item, object reserved);
        string GetName2(object item, object reserved, bool fullName);
        string GetNameDrawing();
        IFieldCollection GetAllChildrenName(string parcelPath);
        void SetSolidDesignerConnectorProperty(string name, string value);
        IXPlmDocument TraverseModel(object item, string workDir, ITraverseOptions options);
        IXPlmDocument TraverseModel2(string parcelPath, string workDir, ITraverseOptions options);
        IXPlmDocument TraverseModelForDrawing(object owners, string workDir, ITraverseOptions options);
        IXPlmDocument CreateDocument(object item, int level, object reserved);
        string SaveAsViewFile2(string handle, string fileName, string format, string type);
        string GetCurrFrameName();
        void SetSDProperties(string path, object reserved, IFieldCollection properties, bool setModified);
        void SetReadStatus(string path, bool readOnly);
        void SetFilename(string path, string fileName);
        void setModified(string path);
        bool IsAnnotationActive();
        bool CheckDuplicateFilename(object item);
        void Save(object item, string directory);
        void SaveAll(object item, string directory);
        void Save2(string parcelPath, string directory);
        object Open2(string fileName, bool makeVersion);
        void Open3(string fileName);
        void ReplaceByVersion(string topParcelPath, string name);
        void MakeVersionRecursive(string parcelPath);
        void Quit();
    }

    /// <summary>A selected object of the session, as the connector hands it to the engine.</summary>
    public class SelItem
    {
        internal readonly Parcel Parcel;
        internal SelItem(Parcel parcel) { Parcel = parcel; }
        public override string ToString() => Parcel.Path;
    }

    internal class Parcel
    {
        public string Path, FileName, FullName;
        public ModelFile Model;
        public Parcel Parent;
        public bool IsDrawing, ReadOnly, Modified, Versioned;
        public readonly List<Parcel> Children = new List<Parcel>();
        public readonly Dictionary<string, string> Attributes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public IEnumerable<Parcel> Tree() => new[] { this }.Concat(Children.SelectMany(c => c.Tree()));

        public void Bind(string file)
        {
            FullName = System.IO.Path.GetFullPath(file);
            Attributes[CSolidDesignerClass.Key("XPLM", "MODELFULLNAME")] = FullName;
        }
    }

    [ComVisible(true), ProgId("XPlmSolidDesignerConnector.CSolidDesigner")]
    public class CSolidDesignerClass : CSolidDesigner
    {
        internal static readonly List<Parcel> Top = new List<Parcel>();
        internal static Parcel Drawing;
        internal static readonly Dictionary<string, string> ConnectorProperties = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        internal static readonly Dictionary<string, ModelFile> OtherTitleBlocks = new Dictionary<string, ModelFile>(StringComparer.OrdinalIgnoreCase);
        internal static bool Started;

        /// <summary>As the modeller started with models: those named by the environment variable SOLIDDESIGNER_STANDIN_MODELS
        /// (separated by the path separator) are loaded in that order, each a top-level object "/name" that a selected item
        /// (ModelSelItemDispatch) may name; a .mi file among them is the current drawing.</summary>
        static CSolidDesignerClass()
        {
            string[] files = ModelFile.OpenAtStart("SOLIDDESIGNER_STANDIN_MODELS");
            if (files.Length == 0) return;
            var sd = new CSolidDesignerClass();
            foreach (string f in files)
                if (Path.GetExtension(f).Equals(".mi", StringComparison.OrdinalIgnoreCase)) sd.Open3(f);
                else sd.Open2(f, false);
            Started = true;
        }

        /// <summary>What the modeller shows in its output box.</summary>
        internal static void Say(string text) => Console.WriteLine("SolidDesigner: " + text);

        internal static string Key(string attributeName, string key) => (attributeName ?? "").ToUpperInvariant() + "|" + (key ?? "").TrimStart(':').ToUpperInvariant();

        internal static IEnumerable<Parcel> All() => Top.SelectMany(p => p.Tree()).Concat(Drawing == null ? new Parcel[0] : new[] { Drawing });

        internal static Parcel Find(string path) => All().FirstOrDefault(p => string.Equals(p.Path, path, StringComparison.OrdinalIgnoreCase));

        internal static Parcel Resolve(object item)
        {
            Parcel p = item is SelItem s ? s.Parcel : item is string path ? Find(path) : throw new ArgumentException("not an object of the session: " + item);
            if (p == null || !All().Contains(p)) throw new ArgumentException("object not loaded: " + item);
            return p;
        }

        private static IEnumerable<Parcel> Resolve(IFieldCollection fields) => fields.Cast<IField>().Select(f => Resolve(f.Value));

        private static Parcel ActiveDrawing() => Drawing ?? throw new InvalidOperationException("no drawing is active");

        private static bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

        private static string Unique(string name, Func<string, bool> taken)
        {
            string n = name;
            for (int i = 2; taken(n); i++) n = name + "_" + i;
            return n;
        }

        private static Parcel Load(string file, string path, Parcel parent, HashSet<string> chain)
        {
            var m = ModelFile.Load(file);
            var p = new Parcel { Path = path, FileName = System.IO.Path.GetFileName(file), Model = m, Parent = parent };
            p.Bind(file);
            if (chain.Add(m.FullName.ToLowerInvariant()))
            {
                foreach (string r in m.ReferencePaths)
                {
                    string n = Unique(System.IO.Path.GetFileNameWithoutExtension(r), x => p.Children.Any(c => Same(c.Path, path + "/" + x)));
                    p.Children.Add(Load(r, path + "/" + n, p, chain));
                }
                chain.Remove(m.FullName.ToLowerInvariant());
            }
            return p;
        }

        private static void Repath(Parcel p, string path)
        {
            p.Path = path;
            foreach (Parcel c in p.Children) Repath(c, path + "/" + c.Path.Substring(c.Path.LastIndexOf('/') + 1));
        }

        private static CXPlmDocumentClass Doc(Parcel p, string workDir, int level, ITraverseOptions o, int quantity)
        {
            var d = new CXPlmDocumentClass();
            IFieldCollection fc = d.ParameterList.FieldCollection;
            fc.AddField("ModelFullName", System.IO.Path.Combine(workDir ?? System.IO.Path.GetDirectoryName(p.FullName), p.FileName));
            fc.AddField("ModelName2", System.IO.Path.GetFileNameWithoutExtension(p.FileName));
            fc.AddField("ParcelPath", p.Path);
            fc.AddField("ModelType", p.IsDrawing ? "DRAWING" : "Model3D");
            fc.AddField("ModelModified", p.Modified ? "1" : "0");
            fc.AddField("Quantity", quantity.ToString());
            if (o.Properties)
                foreach (var kv in p.Model.Properties) fc.AddField(kv.Key, kv.Value);
            if (o.Components && level != 1)
            {
                d.Children = new CXPlmDocumentCollectionClass();
                foreach (var g in p.Children.GroupBy(c => c.FileName, StringComparer.OrdinalIgnoreCase))
                {
                    var c = Doc(g.First(), workDir, level == 0 ? 0 : level - 1, o, g.Count());
                    c.Father = d;
                    d.Children.Add(c);
                }
            }
            return d;
        }

        private static void Store(IEnumerable<Parcel> parcels, string dir, bool all, bool bind)
        {
            foreach (Parcel q in parcels.ToList())
            {
                string target = System.IO.Path.Combine(dir, q.FileName);
                // Objects in read status are not stored; unchanged ones are stored only where their file is missing.
                if (q.ReadOnly || (!all && !q.Modified && File.Exists(target))) continue;
                if (!q.IsDrawing)
                {
                    q.Model.References.Clear();
                    q.Model.References.AddRange(q.Children.Select(c => c.FileName));
                }
                q.Model.SaveAs(target);
                Say("stored " + q.Path + " in " + target);
                if (bind) q.Bind(target);
                q.Modified = false;
            }
        }

        private static IEnumerable<Parcel> Objects(object item) =>
            item is IFieldCollection ? new[] { ActiveDrawing() } : Resolve(item).Tree();

        public bool InitSolidDesigner() => Started = true;

        public void SendCommand(string command)
        {
            foreach (object form in Lisp.Read(command)) Lisp.Eval(form);
        }

        public string GetAttribute(string path, string attributeName, string key)
        {
            Parcel p = path == "1" ? Drawing : Find(path);
            return p != null && p.Attributes.TryGetValue(Key(attributeName, key), out string v) ? v : "";
        }

        public string GetName(object item, object reserved) => Resolve(item).Path;

        public string GetName2(object item, object reserved, bool fullName)
        {
            Parcel p = item is IFieldCollection ? ActiveDrawing() : Resolve(item);
            return fullName ? p.FullName : p.FileName;
        }

        public string GetNameDrawing() => System.IO.Path.GetFileNameWithoutExtension(ActiveDrawing().FileName);

        public IFieldCollection GetAllChildrenName(string parcelPath)
        {
            Parcel p = Find(parcelPath);
            if (p == null) return null;
            var fc = new CFieldCollectionClass();
            foreach (Parcel q in p.Tree()) fc.AddField(q.Path, q.FileName);
            return fc;
        }

        public void SetSolidDesignerConnectorProperty(string name, string value) => ConnectorProperties[name] = value;

        public IXPlmDocument TraverseModel(object item, string workDir, ITraverseOptions options) => Doc(Resolve(item), workDir, options.Level, options, 1);

        public IXPlmDocument TraverseModel2(string parcelPath, string workDir, ITraverseOptions options) => TraverseModel(parcelPath, workDir, options);

        public IXPlmDocument TraverseModelForDrawing(object owners, string workDir, ITraverseOptions options)
        {
            Parcel dwg = ActiveDrawing();
            CXPlmDocumentClass d = Doc(dwg, workDir, 1, options, 1);
            if (options.Components && options.Level != 1)
            {
                d.Children = new CXPlmDocumentCollectionClass();
                // The owners are the given objects, else the loaded models the drawing references.
                IEnumerable<Parcel> shown = owners is IFieldCollection fc ? Resolve(fc)
                    : Top.Where(t => dwg.Model.ReferencePaths.Any(r => Same(System.IO.Path.GetFileName(r), t.FileName)));
                foreach (Parcel p in shown.Distinct())
                {
                    var c = Doc(p, workDir, options.Level == 0 ? 0 : options.Level - 1, options, 1);
                    c.Father = d;
                    d.Children.Add(c);
                }
            }
            return d;
        }

        public IXPlmDocument CreateDocument(object item, int level, object reserved) =>
            Doc(Resolve(item), null, level, new CTraverseOptionsClass { Level = level, Properties = true }, 1);

        public string SaveAsViewFile2(string handle, string fileName, string format, string type)
        {
            Parcel src = string.IsNullOrEmpty(handle) ? Drawing : Find(handle);
            if (src == null) return "";
            string f = (format ?? "").ToUpperInvariant();
            string ext = f.StartsWith("STEP") ? ".stp" : f.StartsWith("IGES") ? ".igs" : f.Contains("PDF") ? ".pdf" : f.Contains("DXF") ? ".dxf"
                : f == "EDRAWINGS3D" ? ".eprt" : "." + f.ToLowerInvariant();
            string target = Path.ChangeExtension(fileName, ext);
            var lines = new List<string> { "Format: " + format, "Source: " + src.FullName };
            if (!string.IsNullOrEmpty(type)) lines.Add("Type: " + type);
            if (f.Contains("PDF") && ConnectorProperties.TryGetValue("SolidDesigner_PDFOptions", out string options)) lines.Add("Options: " + options);
            lines.AddRange(src.Tree().Select(q => "Object: " + q.Path + " " + q.FileName));
            lines.AddRange(src.Model.Properties.Select(p => "Property: " + p.Key + "=" + p.Value));
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(target)));
            File.WriteAllLines(target, lines);
            Say("exported " + src.Path + " as " + format + " to " + target);
            return target;
        }

        public string GetCurrFrameName() => Drawing?.Model.GetProperty("Frame") ?? "";

        public void SetSDProperties(string path, object reserved, IFieldCollection properties, bool setModified)
        {
            Parcel p = Find(path);
            ModelFile m = p?.Model;
            if (m == null && path.EndsWith(".mi", StringComparison.OrdinalIgnoreCase))
                m = OtherTitleBlocks.TryGetValue(path, out ModelFile t) ? t : OtherTitleBlocks[path] = ModelFile.Load(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()));
            if (m == null) throw new ArgumentException("object not loaded: " + path);
            bool changed = false;
            foreach (IField f in properties)
            {
                // The values come as the contents of Lisp strings: a doubled backslash stands for one.
                string v = f.StringValue.Replace("\\\\", "\\");
                if (m.GetProperty(f.Name) == v) continue;
                m.SetProperty(f.Name, v);
                changed = true;
            }
            if (p != null && setModified && changed) p.Modified = true;
        }

        public void SetReadStatus(string path, bool readOnly) => Resolve(path).ReadOnly = readOnly;

        public void SetFilename(string path, string fileName)
        {
            Parcel p = Resolve(path);
            if (Same(p.FileName, fileName)) return;
            p.FileName = fileName;
            p.Modified = true;
        }

        public void setModified(string path) => Resolve(path).Modified = true;

        public bool IsAnnotationActive() => Drawing != null;

        public bool CheckDuplicateFilename(object item)
        {
            IEnumerable<Parcel> parcels = item is IFieldCollection fc ? Resolve(fc).SelectMany(p => p.Tree()) : Resolve(item).Tree();
            return parcels.GroupBy(p => p.FileName, StringComparer.OrdinalIgnoreCase)
                .Any(g => g.Select(p => p.FullName.ToLowerInvariant()).Distinct().Count() > 1);
        }

        public void Save(object item, string directory) => Store(Objects(item), directory, false, true);

        public void SaveAll(object item, string directory) => Store(Objects(item), directory, true, true);

        public void Save2(string parcelPath, string directory) => Store(Resolve(parcelPath).Tree(), directory, true, false);

        public object Open2(string fileName, bool makeVersion)
        {
            if (!File.Exists(fileName)) return null;
            string full = Path.GetFullPath(fileName);
            Parcel loaded = Top.FirstOrDefault(p => Same(p.FullName, full));
            if (!makeVersion && loaded != null) return new SelItem(loaded);
            string name = Unique(Path.GetFileNameWithoutExtension(full), x => Top.Any(t => Same(t.Path, "/" + x)));
            Parcel parcel = Load(full, "/" + name, null, new HashSet<string>());
            Top.Add(parcel);
            Say("loaded " + full + " as " + parcel.Path);
            return new SelItem(parcel);
        }

        public void Open3(string fileName)
        {
            if (!File.Exists(fileName)) throw new FileNotFoundException("drawing not found", fileName);
            var d = new Parcel { FileName = Path.GetFileName(fileName), Model = ModelFile.Load(fileName), IsDrawing = true };
            d.Path = d.FileName;
            d.Bind(fileName);
            Drawing = d;
            Say("loaded drawing " + d.FullName);
        }

        public void ReplaceByVersion(string topParcelPath, string name)
        {
            Parcel old = Resolve(topParcelPath), repl = Resolve(name);
            if (!old.Versioned) throw new InvalidOperationException(topParcelPath + " has no version");
            Top.Remove(repl);
            if (old.Parent == null) Top[Top.IndexOf(old)] = repl;
            else old.Parent.Children[old.Parent.Children.IndexOf(old)] = repl;
            repl.Parent = old.Parent;
            Repath(repl, old.Path);
        }

        /// <summary>Makes the objects a version that a new load may replace; they take version file names, so the new load keeps the original ones.</summary>
        public void MakeVersionRecursive(string parcelPath)
        {
            foreach (Parcel q in Resolve(parcelPath).Tree())
            {
                string ext = Path.GetExtension(q.FileName), stem = Path.GetFileNameWithoutExtension(q.FileName);
                int i = 1;
                do q.FileName = stem + "-v" + i++ + ext;
                while (All().Any(o => o != q && Same(o.FileName, q.FileName)));
                q.Versioned = true;
            }
        }

        public void Quit()
        {
            Top.Clear();
            Drawing = null;
            OtherTitleBlocks.Clear();
            Started = false;
        }
    }
}
