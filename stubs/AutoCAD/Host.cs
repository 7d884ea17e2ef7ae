// Stand-in for the AutoCAD host program: loads the add-ins (IExtensionApplication.Initialize, then Idle), shows
// its ribbon, runs the [CommandMethod] commands and its own commands typed at the prompt or read from a script,
// answers the editor's prompts from the same input, keeps the system variables, lists the ribbon and clicks a
// button by its id. acad.exe (Host/) is its console; tests drive it through this class.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Windows;
using CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AcadStandIn
{
    public static class Host
    {
        private static readonly Dictionary<string, MethodInfo> commands = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);
        private static readonly Dictionary<Type, Dictionary<Document, object>> instances = new Dictionary<Type, Dictionary<Document, object>>();
        private static readonly List<IExtensionApplication> apps = new List<IExtensionApplication>();
        private static readonly List<Assembly> loaded = new List<Assembly>();
        private static readonly Queue<string> pending = new Queue<string>();
        private static readonly Queue<string> queued = new Queue<string>();
        private static Dictionary<string, object> vars = DefaultVars();

        public static TextReader In { get; set; } = Console.In;
        public static TextWriter Out { get; set; } = Console.Out;
        /// <summary>Writes each answer read after its prompt (for input that is not typed).</summary>
        public static bool Echo { get; set; }
        public static bool Quitting { get; private set; }
        public static DocumentCollection Documents { get; } = new DocumentCollection();
        internal static ComApplication ComApplication { get; } = new ComApplication();
        public static IEnumerable<string> CommandNames => commands.Keys.OrderBy(k => k);

        private static Dictionary<string, object> DefaultVars() => new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            { "BACKGROUNDPLOT", (short)2 }, { "SECURELOAD", (short)1 }, { "TRUSTEDPATHS", "" }, { "FILEDIA", (short)1 }, { "CMDECHO", (short)1 },
            { "LTSCALE", 1.0 }, { "CLAYER", "0" }, { "ACADVER", "24.1s" }, { "PRODUCT", "AutoCAD" }
        };

        // ---- system variables
        public static object GetVar(string name)
        {
            Document doc = Documents.MdiActiveDocument;
            switch (name.ToUpperInvariant())
            {
                case "DWGTITLED": return (short)(doc != null && doc.IsNamedDrawing ? 1 : 0);
                // An unsaved drawing is always called Drawing.dwg here, where AutoCAD numbers new
                // drawings as Drawing1.dwg, Drawing2.dwg and so on.
                case "DWGNAME": return doc != null && doc.IsNamedDrawing ? Path.GetFileName(doc.Name) : "Drawing.dwg";
                case "DWGPREFIX": return (doc != null && doc.IsNamedDrawing ? Path.GetDirectoryName(doc.Name) : Environment.CurrentDirectory) + Path.DirectorySeparatorChar;
                case "CTAB": return doc?.Database.CurrentLayoutName ?? "Model";
            }
            if (vars.TryGetValue(name, out object v)) return v;
            throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "unknown system variable " + name);
        }

        public static void SetVar(string name, object value)
        {
            string n = name.ToUpperInvariant();
            if (n == "CTAB") { LayoutManager.Current.CurrentLayout = Convert.ToString(value); return; }
            if (n == "DWGTITLED" || n == "DWGNAME" || n == "DWGPREFIX" || n == "ACADVER" || n == "PRODUCT" || !vars.ContainsKey(name))
                throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "cannot set system variable " + name);
            vars[name] = Convert.ChangeType(value, vars[name].GetType(), CultureInfo.InvariantCulture);
        }

        // ---- the native accore stand-in hands acedCommandS's tokens here
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate int NativeCommand([MarshalAs(UnmanagedType.LPWStr)] string text);
        private static readonly NativeCommand nativeCommand = text => RunCommand(text.Split('\n')) ? 5100 : -5001;
        [DllImport("accore.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern void acadstandin_set_command_callback(NativeCommand callback);

        // ---- start, add-ins, quit
        /// <summary>Opens the drawing (or a new one), loads the add-ins (those given, else every assembly beside
        /// this one that uses the AutoCAD API), raises Idle, then shows the ribbon.</summary>
        public static void Start(string drawing, params Assembly[] addins)
        {
            EnsureRegistry();
            try { acadstandin_set_command_callback(nativeCommand); }
            catch (System.Exception e) when (e is DllNotFoundException || e is EntryPointNotFoundException) { }
            if (!string.IsNullOrEmpty(drawing)) Documents.Open(drawing, false);
            else Documents.Add("");
            foreach (Assembly a in addins != null && addins.Length > 0 ? addins : FindAddins()) Load(a);
            CoreApp.RaiseIdle();
            ComponentManager.Ribbon = new RibbonControl();
            Autodesk.AutoCAD.Ribbon.RibbonServices.RibbonPaletteSet = new Autodesk.AutoCAD.Ribbon.RibbonPaletteSet();
            ComponentManager.RaiseItemInitialized(new RibbonItem { Id = "ACAD.Ribbon" });
            RunQueued();
            CoreApp.RaiseIdle();
        }

        private static IEnumerable<Assembly> FindAddins()
        {
            string folder = Path.GetDirectoryName(typeof(Host).Assembly.Location);
            foreach (string dll in Directory.GetFiles(folder, "*.dll").OrderBy(f => f))
            {
                Assembly a = null;
                try
                {
                    AssemblyName name = AssemblyName.GetAssemblyName(dll);
                    if (name.Name == "AutoCAD") continue;
                    a = Assembly.Load(name);
                    if (!a.GetReferencedAssemblies().Any(r => r.Name == "AutoCAD")) a = null;
                }
                catch (System.Exception) { a = null; }
                if (a != null) yield return a;
            }
        }

        public static void NetLoad(string path) => Load(Assembly.LoadFrom(Path.GetFullPath(path.Replace('\\', Path.DirectorySeparatorChar))));

        /// <summary>Registers the assembly's commands and starts its extension applications.</summary>
        public static void Load(Assembly assembly)
        {
            if (loaded.Contains(assembly)) return;
            loaded.Add(assembly);
            Type[] types;
            try { types = assembly.GetTypes(); }
            catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
            foreach (Type t in types)
                foreach (MethodInfo m in t.GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static | BindingFlags.DeclaredOnly))
                    foreach (CommandMethodAttribute c in m.GetCustomAttributes(typeof(CommandMethodAttribute), false))
                    {
                        if (commands.ContainsKey(c.GlobalName)) Out.WriteLine("\nCommand " + c.GlobalName + " of " + t.FullName + " is already defined; not registered again.");
                        else commands[c.GlobalName] = m;
                    }
            foreach (Type t in types.Where(t => typeof(IExtensionApplication).IsAssignableFrom(t) && !t.IsAbstract && !t.IsInterface))
            {
                var app = (IExtensionApplication)Activator.CreateInstance(t);
                apps.Add(app);
                app.Initialize();
            }
        }

        private static void EnsureRegistry()
        {
            try { Microsoft.Win32.Registry.LocalMachine.CreateSubKey(HostApplicationServices.Current.MachineRegistryProductRootKey + @"\Applications")?.Close(); }
            catch (System.Exception) { }
        }

        public static void Quit()
        {
            if (Quitting) return;
            Quitting = true;
            CoreApp.RaiseQuitWillStart();
            foreach (IExtensionApplication app in apps) app.Terminate();
            foreach (Document d in Documents.Cast<Document>().ToList()) Documents.Close(d);
        }

        /// <summary>Back to a host with nothing loaded (for tests that start it again).</summary>
        public static void Reset()
        {
            commands.Clear(); instances.Clear(); apps.Clear(); loaded.Clear(); pending.Clear(); queued.Clear();
            vars = DefaultVars();
            Quitting = false;
            Documents.Reset();
            CoreApp.ClearHandlers();
            ComponentManager.ClearHandlers();
            ComponentManager.Ribbon = null;
            Autodesk.AutoCAD.Ribbon.RibbonServices.RibbonPaletteSet = null;
            ComApplication.ClearHandlers();
            HostApplicationServices.ResetWorkingDatabase();
            PlottingReset();
        }

        private static void PlottingReset() => Autodesk.AutoCAD.PlottingServices.PlotFactory.ProcessPlotState = Autodesk.AutoCAD.PlottingServices.ProcessPlotState.NotPlotting;

        // ---- input and commands
        /// <summary>The next answer: what is left of the typed command line, else the next input line.</summary>
        public static string ReadAnswer()
        {
            if (pending.Count > 0) { string a = pending.Dequeue(); if (Echo) Out.WriteLine(a); return a; }
            string line = In.ReadLine();
            if (Echo && line != null) Out.WriteLine(line);
            return line;
        }

        /// <summary>Runs one command line, then the commands sent meanwhile, then raises Idle.</summary>
        public static void Execute(string line)
        {
            RunLine(line);
            RunQueued();
            CoreApp.RaiseIdle();
        }

        private static void RunLine(string line)
        {
            line = (line ?? "").Trim();
            if (line.Length == 0) return;
            if (line.StartsWith("(")) { Lisp(line); return; }
            RunCommand(Tokenize(line).ToArray());
        }

        /// <summary>Runs a command with answers for its prompts; answers left over are run as the next command.</summary>
        public static bool RunCommand(string[] tokens)
        {
            tokens = tokens.SkipWhile(t => t.Length == 0).ToArray();
            if (tokens.Length == 0) return true;
            string[] outer = pending.ToArray();
            pending.Clear();
            foreach (string t in tokens.Skip(1)) pending.Enqueue(t);
            bool ok = Dispatch(tokens[0].TrimStart('_', '.'));
            string[] rest = pending.ToArray();
            pending.Clear();
            if (rest.Length > 0) RunCommand(rest);
            foreach (string t in outer) pending.Enqueue(t);
            return ok;
        }

        internal static void Queue(string commandText)
        {
            foreach (string l in commandText.Split('\n', '\r')) if (l.Trim().Length > 0) queued.Enqueue(l.Trim());
        }

        private static void RunQueued()
        {
            while (queued.Count > 0) RunLine(queued.Dequeue());
        }

        public static void RunScript(string path)
        {
            TextReader old = In;
            In = new StringReader(File.ReadAllText(path.Replace('\\', Path.DirectorySeparatorChar)));
            try
            {
                string line;
                while (!Quitting && (line = In.ReadLine()) != null)
                {
                    if (Echo) Out.WriteLine("Command: " + line);
                    Execute(line);
                }
            }
            finally { In = old; }
        }

        private static IEnumerable<string> Tokenize(string line)
        {
            var sb = new StringBuilder();
            bool quoted = false, any = false;
            foreach (char c in line)
            {
                if (c == '"') { quoted = !quoted; any = true; }
                else if (char.IsWhiteSpace(c) && !quoted) { if (any) yield return sb.ToString(); sb.Clear(); any = false; }
                else { sb.Append(c); any = true; }
            }
            if (any) yield return sb.ToString();
        }

        /// <summary>
        /// Only (setq name value) is understood here; AutoCAD evaluates any AutoLISP expression
        /// typed at the prompt.
        /// </summary>
        private static void Lisp(string line)
        {
            var t = Tokenize(line.Trim('(', ')')).ToList();
            if (t.Count == 3 && t[0].Equals("setq", StringComparison.OrdinalIgnoreCase))
            {
                object v = double.TryParse(t[2], NumberStyles.Float, CultureInfo.InvariantCulture, out double d) && !line.Contains("\"") ? (object)d : t[2];
                Documents.MdiActiveDocument?.SetLispSymbol(t[1], v);
                Out.WriteLine(Convert.ToString(v, CultureInfo.InvariantCulture));
            }
            else Out.WriteLine("; error: only (setq name value) is known here");
        }

        private static string Arg(string prompt)
        {
            Out.Write(prompt);
            return ReadAnswer() ?? "";
        }

        private static bool Dispatch(string name)
        {
            if (commands.TryGetValue(name, out MethodInfo m))
            {
                object target = m.IsStatic ? null : Instance(m.DeclaringType);
                try { m.Invoke(target, null); }
                catch (TargetInvocationException e) { Out.WriteLine("\n; error: " + e.InnerException); return false; }
                return true;
            }
            Document doc = Documents.MdiActiveDocument;
            try
            {
                switch (name.ToUpperInvariant())
                {
                    case "OPEN": Documents.Open(Arg("\nFile to open: "), false); return true;
                    case "NEW": Documents.Add(pending.Count > 0 ? pending.Dequeue() : ""); return true;
                    case "QSAVE":
                    case "SAVE":
                        if (doc.IsNamedDrawing) doc.Database.Save(); else doc.Database.SaveAs(Arg("\nSave drawing as: "), DwgVersion.Current);
                        return true;
                    case "SAVEAS": doc.Database.SaveAs(Arg("\nSave drawing as: "), DwgVersion.Current); return true;
                    // CLOSE discards the drawing without asking, where AutoCAD asks whether to
                    // save a changed drawing.
                    case "CLOSE": doc.CloseAndDiscard(); return true;
                    case "QUIT":
                    case "EXIT": Quit(); return true;
                    case "NETLOAD": NetLoad(Arg("\nAssembly file name: ")); return true;
                    case "SCRIPT": RunScript(Arg("\nScript file: ")); return true;
                    case "RIBBON": foreach (string l in ListRibbon()) Out.WriteLine(l); return true;
                    case "CLICK": Click(Arg("\nButton id: ")); return true;
                    case "COMMANDS": foreach (string c in CommandNames) Out.WriteLine(c); return true;
                    case "SETVAR": { string v = Arg("\nVariable name: "); SetVar(v, Arg("\nNew value for " + v + ": ")); return true; }
                    case "GETVAR": Out.WriteLine(Convert.ToString(GetVar(Arg("\nVariable name: ")), CultureInfo.InvariantCulture)); return true;
                    case "LAYOUTS": foreach (Layout l in doc.Database.Layouts()) Out.WriteLine(l.LayoutName); return true;
                    case "ATTSET": return AttSet(doc, Arg("\nBlock name: "), Arg("\nTag: "), Arg("\nNew value: "));
                    // REGEN does nothing here, unlike AutoCAD, which regenerates the drawing.
                    case "REGEN": return true;
                }
                if (vars.ContainsKey(name) || name.Equals("CTAB", StringComparison.OrdinalIgnoreCase)) { SetVar(name, Arg("\nNew value for " + name.ToUpperInvariant() + ": ")); return true; }
            }
            catch (System.Exception e) { Out.WriteLine("\n; error: " + e.Message); return false; }
            Out.WriteLine("\nUnknown command \"" + name.ToUpperInvariant() + "\".");
            return false;
        }

        /// <summary>Sets an attribute of every reference of a block in the active drawing.</summary>
        private static bool AttSet(Document doc, string block, string tag, string value)
        {
            Database db = doc.Database;
            var bt = (BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead);
            if (!bt.Has(block)) { Out.WriteLine("\nNo block " + block + "."); return false; }
            int n = 0;
            foreach (ObjectId id in ((BlockTableRecord)bt[block].GetObject(OpenMode.ForRead)).GetBlockReferenceIds(true, false))
                foreach (ObjectId a in ((BlockReference)id.GetObject(OpenMode.ForRead)).AttributeCollection)
                {
                    var att = (AttributeReference)a.GetObject(OpenMode.ForWrite);
                    if (string.Equals(att.Tag, tag, StringComparison.OrdinalIgnoreCase)) { att.TextString = value; n++; }
                }
            Out.WriteLine("\n" + n + " attribute(s) changed.");
            return true;
        }

        private static object Instance(Type type)
        {
            Document doc = Documents.MdiActiveDocument;
            if (!instances.TryGetValue(type, out var perDoc)) instances[type] = perDoc = new Dictionary<Document, object>();
            if (doc == null) return Activator.CreateInstance(type, true);
            if (!perDoc.TryGetValue(doc, out object o)) perDoc[doc] = o = Activator.CreateInstance(type, true);
            return o;
        }

        // ---- ribbon
        private static IEnumerable<Tuple<string, RibbonItem>> Buttons()
        {
            if (ComponentManager.Ribbon == null) yield break;
            foreach (RibbonTab tab in ComponentManager.Ribbon.Tabs)
                foreach (RibbonPanel panel in tab.Panels)
                    foreach (RibbonItem item in Flatten(panel.Source?.Items))
                        yield return Tuple.Create(tab.Title + " / " + panel.Source.Title, item);
        }

        private static IEnumerable<RibbonItem> Flatten(IEnumerable<RibbonItem> items)
        {
            if (items == null) yield break;
            foreach (RibbonItem i in items)
            {
                if (i is RibbonButton) yield return i;
                IEnumerable<RibbonItem> inner = (i as RibbonRowPanel)?.Items ?? (i as RibbonListButton)?.Items;
                foreach (RibbonItem c in Flatten(inner)) yield return c;
            }
        }

        private static string IdOf(RibbonItem i) => i.Id ?? i.Text;

        /// <summary>One line per tab and per button: tab, panel, button id (its Id, else its text), engine and macro.</summary>
        public static IEnumerable<string> ListRibbon()
        {
            if (ComponentManager.Ribbon == null) { yield return "(no ribbon)"; yield break; }
            foreach (RibbonTab tab in ComponentManager.Ribbon.Tabs)
                yield return "Tab: " + tab.Title + " (" + tab.Id + ")" + (tab.IsActive ? " active" : "");
            foreach (var b in Buttons())
            {
                var button = b.Item2 as RibbonButton;
                yield return "  " + b.Item1 + " / [" + IdOf(b.Item2) + "] " + b.Item2.Text + " -> " + button?.GroupName + " " + button?.CommandParameter
                    + (b.Item2 is RibbonSplitButton ? " (split button)" : "");
            }
        }

        /// <summary>Clicks the button whose id (its Id, else its text) or macro is given, as the ribbon does.</summary>
        public static bool Click(string id)
        {
            var button = Buttons().Select(b => b.Item2).OfType<RibbonButton>().FirstOrDefault(b => string.Equals(IdOf(b), id, StringComparison.OrdinalIgnoreCase))
                ?? Buttons().Select(b => b.Item2).OfType<RibbonButton>().FirstOrDefault(b => string.Equals(Convert.ToString(b.CommandParameter), id, StringComparison.OrdinalIgnoreCase));
            if (button == null) { Out.WriteLine("\nNo ribbon button " + id + "."); return false; }
            if (button.CommandHandler != null && button.CommandHandler.CanExecute(button)) button.CommandHandler.Execute(button);
            RunQueued();
            CoreApp.RaiseIdle();
            return true;
        }

        // ---- console
        /// <summary>acad [drawing] [/i drawing] [/s script]: with a script, runs it and quits; else reads commands until QUIT.</summary>
        public static int Run(string[] args)
        {
            string drawing = null, script = null;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i].Equals("/i", StringComparison.OrdinalIgnoreCase) && i + 1 < args.Length) drawing = args[++i];
                else if (args[i].Equals("/s", StringComparison.OrdinalIgnoreCase) && i + 1 < args.Length) script = args[++i];
                else if (!args[i].StartsWith("/") || System.IO.File.Exists(args[i])) drawing = args[i];
            }
            Echo = Console.IsInputRedirected || script != null;
            Out.WriteLine("AutoCAD stand-in " + CoreApp.Version + (drawing != null ? " - " + drawing : ""));
            Start(drawing);
            if (script != null) { RunScript(script); Quit(); return 0; }
            while (!Quitting)
            {
                Out.Write("\nCommand: ");
                string line = In.ReadLine();
                if (line == null) { Quit(); break; }
                if (Echo) Out.WriteLine(line);
                Execute(line);
            }
            return 0;
        }
    }

    /// <summary>The COM application object (Autodesk.AutoCAD.Interop.AcadApplication) of the host.</summary>
    internal class ComApplication : AcadApplication
    {
        private readonly Dictionary<Document, ComDocument> wrappers = new Dictionary<Document, ComDocument>();
        /// <summary>
        /// Setting Visible only stores the value, where AutoCAD shows or hides its main window.
        /// </summary>
        public bool Visible { get; set; } = true;
        public AcadDocuments Documents => new ComDocuments(this);
        public AcadDocument ActiveDocument
        {
            get => Wrap(Host.Documents.MdiActiveDocument);
            set => Host.Documents.MdiActiveDocument = ((ComDocument)value).Document;
        }
        public AcadMenuGroups MenuGroups { get; } = new ComMenuGroups();
        /// <summary>
        /// Gives the process id, not the handle of the main window that AutoCAD gives.
        /// </summary>
        public int HWND => System.Diagnostics.Process.GetCurrentProcess().Id;
        public string Version => "24.1s";
        public void Quit() => Host.Quit();
        public event _DAcadApplicationEvents_NewDrawingEventHandler NewDrawing;
        public event _DAcadApplicationEvents_EndSaveEventHandler EndSave;
        internal void RaiseNewDrawing() => NewDrawing?.Invoke();
        internal void RaiseEndSave(string file) => EndSave?.Invoke(file);
        internal void ClearHandlers() { NewDrawing = null; EndSave = null; wrappers.Clear(); }
        internal AcadDocument Wrap(Document d)
        {
            if (d == null) return null;
            if (!wrappers.TryGetValue(d, out ComDocument w)) wrappers[d] = w = new ComDocument(d);
            return w;
        }
    }

    internal class ComDocuments : AcadDocuments
    {
        private readonly ComApplication app;
        internal ComDocuments(ComApplication app) { this.app = app; }
        public int Count => Host.Documents.Count;
        public AcadDocument Add(object Template = null) => app.Wrap(Host.Documents.Add(Template as string));
        /// <summary>
        /// Password is ignored, unlike AutoCAD, which uses it to open a password-protected drawing.
        /// </summary>
        public AcadDocument Open(string Name, object ReadOnly = null, object Password = null) => app.Wrap(Host.Documents.Open(Name, ReadOnly != null && Convert.ToBoolean(ReadOnly)));
        public IEnumerator GetEnumerator() => Host.Documents.Cast<Document>().Select(app.Wrap).ToList().GetEnumerator();
    }

    internal class ComDocument : AcadDocument
    {
        internal ComDocument(Document d) { Document = d; }
        internal Document Document { get; }
        public string FullName => Document.Name;
        /// <summary>
        /// An unsaved drawing is always called Drawing.dwg here, where AutoCAD numbers new
        /// drawings.
        /// </summary>
        public string Name => Document.IsNamedDrawing ? Path.GetFileName(Document.Name) : "Drawing.dwg";
        /// <summary>Queued: runs after the code that sends it returns.</summary>
        public void SendCommand(string Command) => Host.Queue(Command);
        public void Close(object SaveChanges = null, object FileName = null)
        {
            if (SaveChanges != null && Convert.ToBoolean(SaveChanges)) Document.CloseAndSave(FileName as string ?? Document.Name);
            else Document.CloseAndDiscard();
        }
    }

    internal class ComMenuGroups : AcadMenuGroups
    {
        /// <summary>
        /// A single fixed group is listed, where AutoCAD lists the menu groups loaded at the time.
        /// </summary>
        private readonly string[] groups = { "ACAD" };
        public int Count => groups.Length;
        public IEnumerator GetEnumerator() => groups.GetEnumerator();
    }
}
