// Stand-in for the PDM vault behind PDMPConnector.CPDMPConnector: a vault is a folder on this machine (its local view),
// with its whole state in one XML file .pdmp/vault.xml inside it and a copy of every checked-in version in .pdmp/archive/<FileID>/<n>.
// State form:
//   <Vault Name NextFileID NextFolderID NextUserID>
//     <User ID Name FullName GenericPlmInterface/>
//     <Folder ID Path(relative, "/"-separated, "" = root)> <Variable Name Value/> </Folder>
//     <File ID Folder Name State Revision LocalVersion LockUser LockComputer LockPath RefsExplicit>
//       <Version No User Date Comment Revision/> <Variable Name Value/> <Reference FileID Path Quantity ShowInBOM/>
//       <Bom><Row Level><F N="name">value</F></Row></Bom>
//     </File>
//     <Dictionary Name> <Entry Key>value</Entry> </Dictionary>
//     <SerialNumber Name Next/>
//   </Vault>
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace PDMPConnector
{
    internal class Vault
    {
        public const string StateFolder = ".pdmp";
        public string Name { get; private set; }
        public string Dir { get; private set; }
        public XElement Root { get; private set; }
        string StateFile => Path.Combine(Dir, StateFolder, "vault.xml");
        public bool Dirty;

        public static bool Exists(string dir) => File.Exists(Path.Combine(dir, StateFolder, "vault.xml"));

        /// <summary>Opens the vault in dir, making the folder and its state on first use.</summary>
        public static Vault Open(string dir)
        {
            var v = new Vault { Dir = Path.GetFullPath(dir).TrimEnd(Path.DirectorySeparatorChar), Name = Path.GetFileName(Path.GetFullPath(dir).TrimEnd(Path.DirectorySeparatorChar)) };
            Directory.CreateDirectory(Path.Combine(v.Dir, StateFolder, "archive"));
            if (File.Exists(v.StateFile)) v.Root = XDocument.Load(v.StateFile).Root;
            else
            {
                v.Root = new XElement("Vault", new XAttribute("Name", v.Name), new XAttribute("NextFileID", 1), new XAttribute("NextFolderID", 2), new XAttribute("NextUserID", 1),
                    new XElement("Folder", new XAttribute("ID", 1), new XAttribute("Path", "")));
                v.Dirty = true;
                v.Save();
            }
            return v;
        }

        public void Save()
        {
            if (!Dirty) return;
            string tmp = StateFile + ".tmp";
            new XDocument(Root).Save(tmp);
            if (File.Exists(StateFile)) File.Delete(StateFile);
            File.Move(tmp, StateFile);
            Dirty = false;
        }

        public int NextId(string counter)
        {
            int id = (int)Root.Attribute(counter);
            Root.SetAttributeValue(counter, id + 1);
            Dirty = true;
            return id;
        }

        // ---- paths
        public static string Norm(string path)
        {
            if (string.IsNullOrWhiteSpace(path)) return null;
            string p = path.Trim().Replace('\\', Path.DirectorySeparatorChar).Replace('/', Path.DirectorySeparatorChar);
            try { p = Path.GetFullPath(p); } catch (Exception) { return null; }
            return p.Length > 1 ? p.TrimEnd(Path.DirectorySeparatorChar) : p;
        }

        /// <summary>The path relative to the vault folder ("/"-separated, "" for the root), or null outside the vault.</summary>
        public string Rel(string path)
        {
            string p = Norm(path);
            if (p == null) return null;
            if (string.Equals(p, Dir, StringComparison.OrdinalIgnoreCase)) return "";
            if (!p.StartsWith(Dir + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) return null;
            string rel = p.Substring(Dir.Length + 1).Replace(Path.DirectorySeparatorChar, '/');
            return rel.Split('/')[0] == StateFolder ? null : rel;
        }

        public string Full(string rel) => rel.Length == 0 ? Dir : Path.Combine(Dir, rel.Replace('/', Path.DirectorySeparatorChar));

        // ---- folders
        public IEnumerable<XElement> Folders => Root.Elements("Folder");
        public XElement FolderById(int id) => Folders.FirstOrDefault(f => (int)f.Attribute("ID") == id);
        public string FolderPath(XElement folder) => Full((string)folder.Attribute("Path"));

        /// <summary>The folder at path; a folder of the vault's view that exists on disk is registered (with its parents) on first sight.</summary>
        public XElement FolderByPath(string path, bool create = false)
        {
            string rel = Rel(path);
            if (rel == null) return null;
            XElement f = Folders.FirstOrDefault(x => string.Equals((string)x.Attribute("Path"), rel, StringComparison.OrdinalIgnoreCase));
            if (f != null) return f;
            if (!Directory.Exists(Full(rel)))
            {
                if (!create) return null;
                Directory.CreateDirectory(Full(rel));
            }
            int cut = rel.LastIndexOf('/');
            FolderByPath(Full(cut < 0 ? "" : rel.Substring(0, cut)), create);
            f = new XElement("Folder", new XAttribute("ID", NextId("NextFolderID")), new XAttribute("Path", rel));
            Root.Add(f);
            Dirty = true;
            return f;
        }

        // ---- files
        public IEnumerable<XElement> Files => Root.Elements("File");
        public XElement FileById(int id) => Files.FirstOrDefault(f => (int)f.Attribute("ID") == id);
        public string FilePath(XElement file) => Path.Combine(FolderPath(FolderById((int)file.Attribute("Folder"))), (string)file.Attribute("Name"));

        public XElement FileByPath(string path)
        {
            string p = Norm(path);
            if (p == null || Rel(p) == null) return null;
            return Files.FirstOrDefault(f => string.Equals(FilePath(f), p, StringComparison.OrdinalIgnoreCase));
        }

        public int Latest(XElement file) => file.Elements("Version").Select(v => (int)v.Attribute("No")).DefaultIfEmpty(0).Max();
        public XElement VersionOf(XElement file, int no) => file.Elements("Version").FirstOrDefault(v => (int)v.Attribute("No") == no);
        public string ArchivePath(XElement file, int no) => Path.Combine(Dir, StateFolder, "archive", (string)file.Attribute("ID"), no.ToString(CultureInfo.InvariantCulture));

        /// <summary>The local version: the version last written to the local copy, -1 when there is no local copy.</summary>
        public int LocalVersion(XElement file) => File.Exists(FilePath(file)) ? (int?)file.Attribute("LocalVersion") ?? 0 : -1;

        public bool SameContent(string a, string b)
        {
            if (!File.Exists(a) || !File.Exists(b)) return false;
            var fa = new FileInfo(a); var fb = new FileInfo(b);
            return fa.Length == fb.Length && File.ReadAllBytes(a).SequenceEqual(File.ReadAllBytes(b));
        }

        // ---- variables (files and folders)
        public static string Var(XElement owner, string name) => (string)owner.Elements("Variable").FirstOrDefault(v => string.Equals((string)v.Attribute("Name"), name, StringComparison.OrdinalIgnoreCase))?.Attribute("Value");

        public void SetVar(XElement owner, string name, string value)
        {
            XElement v = owner.Elements("Variable").FirstOrDefault(x => string.Equals((string)x.Attribute("Name"), name, StringComparison.OrdinalIgnoreCase));
            if (v == null) owner.Add(v = new XElement("Variable", new XAttribute("Name", name)));
            v.SetAttributeValue("Value", value ?? "");
            Dirty = true;
        }

        // ---- dictionaries, users, serial numbers
        public XElement Dictionary(string name, bool create)
        {
            XElement d = Root.Elements("Dictionary").FirstOrDefault(x => string.Equals((string)x.Attribute("Name"), name, StringComparison.OrdinalIgnoreCase));
            if (d == null && create) { Root.Add(d = new XElement("Dictionary", new XAttribute("Name", name))); Dirty = true; }
            return d;
        }

        public XElement User(string name, string fullName, string genericPlmInterface)
        {
            XElement u = Root.Elements("User").FirstOrDefault(x => string.Equals((string)x.Attribute("Name"), name, StringComparison.OrdinalIgnoreCase));
            if (u == null)
            {
                Root.Add(u = new XElement("User", new XAttribute("ID", NextId("NextUserID")), new XAttribute("Name", name), new XAttribute("FullName", fullName),
                    new XAttribute("GenericPlmInterface", genericPlmInterface ?? "")));
                Dirty = true;
            }
            return u;
        }

        public int NextSerial(string name)
        {
            XElement s = Root.Elements("SerialNumber").FirstOrDefault(x => string.Equals((string)x.Attribute("Name"), name, StringComparison.OrdinalIgnoreCase));
            if (s == null) Root.Add(s = new XElement("SerialNumber", new XAttribute("Name", name), new XAttribute("Next", 1)));
            int n = (int)s.Attribute("Next");
            s.SetAttributeValue("Next", n + 1);
            Dirty = true;
            return n;
        }

        /// <summary>Revision after rev: "" -> A, A -> B, Z -> AA.</summary>
        public static string NextRevision(string rev)
        {
            if (string.IsNullOrEmpty(rev)) return "A";
            char[] c = rev.ToCharArray();
            for (int i = c.Length - 1; i >= 0; i--)
            {
                if (c[i] != 'Z') { c[i]++; return new string(c); }
                c[i] = 'A';
            }
            return "A" + new string(c);
        }
    }
}
