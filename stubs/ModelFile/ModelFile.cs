// Stand-in support: the plain file form that the CAD connector stand-ins share for a model on disk.
// A model file (part, assembly, drawing ...) is UTF-8 text, one entry a line:
//   Type: Assembly                 the model's type (Part, Assembly, Drawing, SheetMetal ...)
//   Property: Name=Value           one property
//   Reference: sub\part1.ipt       a file the model references, relative to the model's folder or absolute
// Lines starting with # and lines in no such form are kept as they are. A missing or empty file is an empty model.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace XPlmStubs
{
    public class ModelFile
    {
        public string FullName { get; private set; }
        public string Type { get; set; } = "";
        public List<KeyValuePair<string, string>> Properties { get; } = new List<KeyValuePair<string, string>>();
        /// <summary>References as written in the file.</summary>
        public List<string> References { get; } = new List<string>();
        private readonly List<string> other = new List<string>();

        /// <summary>The existing files that the environment variable names (separated by the path separator): the models a
        /// stand-in session has open when it starts.</summary>
        public static string[] OpenAtStart(string variable) =>
            (Environment.GetEnvironmentVariable(variable) ?? "").Split(new[] { Path.PathSeparator }, StringSplitOptions.RemoveEmptyEntries)
                .Where(File.Exists).ToArray();

        public static ModelFile Load(string fullName)
        {
            var m = new ModelFile { FullName = Path.GetFullPath(fullName) };
            if (!File.Exists(fullName)) return m;
            foreach (string line in File.ReadAllLines(fullName))
            {
                if (line.StartsWith("Type:")) m.Type = line.Substring(5).Trim();
                else if (line.StartsWith("Property:") && line.IndexOf('=') > 0)
                {
                    string body = line.Substring(9).Trim();
                    int eq = body.IndexOf('=');
                    m.Properties.Add(new KeyValuePair<string, string>(body.Substring(0, eq).Trim(), body.Substring(eq + 1)));
                }
                else if (line.StartsWith("Reference:")) m.References.Add(line.Substring(10).Trim());
                else m.other.Add(line);
            }
            return m;
        }

        /// <summary>The values of the kept lines "key: value" (e.g. "WaveLink: part1.prt"), as written.</summary>
        public IEnumerable<string> Entries(string key) =>
            other.Where(l => l.StartsWith(key + ":")).Select(l => l.Substring(key.Length + 1).Trim());

        /// <summary>The references as full paths.</summary>
        public IEnumerable<string> ReferencePaths => References.Select(ResolvePath);

        public string ResolvePath(string reference) =>
            Path.IsPathRooted(reference) ? reference : Path.GetFullPath(Path.Combine(Path.GetDirectoryName(FullName), reference));

        public string GetProperty(string name) => Properties.Where(p => string.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase)).Select(p => p.Value).FirstOrDefault();

        public void SetProperty(string name, string value)
        {
            int i = Properties.FindIndex(p => string.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase));
            var entry = new KeyValuePair<string, string>(name, value ?? "");
            if (i < 0) Properties.Add(entry); else Properties[i] = entry;
        }

        /// <summary>Points every reference to oldPath (by full path or file name) at newPath; returns how many changed.</summary>
        public int ReplaceReference(string oldPath, string newPath)
        {
            int n = 0;
            for (int i = 0; i < References.Count; i++)
            {
                string full = ResolvePath(References[i]);
                if (string.Equals(full, Path.GetFullPath(oldPath), StringComparison.OrdinalIgnoreCase)
                    || (!Path.IsPathRooted(oldPath) && string.Equals(Path.GetFileName(full), oldPath, StringComparison.OrdinalIgnoreCase)))
                {
                    References[i] = newPath;
                    n++;
                }
            }
            return n;
        }

        public void Save() => SaveAs(FullName);

        public void SaveAs(string fullName)
        {
            var lines = new List<string>(other.Where(l => l.Length > 0));
            if (Type.Length > 0) lines.Add("Type: " + Type);
            lines.AddRange(Properties.Select(p => "Property: " + p.Key + "=" + p.Value));
            lines.AddRange(References.Select(r => "Reference: " + r));
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fullName)));
            File.WriteAllLines(fullName, lines);
            FullName = Path.GetFullPath(fullName);
        }
    }
}
