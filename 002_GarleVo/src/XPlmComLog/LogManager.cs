/*
 * Writes a text log to one file, with entries filtered by level and indented per tag by
 * Enter/Leave nesting. Create must run before anything is written: it merges settings from the
 * given fields with the xml/XPlmComLog.xml entry of the most recently registered name. It then
 * decides Enabled, creates the folder and truncates the file unless appending. Every write takes a
 * static lock and appends one line, so instances in one process share the lock. Close only
 * disables the instance; Create enables it again.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using CalroTec;
using SolmeTro;

namespace XPlmComLog
{
    /// <summary>The suite's file log. An entry is written when the log is enabled and its level is at most LogLevel.</summary>
    public interface ILogManager
    {
        bool Enabled { get; }
        int LogLevel { get; set; }
        void RegisterName(string tag, string name);
        bool Create(IFieldCollection pFields);
        void Enter(string tag, int level, string methodName);
        void Leave(string tag, int level);
        void WriteInfo(string tag, int level, string message);
        void WriteWarning(string tag, int level, string message);
        void WriteError(string tag, int level, string message);
        void WriteParameterList(string tag, int level, IParameterList parameterList, bool toXml = false);
        void WriteFieldCollection(string tag, int level, IFieldCollection fieldCollection, bool toXml = false);
        void WriteStructureCollection(string tag, int level, IStructureCollection structureCollection, bool toXml = false);
        void WriteXPlmDocument(string tag, int level, IXPlmDocument document, int depth, bool toXml = false);
        void Close();
    }

    /// <summary>
    /// Create takes File, Type, LogLevel, IncludeDate, Title, Version and UseSingletonLog from the fields; what the
    /// fields lack comes from the entry of the registered name in xml/XPlmComLog.xml
    /// (&lt;XPlmComLog&gt;&lt;Log Name="n" File="..." LogLevel="0" .../&gt;&lt;/XPlmComLog&gt;). A Type containing
    /// "Append" appends to the file, any other type starts it anew.
    /// </summary>
    public class LogManager : ILogManager
    {
        /// <summary>
        /// Static, so lines from different instances writing the same file do not interleave within
        /// the process.
        /// </summary>
        private static readonly object fileLock = new object();
        private readonly Dictionary<string, string> names = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, int> depth = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Create uses the last registered name to pick the config entry, so RegisterName has to
        /// come before Create for the file settings to apply.
        /// </summary>
        private string lastName;
        private string file;
        private bool includeDate;

        public bool Enabled { get; private set; }
        public int LogLevel { get; set; }
        public string File => file;

        public void RegisterName(string tag, string name)
        {
            names[tag ?? ""] = name;
            lastName = name;
        }

        public bool Create(IFieldCollection pFields)
        {
            XElement entry = ConfigEntry(lastName);
            // A field with a non-empty string value wins over the config attribute; e.g. field
            // File="" with entry File="a.log" gives "a.log", and both absent gives null.
            string Setting(string key) => pFields?.getItemByName(key)?.StringValue is string v && v.Length > 0 ? v : (string)entry?.Attribute(key);
            file = Setting("File");
            // A missing or unparsable LogLevel leaves 0, which disables the log below.
            int.TryParse(Setting("LogLevel"), NumberStyles.Integer, CultureInfo.InvariantCulture, out int level);
            LogLevel = level;
            string d = Setting("IncludeDate");
            // Only "1" or "true" (any case) turn dates on.
            includeDate = d != null && (d == "1" || d.Equals("true", StringComparison.OrdinalIgnoreCase));
            string type = Setting("Type") ?? "";
            Enabled = !string.IsNullOrEmpty(file) && LogLevel > 0;
            // A disabled log returns false without touching the file or its folder.
            if (!Enabled) return false;
            lock (fileLock)
            {
                string dir = Path.GetDirectoryName(Path.GetFullPath(file));
                if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
                // Any Type without "Append" in it, including an empty one, truncates the file,
                // e.g. Type "New" starts it empty.
                if (type.IndexOf("Append", StringComparison.OrdinalIgnoreCase) < 0) System.IO.File.WriteAllText(file, "");
            }
            string title = Setting("Title"), version = Setting("Version");
            // The header is written at level 0 with an empty tag and bypasses the level check;
            // e.g. Title "Tool" and no Version gives the message "Tool".
            if (title != null || version != null) Write("", 0, "LOG", ((title ?? "") + " " + (version ?? "")).Trim());
            return true;
        }

        private static XElement ConfigEntry(string name)
        {
            string path = Path.Combine(XPlmConfiguration.XmlDir, "XPlmComLog.xml");
            if (name == null || !System.IO.File.Exists(path)) return null;
            // The file is read on every Create; the first Log element whose Name matches
            // case-insensitively is used, and none gives null so only the fields count.
            return XDocument.Load(path).Root.Elements("Log").FirstOrDefault(e => string.Equals((string)e.Attribute("Name"), name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// With LogLevel 10, entries at levels 1 and 10 are written and one at 80 is dropped.
        /// </summary>
        private bool Passes(int level) => Enabled && level <= LogLevel;

        private void Write(string tag, int level, string kind, string message)
        {
            // Indentation is two spaces per open Enter of this tag; a null tag shares the "" slot.
            depth.TryGetValue(tag ?? "", out int indent);
            var sb = new StringBuilder();
            if (includeDate) sb.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)).Append(' ');
            // A registered tag shows its name, an unregistered one shows the tag itself.
            string name = tag != null && names.TryGetValue(tag, out string n) ? n : tag;
            // E.g. tag "S" registered as "Svc" at depth 2, WriteInfo level 10 "x" gives "[Svc]
            // INFO 10     x": one separator space plus four of indent.
            sb.Append('[').Append(name).Append("] ").Append(kind).Append(' ').Append(level).Append(' ').Append(new string(' ', 2 * indent)).Append(message);
            // The file is opened and closed per line, so Create must have set file before any
            // write.
            lock (fileLock) System.IO.File.AppendAllText(file, sb.ToString() + Environment.NewLine);
        }

        public void Enter(string tag, int level, string methodName)
        {
            if (!Passes(level)) return;
            Write(tag, level, "ENTER", methodName);
            // The ENTER line is written before the depth rises, so it sits at the caller's indent
            // and the nested lines below it are indented one step more.
            depth.TryGetValue(tag ?? "", out int d);
            depth[tag ?? ""] = d + 1;
        }

        public void Leave(string tag, int level)
        {
            if (!Passes(level)) return;
            depth.TryGetValue(tag ?? "", out int d);
            // Depth falls before the LEAVE line is written, so it aligns with its ENTER; an
            // unmatched Leave stays at 0 instead of going negative.
            depth[tag ?? ""] = Math.Max(0, d - 1);
            Write(tag, level, "LEAVE", "");
        }

        public void WriteInfo(string tag, int level, string message)
        {
            if (Passes(level)) Write(tag, level, "INFO", message);
        }

        public void WriteWarning(string tag, int level, string message)
        {
            if (Passes(level)) Write(tag, level, "WARNING", message);
        }

        public void WriteError(string tag, int level, string message)
        {
            if (Passes(level)) Write(tag, level, "ERROR", message);
        }

        public void WriteParameterList(string tag, int level, IParameterList parameterList, bool toXml = false)
        {
            if (Passes(level)) Write(tag, level, "DATA", parameterList == null ? "(null)" : toXml ? parameterList.toXMLString() : parameterList.toString());
        }

        public void WriteFieldCollection(string tag, int level, IFieldCollection fieldCollection, bool toXml = false)
        {
            if (!Passes(level)) return;
            // Wrapping the collection in a parameter list gives access to its XML form.
            var list = new CParameterListClass { FieldCollection = fieldCollection };
            Write(tag, level, "DATA", fieldCollection == null ? "(null)" : toXml ? list.toXMLString() : fieldCollection.toString());
        }

        public void WriteStructureCollection(string tag, int level, IStructureCollection structureCollection, bool toXml = false)
        {
            if (!Passes(level)) return;
            var list = new CParameterListClass { StructureCollection = structureCollection };
            Write(tag, level, "DATA", structureCollection == null ? "(null)" : toXml ? list.toXMLString() : structureCollection.toString());
        }

        /// <summary>Writes the document's parameter list and its children down to depth levels (0: the document only).</summary>
        public void WriteXPlmDocument(string tag, int level, IXPlmDocument document, int depth, bool toXml = false)
        {
            if (!Passes(level)) return;
            WriteDoc(tag, level, document, depth, toXml, "");
        }

        /// <summary>
        /// Recurses depth-first, numbering children from 1 in their path; with depth 1 the document
        /// is written with path "", then its children as "/1", "/2", and grandchildren are not
        /// written.
        /// </summary>
        private void WriteDoc(string tag, int level, IXPlmDocument doc, int depthLeft, bool toXml, string path)
        {
            // A null document or child still gets a line, so gaps in the tree stay visible.
            if (doc == null) { Write(tag, level, "DOCUMENT", path + " (null)"); return; }
            Write(tag, level, "DOCUMENT", path + (doc.ParameterList == null ? "" : toXml ? doc.ParameterList.toXMLString() : doc.ParameterList.toString()));
            if (depthLeft <= 0 || doc.Children == null) return;
            int i = 0;
            foreach (IXPlmDocument child in doc.Children) WriteDoc(tag, level, child, depthLeft - 1, toXml, path + "/" + (++i));
        }

        public void Close()
        {
            // The file name and level are kept, but nothing is written until Create runs again,
            // and indentation restarts from zero.
            Enabled = false;
            depth.Clear();
        }
    }
}
