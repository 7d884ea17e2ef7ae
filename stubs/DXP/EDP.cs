// Stand-in for the PCB program's design-manager objects (namespace EDP): workspace, project, documents, parameters,
// variants, components, outputers and output jobs, over a project folder on disk.
// The project file (.PrjPcb) is an INI file:
//   [Design]           OutputPath=<folder, relative to the project; default "Project Outputs for <name>">
//                      Components=<the components file, relative to the project>   (other keys are kept)
//   [DocumentN]        DocumentPath=<document file, relative to the project>
//   [ParameterN]       Name=..., Value=...
//   [ProjectVariantN]  Description=<variant name>, VariationM=UniqueId=<component id>|Kind=NotFitted|PlatformSpecific
// The components file has one component a line: Designator=R1|UniqueId=ID1|Document=Sheet1.SchDoc|Kind=Standard|
//   PhysicalDesignator=R1|<parameter>=<value>|...   (lines starting with # are comments).
// An output job file (.OutJob) has lines "OutputMedium=<name>;<type>" (type PDF, Generate Files or Multimedia).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using DXP;

namespace EDP
{
    /// <summary>
    /// Models the design manager with plain files and no schematic or PCB engine behind it.
    /// Compiling reads components from the text components file instead of from the sheets. Every
    /// outputer and publish action writes the same text listing of the flattened components,
    /// whatever format its name asks for. Parameter changes stay in the in-memory INI until Save
    /// writes the project file.
    /// </summary>
    public enum TVariationKind { eVariationKind_NotFitted, eVariationKind_AlternatePart, eVariationKind_PlatformSpecific }

    public enum TComponentKind { eComponentKind_Standard, eComponentKind_Mechanical, eComponentKind_Graphical, eComponentKind_StandardNoBOM }

    public interface IWorkspace : IDXPWorkSpace
    {
        IProject DM_FocusedProject();
        IProject DM_GetProjectFromPath(string path);
        IProject DM_OpenProject(string path, bool show);
    }

    public interface IParameter
    {
        string DM_Name();
        string DM_Value();
        void DM_SetValue(string value);
    }

    public interface IComponent
    {
        string DM_UniqueId();
        string DM_LogicalDesignator();
        string DM_PhysicalDesignator();
        TComponentKind DM_ComponentKind();
        int DM_ParameterCount();
        IParameter DM_Parameters(int index);
    }

    public interface IDocument
    {
        string DM_FullPath();
        string DM_FileName();
        string DM_DocumentKind();
        int DM_ComponentCount();
        IComponent DM_Components(int index);
    }

    public interface IComponentVariation
    {
        string DM_UniqueId();
        TVariationKind DM_VariationKind();
    }

    public interface IProjectVariant
    {
        string DM_Description();
        int DM_VariationCount();
        IComponentVariation DM_Variations(int index);
    }

    public interface IOutputer
    {
        void DM_Generate_OutputFilesTo(string path);
        void DM_Generate_Report(ref string path, ref string errors);
    }

    public interface IProject
    {
        string DM_ProjectFullPath();
        string DM_ProjectFileName();
        string DM_GetOutputPath();
        void DM_SetAsCurrentProject();
        int DM_LogicalDocumentCount();
        IDocument DM_LogicalDocuments(int index);
        int DM_GeneratedDocumentCount();
        IDocument DM_GeneratedDocuments(int index);
        bool DM_NeedsCompile();
        void DM_Compile();
        IDocument DM_DocumentFlattened();
        int DM_ParameterCount();
        IParameter DM_Parameters(int index);
        void DM_AddParameter(string name, string value);
        int DM_ProjectVariantCount();
        IProjectVariant DM_ProjectVariants(int index);
        IOutputer DM_Outputers(string name);
    }

    public interface IOutputMedium
    {
        string GetState_TypeString();
        string GetState_Name();
    }

    public interface IWSM_OutputJobDocument : IServerDocument
    {
        int GetState_OutputMediumCount();
        IOutputMedium GetState_OutputMedium(int index);
    }

    /// <summary>The open projects; one of them has the focus.</summary>
    public class Workspace : IWorkspace
    {
        public List<Project> Projects { get; } = new List<Project>();
        public Project Focused { get; set; }

        public IProject DM_FocusedProject() { return Focused; }

        public IProject DM_GetProjectFromPath(string path)
        {
            if (string.IsNullOrWhiteSpace(path)) return null;
            string full = Path.GetFullPath(path);
            return Projects.FirstOrDefault(p => string.Equals(p.FullPath, full, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Opens the project file (an already open project is returned as it is) and focuses it.</summary>
        public IProject DM_OpenProject(string path, bool show)
        {
            var prj = DM_GetProjectFromPath(path) as Project;
            if (prj == null)
            {
                if (!File.Exists(path)) return null;
                prj = new Project(this, Path.GetFullPath(path));
                Projects.Add(prj);
            }
            if (show) Focused = prj;
            return prj;
        }
    }

    /// <summary>An INI file kept in order, so saving writes back what was read plus the changes.</summary>
    public class IniFile
    {
        public List<KeyValuePair<string, List<KeyValuePair<string, string>>>> Sections = new List<KeyValuePair<string, List<KeyValuePair<string, string>>>>();

        public static IniFile Load(string path)
        {
            var ini = new IniFile();
            List<KeyValuePair<string, string>> cur = null;
            foreach (var raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    cur = new List<KeyValuePair<string, string>>();
                    ini.Sections.Add(new KeyValuePair<string, List<KeyValuePair<string, string>>>(line.Substring(1, line.Length - 2), cur));
                }
                else if (cur != null && line.IndexOf('=') > 0)
                {
                    int i = line.IndexOf('=');
                    cur.Add(new KeyValuePair<string, string>(line.Substring(0, i), line.Substring(i + 1)));
                }
            }
            return ini;
        }

        public List<KeyValuePair<string, string>> Section(string name, bool create = false)
        {
            var s = Sections.FirstOrDefault(x => string.Equals(x.Key, name, StringComparison.OrdinalIgnoreCase));
            if (s.Value == null && create)
            {
                s = new KeyValuePair<string, List<KeyValuePair<string, string>>>(name, new List<KeyValuePair<string, string>>());
                Sections.Add(s);
            }
            return s.Value;
        }

        public string Get(string section, string key)
        {
            var s = Section(section);
            if (s == null) return null;
            var kv = s.FirstOrDefault(x => string.Equals(x.Key, key, StringComparison.OrdinalIgnoreCase));
            return kv.Key == null ? null : kv.Value;
        }

        public void Set(string section, string key, string value)
        {
            var s = Section(section, true);
            int i = s.FindIndex(x => string.Equals(x.Key, key, StringComparison.OrdinalIgnoreCase));
            if (i >= 0) s[i] = new KeyValuePair<string, string>(s[i].Key, value);
            else s.Add(new KeyValuePair<string, string>(key, value));
        }

        /// <summary>The sections Prefix1, Prefix2 ... in order, until the first missing number.</summary>
        public IEnumerable<string> Numbered(string prefix)
        {
            for (int n = 1; Section(prefix + n) != null; n++) yield return prefix + n;
        }

        public void Save(string path)
        {
            var sb = new StringBuilder();
            foreach (var s in Sections)
            {
                sb.Append('[').Append(s.Key).Append("]\r\n");
                foreach (var kv in s.Value) sb.Append(kv.Key).Append('=').Append(kv.Value).Append("\r\n");
                sb.Append("\r\n");
            }
            File.WriteAllText(path, sb.ToString());
        }
    }

    public class Parameter : IParameter
    {
        private readonly Project owner;
        public string Name;
        public string Value;
        public Parameter(string name, string value, Project owner = null) { Name = name; Value = value; this.owner = owner; }
        public string DM_Name() { return Name; }
        public string DM_Value() { return Value; }
        public void DM_SetValue(string value)
        {
            Value = value;
            owner?.SetParameterInFile(Name, value);
        }
    }

    public class Component : IComponent
    {
        public string UniqueId, LogicalDesignator, PhysicalDesignator, Document;
        public TComponentKind Kind;
        public List<Parameter> Parameters = new List<Parameter>();

        /// <summary>One line of the components file.</summary>
        public static Component Parse(string line)
        {
            var c = new Component();
            foreach (var part in line.Split('|'))
            {
                int i = part.IndexOf('=');
                if (i <= 0) continue;
                string k = part.Substring(0, i).Trim(), v = part.Substring(i + 1).Trim();
                switch (k.ToLowerInvariant())
                {
                    case "designator": c.LogicalDesignator = v; break;
                    case "physicaldesignator": c.PhysicalDesignator = v; break;
                    case "uniqueid": c.UniqueId = v; break;
                    case "document": c.Document = v; break;
                    case "kind": c.Kind = (TComponentKind)Enum.Parse(typeof(TComponentKind), "eComponentKind_" + v, true); break;
                    default: c.Parameters.Add(new Parameter(k, v)); break;
                }
            }
            if (c.PhysicalDesignator == null) c.PhysicalDesignator = c.LogicalDesignator;
            return c;
        }

        public string DM_UniqueId() { return UniqueId; }
        public string DM_LogicalDesignator() { return LogicalDesignator; }
        public string DM_PhysicalDesignator() { return PhysicalDesignator; }
        public TComponentKind DM_ComponentKind() { return Kind; }
        public int DM_ParameterCount() { return Parameters.Count; }
        public IParameter DM_Parameters(int index) { return Parameters[index]; }
    }

    public class Document : IDocument
    {
        public string FullPath;
        public List<Component> Components = new List<Component>();
        public Document(string fullPath) { FullPath = fullPath; }

        public string DM_FullPath() { return FullPath; }
        public string DM_FileName() { return Path.GetFileName(FullPath); }

        public string DM_DocumentKind()
        {
            switch (Path.GetExtension(FullPath).ToLowerInvariant())
            {
                case ".schdoc": return "SCH";
                case ".pcbdoc": return "PCB";
                case ".outjob": return "OUTPUTJOB";
                case ".bomdoc": return "BOM";
                default: return Path.GetExtension(FullPath).TrimStart('.').ToUpperInvariant();
            }
        }

        public int DM_ComponentCount() { return Components.Count; }
        public IComponent DM_Components(int index) { return Components[index]; }
    }

    public class ComponentVariation : IComponentVariation
    {
        public string UniqueId;
        public TVariationKind Kind;
        public string DM_UniqueId() { return UniqueId; }
        public TVariationKind DM_VariationKind() { return Kind; }
    }

    public class ProjectVariant : IProjectVariant
    {
        public string Description;
        public List<ComponentVariation> Variations = new List<ComponentVariation>();
        public string DM_Description() { return Description; }
        public int DM_VariationCount() { return Variations.Count; }
        public IComponentVariation DM_Variations(int index) { return Variations[index]; }
    }

    /// <summary>Generates an output of the project: a text file listing the project's compiled components.</summary>
    public class Outputer : IOutputer
    {
        private readonly Project project;
        public string Name;
        public Outputer(Project project, string name) { this.project = project; Name = name; }

        private string Content()
        {
            if (project.DM_NeedsCompile()) project.DM_Compile();
            // Whatever the outputer's name, the result is this tab-separated text listing, not the
            // PDF, BOM or other file that a real outputer of that name produces.
            var sb = new StringBuilder();
            sb.AppendLine(Name + " of " + project.DM_ProjectFileName());
            foreach (var c in project.Flattened.Components)
                sb.AppendLine(c.PhysicalDesignator + "\t" + c.UniqueId + "\t" + string.Join(";", c.Parameters.Select(p => p.Name + "=" + p.Value)));
            return sb.ToString();
        }

        public void DM_Generate_OutputFilesTo(string path)
        {
            Directory.CreateDirectory(path);
            File.WriteAllText(Path.Combine(path, Path.GetFileNameWithoutExtension(project.FullPath) + "." + Safe(Name) + ".txt"), Content());
        }

        public void DM_Generate_Report(ref string path, ref string errors)
        {
            if (string.IsNullOrWhiteSpace(path))
                path = Path.Combine(project.DM_GetOutputPath(), Path.GetFileNameWithoutExtension(project.FullPath) + " - " + Safe(Name) + ".txt");
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, Content());
            errors = "";
        }

        internal static string Safe(string s) { return string.Concat(s.Select(ch => Path.GetInvalidFileNameChars().Contains(ch) ? '_' : ch)); }
    }

    public class ServerDocument : IServerDocument
    {
        public ServerDocument(string fileName, string kind) { FileName = fileName; Kind = kind; }
        public string FileName { get; }
        public string Kind { get; }
    }

    public class OutputMedium : IOutputMedium
    {
        public string Name, Type;
        public string GetState_TypeString() { return Type; }
        public string GetState_Name() { return Name; }
    }

    public class OutputJobDocument : ServerDocument, IWSM_OutputJobDocument
    {
        public List<OutputMedium> Media = new List<OutputMedium>();
        public OutputJobDocument(string fileName) : base(fileName, "OUTPUTJOB")
        {
            foreach (var line in File.ReadAllLines(fileName))
            {
                if (!line.StartsWith("OutputMedium=", StringComparison.OrdinalIgnoreCase)) continue;
                var parts = line.Substring(13).Split(';');
                Media.Add(new OutputMedium { Name = parts[0].Trim(), Type = parts.Length > 1 ? parts[1].Trim() : "" });
            }
        }
        public int GetState_OutputMediumCount() { return Media.Count; }
        public IOutputMedium GetState_OutputMedium(int index) { return Media[index]; }
    }

    public class Project : IProject
    {
        private readonly Workspace workspace;
        public string FullPath { get; }
        private IniFile ini;
        private bool dirty;
        private DateTime compiledAt = DateTime.MinValue;
        public List<Document> Documents = new List<Document>();
        public List<Parameter> Parameters = new List<Parameter>();
        public List<ProjectVariant> Variants = new List<ProjectVariant>();
        public Document Flattened { get; private set; }

        public Project(Workspace workspace, string fullPath)
        {
            this.workspace = workspace;
            FullPath = fullPath;
            ini = IniFile.Load(fullPath);
            foreach (var s in ini.Numbered("Document"))
            {
                string rel = ini.Get(s, "DocumentPath");
                if (!string.IsNullOrWhiteSpace(rel)) Documents.Add(new Document(Resolve(rel)));
            }
            foreach (var s in ini.Numbered("Parameter"))
                Parameters.Add(new Parameter(ini.Get(s, "Name"), ini.Get(s, "Value") ?? "", this));
            foreach (var s in ini.Numbered("ProjectVariant"))
            {
                var v = new ProjectVariant { Description = ini.Get(s, "Description") };
                foreach (var kv in ini.Section(s).Where(x => x.Key.StartsWith("Variation", StringComparison.OrdinalIgnoreCase)))
                {
                    var p = Utils.ParseParameters(kv.Value);
                    string kind;
                    p.TryGetValue("Kind", out kind);
                    v.Variations.Add(new ComponentVariation
                    {
                        UniqueId = p.ContainsKey("UniqueId") ? p["UniqueId"] : "",
                        Kind = (TVariationKind)Enum.Parse(typeof(TVariationKind), "eVariationKind_" + (kind ?? "NotFitted"), true)
                    });
                }
                Variants.Add(v);
            }
        }

        private string Dir => Path.GetDirectoryName(FullPath);
        private string Resolve(string rel) { return Path.GetFullPath(Path.Combine(Dir, rel.Replace('\\', Path.DirectorySeparatorChar))); }
        private string ComponentsFile => string.IsNullOrWhiteSpace(ini.Get("Design", "Components")) ? null : Resolve(ini.Get("Design", "Components"));

        public string DM_ProjectFullPath() { return FullPath; }
        public string DM_ProjectFileName() { return Path.GetFileName(FullPath); }

        public string DM_GetOutputPath()
        {
            string rel = ini.Get("Design", "OutputPath");
            return string.IsNullOrWhiteSpace(rel) ? Path.Combine(Dir, "Project Outputs for " + Path.GetFileNameWithoutExtension(FullPath)) : Resolve(rel);
        }

        public void DM_SetAsCurrentProject() { workspace.Focused = this; }

        public int DM_LogicalDocumentCount() { return Documents.Count; }
        public IDocument DM_LogicalDocuments(int index) { return Documents[index]; }

        /// <summary>The files in the project's output folder.</summary>
        private List<Document> Generated()
        {
            string dir = DM_GetOutputPath();
            return Directory.Exists(dir) ? Directory.GetFiles(dir, "*", SearchOption.AllDirectories).OrderBy(f => f).Select(f => new Document(f)).ToList() : new List<Document>();
        }
        public int DM_GeneratedDocumentCount() { return Generated().Count; }
        public IDocument DM_GeneratedDocuments(int index) { return Generated()[index]; }

        /// <summary>True before the first compile and when the project, a document or the components file changed since.</summary>
        public bool DM_NeedsCompile()
        {
            var files = new List<string> { FullPath };
            files.AddRange(Documents.Select(d => d.FullPath));
            if (ComponentsFile != null) files.Add(ComponentsFile);
            return Flattened == null || dirty || files.Where(File.Exists).Any(f => File.GetLastWriteTimeUtc(f) > compiledAt);
        }

        /// <summary>Reads the components file: each schematic document gets its components, the flattened document all of them.</summary>
        public void DM_Compile()
        {
            var all = new List<Component>();
            // Components come from the components file only. The schematic documents themselves
            // are never opened, unlike a real compile, which derives the components from the
            // sheets.
            if (ComponentsFile != null && File.Exists(ComponentsFile))
                all = File.ReadAllLines(ComponentsFile).Where(l => l.Trim().Length > 0 && !l.TrimStart().StartsWith("#")).Select(Component.Parse).ToList();
            foreach (var d in Documents)
                d.Components = all.Where(c => string.Equals(c.Document, d.DM_FileName(), StringComparison.OrdinalIgnoreCase)).ToList();
            Flattened = new Document(Path.Combine(Dir, Path.GetFileNameWithoutExtension(FullPath) + "_Flattened")) { Components = all };
            compiledAt = DateTime.UtcNow;
        }

        public IDocument DM_DocumentFlattened() { return Flattened; }

        public int DM_ParameterCount() { return Parameters.Count; }
        public IParameter DM_Parameters(int index) { return Parameters[index]; }

        public void DM_AddParameter(string name, string value)
        {
            Parameters.Add(new Parameter(name, value, this));
            SetParameterInFile(name, value);
        }

        internal void SetParameterInFile(string name, string value)
        {
            string section = ini.Numbered("Parameter").FirstOrDefault(s => string.Equals(ini.Get(s, "Name"), name, StringComparison.OrdinalIgnoreCase));
            if (section == null)
            {
                section = "Parameter" + (ini.Numbered("Parameter").Count() + 1);
                ini.Set(section, "Name", name);
            }
            ini.Set(section, "Value", value);
            dirty = true;
        }

        public int DM_ProjectVariantCount() { return Variants.Count; }
        public IProjectVariant DM_ProjectVariants(int index) { return Variants[index]; }

        public IOutputer DM_Outputers(string name) { return string.IsNullOrWhiteSpace(name) ? null : new Outputer(this, name); }

        /// <summary>Writes the changed project file back (WorkspaceManager:SaveObject).</summary>
        public void Save()
        {
            if (!dirty) return;
            ini.Save(FullPath);
            dirty = false;
        }

        /// <summary>WorkspaceManager:Print (PublishToPDF, PublishMultimedia) and :GenerateReport write their file into the output folder.</summary>
        public void Publish(string process, Dictionary<string, string> p)
        {
            string action, medium, target;
            p.TryGetValue("Action", out action);
            p.TryGetValue("OutputMedium", out medium);
            if (string.IsNullOrWhiteSpace(medium)) p.TryGetValue("OutputName", out medium);
            p.TryGetValue("OutputFilePath", out target);
            string outDir = string.IsNullOrWhiteSpace(target) ? DM_GetOutputPath() : target.Replace('\\', Path.DirectorySeparatorChar);
            // With PublishToPDF the file gets a .PDF name but still holds the text listing, not a
            // PDF. PublishMultimedia likewise gives a .wmv name with text inside, and any other
            // action gives a .txt file.
            string name = string.Equals(action, "PublishToPDF", StringComparison.OrdinalIgnoreCase)
                ? "[" + DM_ProjectFileName() + "] " + Path.GetFileNameWithoutExtension(FullPath) + ".PDF"
                : Outputer.Safe(medium ?? action ?? "Output") + (string.Equals(action, "PublishMultimedia", StringComparison.OrdinalIgnoreCase) ? ".wmv" : ".txt");
            string final = Path.Combine(outDir, name), errors = "";
            new Outputer(this, medium ?? action).DM_Generate_Report(ref final, ref errors);
        }
    }
}
