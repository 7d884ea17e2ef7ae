// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices (accoremgd/acmgd): the application with its
// system variables and events, the document manager and its documents. The state lives in AcadStandIn.Host.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using AcadStandIn;

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static class Application
    {
        public static DocumentCollection DocumentManager => Host.Documents;
        /// <summary>
        /// Version is fixed at 24.1 in this stub, whereas AutoCAD reports the release that is
        /// running.
        /// </summary>
        public static Version Version => new Version(24, 1);
        public static object GetSystemVariable(string name) => Host.GetVar(name);
        public static void SetSystemVariable(string name, object value) => Host.SetVar(name, value);
        /// <summary>
        /// The message goes to Host.Out with a leading "** " and the call returns at once, whereas
        /// AutoCAD shows a modal alert dialog.
        /// </summary>
        public static void ShowAlertDialog(string message) => Host.Out.WriteLine("** " + message);
        /// <summary>
        /// Does nothing here, unlike AutoCAD, which redraws the display.
        /// </summary>
        public static void UpdateScreen() { }
        public static event EventHandler Idle;
        public static event EventHandler QuitWillStart;
        internal static void RaiseIdle() => Idle?.Invoke(null, EventArgs.Empty);
        internal static void RaiseQuitWillStart() => QuitWillStart?.Invoke(null, EventArgs.Empty);
        internal static void ClearHandlers() { Idle = null; QuitWillStart = null; }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class Application
    {
        public static DocumentCollection DocumentManager => Host.Documents;
        public static Version Version => Core.Application.Version;
        public static object GetSystemVariable(string name) => Host.GetVar(name);
        public static void SetSystemVariable(string name, object value) => Host.SetVar(name, value);
        public static void ShowAlertDialog(string message) => Core.Application.ShowAlertDialog(message);
        public static void UpdateScreen() { }
        public static object AcadApplication => Host.ComApplication;
        public static object MenuGroups => Host.ComApplication.MenuGroups;
        public static event EventHandler Idle { add => Core.Application.Idle += value; remove => Core.Application.Idle -= value; }
        public static event EventHandler QuitWillStart { add => Core.Application.QuitWillStart += value; remove => Core.Application.QuitWillStart -= value; }
    }

    public class DocumentCollectionEventArgs : EventArgs
    {
        public Document Document { get; }
        public DocumentCollectionEventArgs(Document document) { Document = document; }
    }
    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);
    public delegate void ExecuteInApplicationContextCallback(object userData);

    public sealed class DocumentLock : IDisposable
    {
        /// <summary>
        /// Disposing releases nothing, and LockDocument takes no lock in this stub. Code that needs
        /// a document lock in AutoCAD therefore runs the same here with or without one.
        /// </summary>
        public void Dispose() { }
    }

    public class Document
    {
        private readonly Dictionary<string, object> lisp = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        internal Document(Database db, bool readOnly) { Database = db; IsReadOnly = readOnly; db.ReadOnly = readOnly; Editor = new Editor(this); }
        public Database Database { get; }
        public Editor Editor { get; }
        /// <summary>The drawing's full path; empty for a drawing not yet saved.</summary>
        public string Name => Database.Filename;
        public bool IsNamedDrawing => Database.Filename.Length > 0;
        public bool IsReadOnly { get; }
        public TransactionManager TransactionManager => Database.TransactionManager;
        public Autodesk.AutoCAD.Windows.Window Window { get; } = new Autodesk.AutoCAD.Windows.Window();
        public DocumentLock LockDocument() => new DocumentLock();
        public object GetLispSymbol(string name) => lisp.TryGetValue(name, out object v) ? v : null;
        public void SetLispSymbol(string name, object value) => lisp[name] = value;
        public void CloseAndDiscard() => Host.Documents.Close(this);
        public void CloseAndSave(string fileName)
        {
            Database.SaveAs(fileName, DwgVersion.Current);
            Host.Documents.Close(this);
        }
    }

    public class DocumentCollection : IEnumerable
    {
        private readonly List<Document> docs = new List<Document>();
        private Document active;
        public event DocumentCollectionEventHandler DocumentCreated;
        public event DocumentCollectionEventHandler DocumentToBeDestroyed;
        public event DocumentCollectionEventHandler DocumentActivated;

        public int Count => docs.Count;
        public bool IsApplicationContext { get; private set; }
        public Document MdiActiveDocument
        {
            get => active;
            set
            {
                if (value == active) return;
                active = value;
                HostApplicationServices.ResetWorkingDatabase();
                if (value != null) DocumentActivated?.Invoke(this, new DocumentCollectionEventArgs(value));
            }
        }
        public IEnumerator GetEnumerator() => docs.ToList().GetEnumerator();

        public Document Open(string fileName) => Open(fileName, false);
        public Document Open(string fileName, bool forReadOnly) => Open(fileName, forReadOnly, null);
        public Document Open(string fileName, bool forReadOnly, string password)
        {
            string full = Path.GetFullPath(fileName.Replace('\\', Path.DirectorySeparatorChar));
            Document open = docs.FirstOrDefault(d => string.Equals(d.Name, full, StringComparison.OrdinalIgnoreCase));
            if (open != null) { MdiActiveDocument = open; return open; }
            var db = new Database(false, true);
            db.ReadDwgFile(full, FileOpenMode.OpenForReadAndAllShare, true, "");
            db.ResolveXrefs(true, false);
            return AddDocument(new Document(db, forReadOnly || (File.GetAttributes(full) & FileAttributes.ReadOnly) != 0));
        }

        /// <summary>A new unnamed drawing, from the template when it exists.</summary>
        public Document Add(string templateFileName)
        {
            var db = new Database(true, false);
            if (!string.IsNullOrEmpty(templateFileName) && File.Exists(templateFileName.Replace('\\', Path.DirectorySeparatorChar)))
            {
                db = new Database(false, true);
                db.ReadDwgFile(templateFileName, FileOpenMode.OpenForReadAndAllShare, true, "");
                db.ResolveXrefs(true, false);
                db.ClearFilename();
            }
            Document doc = AddDocument(new Document(db, false));
            Host.ComApplication.RaiseNewDrawing();
            return doc;
        }

        private Document AddDocument(Document doc)
        {
            docs.Add(doc);
            doc.Database.SaveComplete += (s, e) => Host.ComApplication.RaiseEndSave(e.FileName);
            DocumentCreated?.Invoke(this, new DocumentCollectionEventArgs(doc));
            MdiActiveDocument = doc;
            return doc;
        }

        internal void Close(Document doc)
        {
            DocumentToBeDestroyed?.Invoke(this, new DocumentCollectionEventArgs(doc));
            docs.Remove(doc);
            if (active == doc) MdiActiveDocument = docs.LastOrDefault();
        }

        public void ExecuteInApplicationContext(ExecuteInApplicationContextCallback callback, object data)
        {
            IsApplicationContext = true;
            try { callback(data); }
            finally { IsApplicationContext = false; }
        }

        internal void ClearHandlers() { DocumentCreated = null; DocumentToBeDestroyed = null; DocumentActivated = null; }
        internal void Reset() { docs.Clear(); active = null; ClearHandlers(); }
    }
}
