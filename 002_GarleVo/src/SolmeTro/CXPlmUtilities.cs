using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using CalroTec;

namespace SolmeTro
{
    /// <summary>How Exec waits for the started process.</summary>
    public enum SWPdmExecType
    {
        SwPdmExec_Blocking = 0,
        SwPdmExec_NonBlocking = 1
    }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000101"), CoClass(typeof(CXPlmUtilitiesClass))]
    public interface CXPlmUtilities : IXPlmUtilities { }

    /// <summary>The suite's utilities: configuration, transactions, script engines, files and processes.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None), Guid("A0665203-7DCB-49AA-8B34-AC84357CDAA8"), ProgId("SolmeTro.CXPlmUtilities")]
    public class CXPlmUtilitiesClass : CXPlmUtilities
    {
        // ---- configuration ----
        public void ReadXmlConfigurationFiles() => XPlmConfiguration.Read();

        public string GetProperty(string name) => XPlmConfiguration.GetProperty(name);

        public string GetMessage(string id) => XPlmConfiguration.GetMessage(id);

        /// <summary>An environment variable; FenraTraRootDir falls back to the framework's root folder.</summary>
        public string GetEnv(string name)
        {
            string v = Environment.GetEnvironmentVariable(name);
            if (string.IsNullOrEmpty(v) && string.Equals(name, XPlmConfiguration.RootDirVariable, StringComparison.OrdinalIgnoreCase))
                v = XPlmConfiguration.RootDir;
            return v;
        }

        // ---- transactions ----
        /// <summary>The transaction named aliasName from xmlFile (in the root's xml folder, else the install folder's), filled from the document or list; null when the alias is absent.</summary>
        public IParameterList GetXmlParameterList(string xmlFile, string aliasName, object pDocument = null)
        {
            string path = Path.IsPathRooted(xmlFile) && File.Exists(xmlFile) ? xmlFile : Path.Combine(XPlmConfiguration.XmlDir, xmlFile);
            string installed = Path.Combine(XPlmConfiguration.InstallDir, "xml", xmlFile);
            if (!File.Exists(path) && File.Exists(installed)) path = installed;
            return Transaction(XDocument.Load(path).Root, aliasName, pDocument);
        }

        public IParameterList GetXmlParameterListFromXMLString(string xml, string aliasName, ref object pDocument) =>
            Transaction(XDocument.Parse(xml).Root, aliasName, pDocument);

        public IParameterList GetXmlParameterListFromXMLString2(string xml, string aliasName, ref object pDocument) =>
            Transaction(XDocument.Parse(xml).Root, aliasName, pDocument);

        /// <summary>
        /// Reads the transaction of that alias (FenraTra/Transaction/Aliasname + Import) or, for XML without
        /// transactions, the parameter list itself; fills each empty field from the context's field of the same name.
        /// </summary>
        internal static IParameterList Transaction(XElement root, string aliasName, object context)
        {
            XElement import;
            var transactions = root.DescendantsAndSelf("Transaction").ToList();
            if (transactions.Count > 0)
            {
                XElement t = transactions.FirstOrDefault(x => (string)x.Element("Aliasname") == aliasName)
                    ?? transactions.FirstOrDefault(x => string.Equals(((string)x.Element("Aliasname"))?.Trim(), aliasName, StringComparison.OrdinalIgnoreCase));
                if (t == null) return null;
                import = t.Element("Import") ?? new XElement("Import");
            }
            else import = root;
            IParameterList list = ParameterListXml.Read(import);
            DecryptFields(list);
            IParameterList source = context is IXPlmDocument d ? d.ParameterList : context as IParameterList;
            if (source != null) Fill(list, source);
            return list;
        }

        private static void DecryptFields(IParameterList list)
        {
            foreach (IField f in list.FieldCollection.Cast<IField>().Concat(list.StructureCollection.Cast<IStructure>().SelectMany(s => s.FieldCollection.Cast<IField>())))
            {
                IField flag = f.Attributes?.getItemByName("x3nc");
                if (flag == null || !string.Equals(flag.StringValue, "true", StringComparison.OrdinalIgnoreCase)) continue;
                f.Value = XPlmConfiguration.Decrypt(f.StringValue);
                f.Attributes.RemoveByName("x3nc");
                if (f.Attributes.Count == 0) f.Attributes = null;
            }
        }

        private static bool IsEmpty(IField f) => f.Value == null || (f.Value is string s && s.Length == 0);

        private static void Fill(IParameterList list, IParameterList source)
        {
            foreach (IField f in list.FieldCollection)
                if (IsEmpty(f)) Take(f, source.FieldCollection?.getItemByName(f.Name) ?? InStructures(source, f.Name));
            foreach (IStructure s in list.StructureCollection)
                foreach (IField f in s.FieldCollection)
                    if (IsEmpty(f))
                        Take(f, source.FieldCollection?.getItemByName(f.Name) ?? source.getStructure(s.Name)?.getFieldByName(f.Name) ?? InStructures(source, f.Name));
        }

        private static IField InStructures(IParameterList source, string name) =>
            source.StructureCollection?.Cast<IStructure>().Select(s => s.getFieldByName(name)).FirstOrDefault(x => x != null);

        private static void Take(IField target, IField from)
        {
            if (from != null) target.Value = from.Value;
        }

        // ---- script engines ----
        /// <summary>Creates the script engine by its ProgId and calls its RunMacro(methodName, pInput, pOutput).</summary>
        public void RunMacro(string progId, string methodName, ref IParameterList pInput, ref IParameterList pOutput)
        {
            if (pInput == null) pInput = new CParameterListClass();
            if (pOutput == null) pOutput = new CParameterListClass();
            object[] args = { methodName, pInput, pOutput };
            CallMacro(ComRegistry.CreateObject(progId), "RunMacro", args);
            pInput = (IParameterList)args[1];
            pOutput = (IParameterList)args[2];
        }

        /// <summary>Creates the script engine by its ProgId and calls its RunMacro2(methodName, pInput, pOutput) with documents.</summary>
        public void RunMacro2(string progId, string methodName, ref IXPlmDocument pInput, ref IXPlmDocument pOutput)
        {
            if (pInput == null) pInput = new CXPlmDocumentClass();
            if (pOutput == null) pOutput = new CXPlmDocumentClass();
            object[] args = { methodName, pInput, pOutput };
            CallMacro(ComRegistry.CreateObject(progId), "RunMacro2", args);
            pInput = (IXPlmDocument)args[1];
            pOutput = (IXPlmDocument)args[2];
        }

        /// <summary>
        /// CallByName for a macro: the public method of that name (any case) whose parameters take the arguments, so that
        /// a macro with a list and a document form is found (the VB late binder finds such ByRef overloads ambiguous);
        /// without such a method, CallByName. ByRef arguments come back in args.
        /// </summary>
        public static object CallMacro(object target, string methodName, object[] args)
        {
            MethodInfo m = target.GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance).FirstOrDefault(x =>
                string.Equals(x.Name, methodName, StringComparison.OrdinalIgnoreCase) && x.GetParameters().Length == args.Length
                && x.GetParameters().All(p => args[p.Position] == null || (p.ParameterType.IsByRef ? p.ParameterType.GetElementType() : p.ParameterType).IsInstanceOfType(args[p.Position])));
            if (m == null) return Microsoft.VisualBasic.Interaction.CallByName(target, methodName, Microsoft.VisualBasic.CallType.Method, args);
            try
            {
                return m.Invoke(target, args);
            }
            catch (TargetInvocationException e) when (e.InnerException != null)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }
        }

        // ---- files and paths (both separators, as the CAD hosts write Windows paths) ----
        private static int LastSeparator(string path) => path == null ? -1 : path.LastIndexOfAny(new[] { '\\', '/' });

        public string GetNameByPath(string path) => path?.Substring(LastSeparator(path) + 1);

        /// <summary>The folder part of a full name, without the last separator; null when there is none.</summary>
        public string GetPathByFullname(string fullName)
        {
            int i = LastSeparator(fullName);
            return i < 0 ? null : fullName.Substring(0, i == 2 && fullName[1] == ':' ? 3 : Math.Max(i, 1));
        }

        /// <summary>The extension in upper case without the dot; "" when there is none.</summary>
        public string GetExtension(string fileName)
        {
            string name = GetNameByPath(fileName) ?? "";
            int dot = name.LastIndexOf('.');
            return dot < 0 ? "" : name.Substring(dot + 1).ToUpperInvariant();
        }

        public string RemoveExtension(string fileName)
        {
            if (fileName == null) return null;
            int dot = fileName.LastIndexOf('.');
            return dot > LastSeparator(fileName) ? fileName.Substring(0, dot) : fileName;
        }

        public bool FileExist2(string fileName) => !string.IsNullOrEmpty(fileName) && File.Exists(fileName);

        /// <summary>Access check as _access: 0 exists, 2 writable, 4 readable, 6 both.</summary>
        public bool FileAccess(string fileName, int mode)
        {
            if (!FileExist2(fileName)) return false;
            try
            {
                if ((mode & 2) != 0)
                {
                    if ((File.GetAttributes(fileName) & FileAttributes.ReadOnly) != 0) return false;
                    using (new FileStream(fileName, FileMode.Open, System.IO.FileAccess.Write, FileShare.ReadWrite)) { }
                }
                if ((mode & 4) != 0)
                    using (new FileStream(fileName, FileMode.Open, System.IO.FileAccess.Read, FileShare.ReadWrite)) { }
                return true;
            }
            catch (Exception) { return false; }
        }

        /// <summary>The file's last write time, "yyyy-MM-dd HH:mm:ss".</summary>
        public string GetFileStamp(string fileName) =>
            File.GetLastWriteTime(fileName).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);

        /// <summary>The file's last write time in a form fit for file names, "yyyyMMddHHmmss".</summary>
        public string GetFileStamp2(string fileName) =>
            File.GetLastWriteTime(fileName).ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture);

        /// <summary>Appends the text to the file (creating file and folder).</summary>
        public void FileWrite(string fileName, string s)
        {
            string dir = Path.GetDirectoryName(Path.GetFullPath(fileName));
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            File.AppendAllText(fileName, s);
        }

        // ---- processes ----
        /// <summary>Starts the command line with a window style (0 hidden, 2 minimized, 3 maximized, else normal) and returns at once.</summary>
        public void Exec(string commandLine, int windowStyle)
        {
            ProcessWindowStyle style = windowStyle == 0 ? ProcessWindowStyle.Hidden : windowStyle == 2 || windowStyle == 6 || windowStyle == 7 ? ProcessWindowStyle.Minimized : windowStyle == 3 ? ProcessWindowStyle.Maximized : ProcessWindowStyle.Normal;
            Start(commandLine, style);
        }

        /// <summary>Starts the command line; waits for its end when blocking.</summary>
        public void Exec(string commandLine, SWPdmExecType execType)
        {
            using (Process p = Start(commandLine, ProcessWindowStyle.Normal))
                if (execType == SWPdmExecType.SwPdmExec_Blocking) p?.WaitForExit();
        }

        private static Process Start(string commandLine, ProcessWindowStyle style)
        {
            string line = commandLine.Trim(), file, args;
            if (line.StartsWith("\""))
            {
                int end = line.IndexOf('"', 1);
                file = end < 0 ? line.Substring(1) : line.Substring(1, end - 1);
                args = end < 0 ? "" : line.Substring(end + 1).TrimStart();
            }
            else
            {
                int sp = line.IndexOf(' ');
                file = sp < 0 ? line : line.Substring(0, sp);
                args = sp < 0 ? "" : line.Substring(sp + 1);
            }
            return Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, WindowStyle = style });
        }

        public string CreateGuid() => Guid.NewGuid().ToString("B").ToUpperInvariant();

        // ---- encryption ----
        /// <summary>A field holding the encrypted value, marked with the attribute x3nc="true".</summary>
        public IField Encrypt(string name, string value)
        {
            var f = new CFieldClass { Name = name, Value = XPlmConfiguration.Encrypt(value), Attributes = new CFieldCollectionClass() };
            f.Attributes.AddField("x3nc", "true");
            return f;
        }

        /// <summary>The encrypted value of a logon setting.</summary>
        public string EncryptLogon2(string name, string value) => XPlmConfiguration.Encrypt(value);
    }
}
