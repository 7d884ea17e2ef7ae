/*
 * Connects a PLM client to AutoCAD: public members take a document object or a drawing path, do
 * their work inside document locks and database transactions, and return results as IXPlmDocument
 * trees, field collections and structures. The xref and attachment walkers (the getChildren
 * overloads, GetAttachements, TraverseBOMChildren) descend the host xref graph recursively, and
 * some of them use Father links and findPresence to stop at drawings already present among the
 * ancestors. Members that take a path use the open document when GetDocumentByName finds one, and
 * otherwise read the file into a private Database. OpenTmpDatabase and CloseTmpDatabase swap such
 * a database in and out as the working database and must be called in pairs, because the previous
 * one is kept in m_workingDataBase. Most public members log entry and exit through the connector
 * and rethrow failures wrapped with the full exception text, while a few only log the failure and
 * return.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using System.Globalization;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.EditorInput;

using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using ApplicationServices = Autodesk.AutoCAD.ApplicationServices;
using Exception = System.Exception;

namespace SelroNex
{
    /// <summary>
    /// Implements IAutoCADCoreConnect on top of the AutoCAD .NET API. Every call into the drawing
    /// runs on the AutoCAD side, and results go back to the caller as CalroTec COM
    /// objects. Logging goes through m_ComConnector, so nothing is logged until SetComConnector has
    /// been called.
    /// </summary>
    class CAutoCADCoreConnect : IAutoCADCoreConnect
    {
        /// <summary>
        /// Working database that was current before OpenTmpDatabase switched to a side database.
        /// CloseTmpDatabase puts it back and resets this field to null. A second OpenTmpDatabase
        /// before the matching CloseTmpDatabase would overwrite the saved value with the first side
        /// database, so the calls must not be nested.
        /// </summary>
        Autodesk.AutoCAD.DatabaseServices.Database m_workingDataBase;
        /// <summary>
        /// Link back to the calling client. WriteLogMessage and Save test it for null. TraverseBOM
        /// and CreateBasicDocumentAttachment dereference it directly, so SetComConnector has to run
        /// before either of them is called.
        /// </summary>
        XPlmAutoCADConnector.IAutoCAD m_ComConnector;
        /// <summary>
        /// Helper that opens and closes drawings for getChildrenOpen when a referenced file is not
        /// already open. Nothing here creates it, so it must be assigned through NoneCoreConnect
        /// before that path runs.
        /// </summary>
        CAutoCADNoneCoreConnect m_NoneCoreConnect;
        /// <summary>
        /// Pause in milliseconds that getChildrenOpen takes before visiting each child reference.
        /// At the default of 3000, a drawing with four direct xrefs waits 12 seconds at that level
        /// alone, on top of the time its nested levels take.
        /// </summary>
        int m_traverseSleep = 3000;

        [CommandMethod("TESTMESSAGE2")]
        public void TestMessage2()
        {
            MessageBox.Show("Test");
        }

        /// <summary>
        /// Lets the client change the per-child pause used by getChildrenOpen. A value of 0 makes
        /// Thread.Sleep return without waiting.
        /// </summary>
        public int TraverseSleep
        {
            get { return m_traverseSleep; }
            set { m_traverseSleep = value; }
        }

        /// <summary>
        /// Setter through which the client supplies the open/close helper that getChildrenOpen
        /// depends on.
        /// </summary>
        public CAutoCADNoneCoreConnect NoneCoreConnect
        {
            get { return m_NoneCoreConnect; }
            set { m_NoneCoreConnect = value; }
        }

        /// <summary>
        /// Every message carries a numeric level and a type tag ("inf", "dbg" or "err"). Entry and
        /// exit lines and errors use level 10, and trace lines use 1000 to 1600. What the levels
        /// mean is decided on the connector's side.
        /// </summary>
        private void WriteLogMessage(int loglevel, string message, string logType)
        {
            if (m_ComConnector != null)
            {
                m_ComConnector.WriteLogMessage(loglevel, message, logType);
            }
        }

        /// <summary>
        /// Flattens an exception chain into text: the message and stack trace of ex, then the same
        /// for each InnerException in turn, outermost first. Callers pass a null builder by ref and
        /// get back the one created here. For example, a wrapper exception with one inner exception
        /// yields four lines: outer message, outer stack, inner message, inner stack.
        /// </summary>
        void ErrorHandling(Exception ex, ref System.Text.StringBuilder sb)
        {
            if (sb == null)
            {
                sb = new System.Text.StringBuilder();
            }

            sb.AppendLine(ex.Message);
            sb.AppendLine(ex.StackTrace);
            if (ex.InnerException != null)
            {
                ErrorHandling(ex.InnerException, ref sb);
            }
        }
        /// <summary>
        /// Only stores the reference. From here on, log output and the connector-backed calls go to
        /// this object.
        /// </summary>
        public void SetComConnector(ref XPlmAutoCADConnector.IAutoCAD comConnector)
        {
            m_ComConnector = comConnector;
        }
        private void dmpchildren(CalroTec.IXPlmDocument idoc, int number, int depth)
        {
            if (idoc.Children != null)
            {
                for (int i = 1; (i <= idoc.Children.Count); i++)
                {
                    CalroTec.IXPlmDocument child = idoc.Children[i];
                    dmpchildren(child, i, (depth = (depth + 1)));
                }
            }
        }
        /// <summary>
        /// Takes the document lock so the database can be read from outside a command, hands off to
        /// the Database overload, and releases the lock before the exit message is logged.
        /// </summary>
        void GetAttachements(ApplicationServices.Document acdoc, ref CalroTec.IXPlmDocument xdoc, int level)
        {
            WriteLogMessage(10, "---> method GetAttachements(Autodesk.AutoCAD.ApplicationServices.Document acdoc, ref IXPlmDocument xdoc, int level)", "inf");

            using (acdoc.LockDocument())
            {
                Database db = acdoc.Database;
                GetAttachements(ref db, ref xdoc, level);
            }

            WriteLogMessage(10, "<--- method GetAttachements(Autodesk.AutoCAD.ApplicationServices.Document acdoc, ref IXPlmDocument xdoc, int level)", "inf");
        }

        /// <summary>
        /// Collects the external files a drawing depends on into one field collection: loaded
        /// raster images, loaded non-DGN underlays, linked OLE frames in model space, and data link
        /// source files. It then sets HAS_ATTACHMENTS, adds an "Attachments" structure, and creates
        /// one child document per file at the given level. Errors are logged and swallowed, so a
        /// failure part way through leaves xdoc with whatever was added before it.
        /// </summary>
        void GetAttachements(ref Autodesk.AutoCAD.DatabaseServices.Database db, ref CalroTec.IXPlmDocument xdoc, int level)
        {
            WriteLogMessage(10, "---> method GetAttachements(ref Database db, ref IXPlmDocument xdoc, int level)", "inf");
            CalroTec.CFieldCollection fieldCol = new CalroTec.CFieldCollectionClass();
            try
            {
                // The model space id is fetched before the transaction starts. It is used later
                // for the OLE scan.
                Autodesk.AutoCAD.DatabaseServices.ObjectId msId = SymbolUtilityServices.GetBlockModelSpaceId(db);
                using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = db.TransactionManager.StartTransaction())
                {
                    // GetImageDictionary yields a null id when the drawing has no image
                    // dictionary. In that case the image scan is skipped instead of opening a null
                    // id.
                    ObjectId imageDictId = RasterImageDef.GetImageDictionary(db);
                    if (imageDictId.IsNull == false)
                    {
                        DBDictionary imageDict = acTrans.GetObject(imageDictId, OpenMode.ForRead) as DBDictionary;
                        foreach (DBDictionaryEntry entry in imageDict)
                        {
                            var dictEntry = (DictionaryEntry)entry;
                            ObjectId asorID = (ObjectId)dictEntry.Value;

                            RasterImageDef imageDef = acTrans.GetObject(asorID, OpenMode.ForWrite, false) as RasterImageDef;
                            // Only image definitions that are currently loaded contribute. An
                            // unloaded image's path is not reported.
                            if (imageDef.IsLoaded)
                            {
                                var filename = imageDef.ActiveFileName;
                                var file = System.IO.Path.GetFileName(filename);
                                // Image and underlay entries use the bare file name as the field
                                // name and the full active path as the value. For example,
                                // "C:\img\site.jpg" becomes Name "site.jpg", Value
                                // "C:\img\site.jpg".
                                fieldCol.AddField(file, filename);
                            }
                        }
                    }

                    // Every entry of the named objects dictionary is tried as a container of
                    // underlay definitions. Entries that are not dictionaries give null from the
                    // cast and are passed over, and items inside that are not UnderlayDefinition
                    // are passed over as well.
                    DBDictionary namedObjdict = acTrans.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead) as DBDictionary;
                    foreach (DBDictionaryEntry entry in namedObjdict)
                    {
                        var dictEntry = (DictionaryEntry)entry;
                        ObjectId asorID = (ObjectId)dictEntry.Value;
                        // The nested try blocks keep one unreadable dictionary or entry from
                        // stopping the scan of the rest. Such failures are only logged.
                        try
                        {
                            DBDictionary underlayDict = acTrans.GetObject(asorID, OpenMode.ForRead, false) as DBDictionary;
                            if (underlayDict != null)
                            {
                                try
                                {
                                    foreach (DBDictionaryEntry undLayDef in underlayDict)
                                    {
                                        ObjectId ID = undLayDef.Value;
                                        UnderlayDefinition underlayDef = acTrans.GetObject(ID, OpenMode.ForRead, false) as UnderlayDefinition;
                                        if (underlayDef != null)
                                        {
                                            // DGN underlays are logged and left out of the
                                            // attachment list and the child documents.
                                            if (underlayDef is DgnDefinition)
                                            {
                                                WriteLogMessage(10, "Warning dgn-File not supportet " + underlayDef.ActiveFileName, "inf");
                                            }
                                            else
                                            {
                                                // As with images, an underlay contributes only while
                                                // it is loaded.
                                                if (underlayDef.Loaded == true)
                                                {
                                                    var file2 = underlayDef.ActiveFileName;
                                                    var fileonly = System.IO.Path.GetFileName(file2);
                                                    fieldCol.AddField(fileonly, file2);
                                                }
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    WriteLogMessage(10, "Exception: " + ex.ToString(), "err");
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            WriteLogMessage(10, "Exception: " + e.ToString(), "err");
                        }
                    }
                    // Only model space is scanned for OLE frames. Frames placed on paper space
                    // layouts are not collected.
                    BlockTableRecord btr = acTrans.GetObject(msId, OpenMode.ForRead) as BlockTableRecord;
                    foreach (ObjectId entId in btr)
                    {
                        DBObject ent = acTrans.GetObject(entId, OpenMode.ForRead);
                        if (ent is Ole2Frame)
                        {
                            Ole2Frame ole = ent as Ole2Frame;
                            // A linked OLE frame points at an outside file, so its LinkPath is
                            // recorded. Embedded frames have no such file and are only logged at
                            // debug level.
                            if (ole.Type == Ole2Frame.ItemType.Link)
                            {
                                var sourceName = ole.LinkPath;
                                var fileonly = System.IO.Path.GetFileName(sourceName);
                                fieldCol.AddField(fileonly, sourceName);
                                WriteLogMessage(10, "Linked Ole: " + sourceName, "dbg");
                            }
                            else
                            {
                                WriteLogMessage(10, "ole not linked. Type: " + ole.Type.ToString(), "dbg");
                            }
                        }
                    }
                    // Data link sources are stored with the full path as both name and value,
                    // unlike images, underlays and OLE, which use the bare file name as the name.
                    ObjectIdCollection objIds = db.DataLinkManager.GetDataLink();
                    foreach (ObjectId objId in objIds)
                    {
                        DataLink dataLink = (DataLink)acTrans.GetObject(objId, OpenMode.ForRead);
                        ArrayList sourceFiles = dataLink.GetSourceFiles(DataLinkGetSourceContext.XrefManager);
                        for (int i = 0; i < sourceFiles.Count; i++)
                        {
                            String sourceName = (String)sourceFiles[i];
                            fieldCol.AddField(sourceName, sourceName);
                        }
                    }
                    // Nothing in this transaction was changed, so committing only closes it.
                    acTrans.Commit();
                }
                // The structure and the HAS_ATTACHMENTS flag are written only after the
                // transaction is closed. The flag is "1" when at least one file was found and "0"
                // otherwise, so callers can test the flag without reading the structure.
                if (fieldCol.Count > 0)
                {
                    CalroTec.CStructure stru = new CalroTec.CStructureClass();
                    stru.Name = "Attachments";
                    stru.FieldCollection = fieldCol;
                    xdoc.ParameterList.StructureCollection.Add(stru);
                    xdoc.ParameterList.FieldCollection.AddField("HAS_ATTACHMENTS", "1");
                }
                else
                {
                    xdoc.ParameterList.FieldCollection.AddField("HAS_ATTACHMENTS", "0");
                }

                // One child document per collected file is built from the field's value, which is
                // the full path, with creation system "Manual" and the caller's level. Children is
                // created here if it is missing, because callers may pass a document without a
                // collection.
                if (fieldCol.Count > 0)
                {
                    // The field collection is indexed from 1 to Count.
                    for (int i = 1; i <= fieldCol.Count; i++)
                    {
                        CalroTec.IXPlmDocument utiDoc = CreateBasicDocumentAttachment(fieldCol[i].StringValue, "Manual", level);
                        if (xdoc.Children == null)
                            xdoc.Children = new CalroTec.CXPlmDocumentCollectionClass();
                        xdoc.Children.Add(utiDoc);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, "Exception: " + ex.ToString(), "err");
            }
            WriteLogMessage(10, "<--- method GetAttachements(ref Database db, ref IXPlmDocument xdoc, int level)", "inf");
        }

        /// <summary>
        /// Builds the root IXPlmDocument for the active drawing. It adds XRefFullName and
        /// ModelName, its attachments at level 2 and its summary properties, then the xref tree
        /// below it, all under one document lock. Exceptions outside the swallowed attachment scan
        /// are logged with their full chain and rethrown wrapped.
        /// </summary>
        public CalroTec.IXPlmDocument getChildren()
        {
            WriteLogMessage(10, "---> method getChildren()", "inf");
            CalroTec.IXPlmDocument xdoc = new CalroTec.CXPlmDocumentClass();
            xdoc.ParameterList = new CalroTec.CParameterListClass();
            xdoc.Children = new CalroTec.CXPlmDocumentCollectionClass();
            try
            {
                // The work always targets MdiActiveDocument; no document argument is taken.
                Autodesk.AutoCAD.ApplicationServices.Document acDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument;
                using (acDoc.LockDocument())
                {
                    Database db = acDoc.Database;
                    Editor ed = acDoc.Editor;
                    Dictionary<String, ArrayList> dict = FindOpenDocuments();

                    string fullname = acDoc.Name;
                    xdoc.ParameterList.FieldCollection.AddField("XRefFullName", fullname);
                    var filename = System.IO.Path.GetFileName(fullname);
                    xdoc.ParameterList.FieldCollection.AddField("ModelName", filename);

                    // The root's own attachments are created at level 2.
                    GetAttachements(acDoc, ref xdoc, 2);

                    GetProperties(acDoc.Database.SummaryInfo, xdoc);
                    // Starts the recursive xref walk with level 2. The callee raises it to 3
                    // before handing it to each direct xref, so their attachments are created at
                    // level 3.
                    this.getChildren(fullname, ref db, ref xdoc, ref dict, 2);
                }
            }
            catch (Exception ex)
            {
                StringBuilder description = null;
                ErrorHandling(ex, ref description);
                WriteLogMessage(10, "Exception: " + description, "err");
                // The rethrown message carries the formatted chain built above, and the original
                // exception is kept as the inner exception.
                throw new Exception("Error in Function SelroNex.getChildren(): " + description, ex);
            }
            WriteLogMessage(10, "<--- method getChildren()", "inf");
            return xdoc;
        }

        /// <summary>
        /// Resolves the xrefs of db and reads its xref graph. For each top-level node that has a
        /// loaded database and is not the host file itself, it creates a child linked to parent
        /// through Father, fills it through the node overload, and appends it to parent.Children.
        /// </summary>
        private void getChildren(string fullname, ref Database db, ref CalroTec.IXPlmDocument parent, ref Dictionary<String, ArrayList> dict, int level)
        {
            WriteLogMessage(10, "---> method getChildren(string fullname, ref Database db, ref IXPlmDocument parent, ref Dictionary<String, Autodesk.AutoCAD.ApplicationServices.Document> dict, int level)", "inf");
            // open up the current working set of references

            XrefGraph xg;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                // ResolveXrefs(true, false) resolves with the thread engine and re-resolves every
                // reference rather than only new ones, so each graph node's Database is current
                // when it is read below.
                db.ResolveXrefs(true, false);
                xg = db.GetHostDwgXrefGraph(true);
                tr.Commit();
            }

            level++;

            for (int i = 0; i < xg.NumNodes; i++)
            {
                XrefGraphNode xgn = xg.GetXrefNode(i);
                // Nested nodes are skipped at this level. They are reached when the recursion
                // handles the xref that contains them, so each call adds only the direct
                // references of its drawing.
                if (!xgn.IsNested)
                {
                    if (xgn.Database != null)
                    {
                        // The host drawing is itself a node of its own graph. Comparing file names
                        // keeps it from being added as a child of itself.
                        if (!xgn.Database.Filename.Equals(fullname))
                        {
                            CalroTec.IXPlmDocument child = new CalroTec.CXPlmDocumentClass();

                            child.ParameterList = new CalroTec.CParameterListClass();
                            child.Children = new CalroTec.CXPlmDocumentCollectionClass();
                            // Father is set before the node overload runs, because that overload
                            // walks Father links through findPresence to detect cycles.
                            child.Father = (CalroTec.CXPlmDocument)parent;

                            using (Autodesk.AutoCAD.DatabaseServices.Transaction tr = db.TransactionManager.StartTransaction())
                            {
                                BlockTableRecord bt = tr.GetObject(xgn.BlockTableRecordId, OpenMode.ForRead) as BlockTableRecord;
                                // Only blocks that come from an external reference carry a path to
                                // record. This transaction only reads, so disposing it without
                                // Commit loses nothing.
                                if (bt.IsFromExternalReference)
                                {
                                    child.ParameterList.FieldCollection.AddField("OriginalPath", bt.PathName);
                                }
                            }

                            // For a resolved node this call replaces the child's ParameterList and
                            // Children with fresh collections and fills them. For any other status
                            // it leaves the child as it is.
                            this.getChildren(ref xgn, ref child, ref dict, level);
                            // The child is appended whatever its status. An unresolved reference
                            // therefore still appears, holding only what was set before the call.
                            parent.Children.Add((CalroTec.CXPlmDocument)child);
                        }
                    }
                }
            }
            WriteLogMessage(10, "<--- method getChildren(string fullname, ref Database db, ref IXPlmDocument parent, ref Dictionary<String, Autodesk.AutoCAD.ApplicationServices.Document> dict, int level)", "inf");
        }

        /// <summary>
        /// Groups the open documents by their database file name. A file that is open in more than
        /// one window gives a list with several documents. Keys are compared with the default
        /// case-sensitive string comparer, so paths that differ only in case land in separate
        /// entries.
        /// </summary>
        public Dictionary<String, ArrayList> FindOpenDocuments()
        {
            WriteLogMessage(10, "---> method FindOpdenDocuments()", "inf");
            DocumentCollection dm = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager;
            Dictionary<String, ArrayList> currentOpenedDocuments = new Dictionary<string, ArrayList>();
            foreach (Document doc in dm)
            {
                // A new key gets a fresh one-element list, and later documents with the same file
                // name are appended to it.
                if (currentOpenedDocuments.ContainsKey(doc.Database.Filename) == false)
                {
                    ArrayList list = new ArrayList();
                    list.Add(doc);
                    currentOpenedDocuments.Add(doc.Database.Filename, list);
                }
                else
                {
                    currentOpenedDocuments[doc.Database.Filename].Add(doc);
                }
            }
            WriteLogMessage(10, "<--- method FindOpdenDocuments()", "inf");
            return currentOpenedDocuments;
        }

        /// <summary>
        /// Walks from child upward through Father links and returns true as soon as a document on
        /// that chain has a ModelName equal to name (case-sensitive). Reaching a null Father ends
        /// the walk with false. For example, with A referencing B and B referencing A, the second
        /// visit to A finds A among B's ancestors, so the recursion stops there.
        /// </summary>
        private Boolean findPresence(CalroTec.IXPlmDocument child, String name)
        {
            Boolean erg = false;
           
            if (child != null)
            {
                // Documents without a ParameterList are passed over without being tested, and the
                // walk continues with their Father.
                if ((child.ParameterList!=null) && (child.ParameterList.FieldCollection.getItemByName2("ModelName").Equals(name)))
                    return true;
                erg = this.findPresence(child.Father, name);

            }
            return erg;
        }

        /// <summary>
        /// Fills a child document from a resolved graph node: file name fields, the node itself,
        /// summary properties and attachments. It then recurses into the xref's own database if
        /// that file is not already among the ancestors and the node references further drawings.
        /// </summary>
        private void getChildren(ref Autodesk.AutoCAD.DatabaseServices.XrefGraphNode node, ref CalroTec.IXPlmDocument parent, ref Dictionary<String, ArrayList> dict, int level)
        {
            WriteLogMessage(10, "---> method getChildren(ref XrefGraphNode node, ref IXPlmDocument parent, ref Dictionary<String, ArrayList> dict, int level)", "inf");
            if (node.XrefStatus == XrefStatus.Resolved)
            {
                // Fresh collections replace anything the caller had put on this document,
                // including fields added before the call.
                parent.ParameterList = new CalroTec.CParameterListClass();
                parent.Children = new CalroTec.CXPlmDocumentCollectionClass();
                
                Database xrefDb = node.Database;

                string fullname = xrefDb.Filename;

                parent.ParameterList.FieldCollection.AddField("XRefFullName", fullname);
                var filename = System.IO.Path.GetFileName(fullname);

                parent.ParameterList.FieldCollection.AddField("ModelName", filename);

                parent.ParameterList.FieldCollection.AddField("OriginalFileName", xrefDb.OriginalFileName);
                // The graph node object itself is stored as a field value, so later consumers can
                // reach the node from the document.
                parent.ParameterList.FieldCollection.AddField("XRefGraphNode", node);
           
                // Properties are read from the xref's own database, not from the host's.
                GetProperties(xrefDb.SummaryInfo, parent);

                GetAttachements(ref xrefDb, ref parent, level);
                // The check starts at parent.Father, not at parent. Here parent is the child being
                // filled, and its ModelName was just set to filename, so starting at parent would
                // always report a match.
                if (findPresence(parent.Father, filename) == false)
                {
                    // NumOut counts the drawings this xref refers to. Zero means it is a leaf, and
                    // no graph needs to be read.
                    if (node.NumOut > 0)
                    {
                        // The level is raised here and again at the start of the file-name
                        // overload, so each nesting step below the first adds two to the level
                        // that attachments receive.
                        level++;
                        this.getChildren(fullname, ref xrefDb, ref parent, ref dict, level);
                    }
                }
            }
            WriteLogMessage(10, "<--- method getChildren(ref XrefGraphNode node, ref IXPlmDocument parent, ref Dictionary<String, ArrayList> dict, int level)", "inf");
        }

        /// <summary>
        /// Variant of the walk that opens each referenced drawing as a document, or reuses one that
        /// is already open, and reads that drawing's own xref graph. It waits TraverseSleep
        /// milliseconds before each child and closes only the documents it opened itself.
        /// </summary>
        private void getChildrenOpen(ref Autodesk.AutoCAD.DatabaseServices.XrefGraphNode node, ref Database db, ref CalroTec.IXPlmDocument parent, ref Dictionary<String, ApplicationServices.Document> dict, int level)
        {
            WriteLogMessage(10, "---> method getChildren(GraphNode rootnode, Transaction transaction, IXPlmDocument parent) ", "inf");
            WriteLogMessage(1500, "rootnode.NumOut " + node.NumOut, "dbg");
            WriteLogMessage(1500, "XrefStatus " + node.XrefStatus.ToString(), "dbg");

            if (node.XrefStatus == Autodesk.AutoCAD.DatabaseServices.XrefStatus.Resolved)
            {
                CalroTec.IXPlmDocument child = new CalroTec.CXPlmDocumentClass();

                child.ParameterList = new CalroTec.CParameterListClass();
                child.Children = new CalroTec.CXPlmDocumentCollectionClass();

                WriteLogMessage(1500, " XRefFullName", "dbg");
                string fullname = node.Database.Filename;
                WriteLogMessage(1500, fullname, "dbg");
                child.ParameterList.FieldCollection.AddField("XRefFullName", fullname);
                

                var filename = System.IO.Path.GetFileName(fullname);

                child.ParameterList.FieldCollection.AddField("ModelName", filename);

                WriteLogMessage(1500, " OriginalFileName", "dbg");
                child.ParameterList.FieldCollection.AddField("OriginalFileName", node.Database.OriginalFileName);

                WriteLogMessage(1500, " XRefGraphNode", "dbg");
                child.ParameterList.FieldCollection.AddField("XRefGraphNode", node);

                WriteLogMessage(1500, " blockreckord", "dbg");

                using (Autodesk.AutoCAD.DatabaseServices.Transaction tr = db.TransactionManager.StartTransaction())
                {
                    BlockTableRecord bt = tr.GetObject(node.BlockTableRecordId, OpenMode.ForRead) as BlockTableRecord;
                    if (bt.IsFromExternalReference)
                    {
                        child.ParameterList.FieldCollection.AddField("OriginalPath", bt.PathName);
                    }
                }

                GetProperties(node.Database.SummaryInfo, child);

                child.Father = (CalroTec.CXPlmDocument)parent;
                // Here the check starts at parent, because the child is not yet part of the chain.
                // The filename that was just set is looked for among the parent and its ancestors.
                if (findPresence(parent, filename) == false)
                {
                    if (node.NumOut > 0)
                    {
                        Autodesk.AutoCAD.ApplicationServices.Document acDoc = null;
                        bool bCloseDoc = false;

                        // The dictionary maps full file names to open documents. A drawing that is
                        // missing from it is opened through the helper and flagged for closing.
                        if (dict.ContainsKey(fullname) == false)
                        {
                            // Only drawings opened here are closed afterwards. Documents that the
                            // user already had open stay open.
                            acDoc = (Autodesk.AutoCAD.ApplicationServices.Document)m_NoneCoreConnect.Open(fullname);
                            bCloseDoc = true;
                        }
                        else
                        {
                            acDoc = dict[fullname];
                        }

                        // A null result from the helper skips the attachment scan and the descent,
                        // but the child is still appended below.
                        if (acDoc != null)
                        {
                            GetAttachements(acDoc, ref child, level);

                            using (acDoc.LockDocument())
                            {
                                Database db3 = acDoc.Database;
                                db3.ResolveXrefs(true, false);
                                GraphNode rn = db3.GetHostDwgXrefGraph(true).RootNode;
                                int numOut = rn.NumOut;
                                level++;
                                for (int j = 0; j < numOut; j++)
                                {
                                    // The pause blocks the calling thread. With the default 3000
                                    // ms and three child references, this level alone waits 9
                                    // seconds.
                                    Thread.Sleep(m_traverseSleep);
                                    XrefGraphNode node4 = rn.Out(j) as XrefGraphNode;
                                    this.getChildrenOpen(ref node4, ref db3, ref child, ref dict, level);
                                }
                            }

                            // Closing happens after the lock has been released, through the same
                            // helper that opened the document.
                            if (bCloseDoc == true)
                            {
                                m_NoneCoreConnect.Close(acDoc, false);
                            }
                        }
                    }
                }
                // The child is appended whether or not it was descended into. A drawing met again
                // in a cycle still appears, just without children of its own.
                parent.Children.Add(child);
            }
            WriteLogMessage(10, "<--- method getChildren(GraphNode rootnode, Transaction transaction, IXPlmDocument parent) ", "inf");
        }

        /// <summary>
        /// Depth-first walk over a graph node's outgoing edges, sharing one caller-supplied
        /// transaction. Unlike the other overloads it sets neither Father nor ModelName and does
        /// not consult findPresence.
        /// </summary>
        private void getChildren(Autodesk.AutoCAD.DatabaseServices.GraphNode rootnode, Autodesk.AutoCAD.DatabaseServices.Transaction transaction, CalroTec.IXPlmDocument parent)
        {
            WriteLogMessage(10, "---> method getChildren(GraphNode rootnode, Transaction transaction, IXPlmDocument parent) ", "inf");
            WriteLogMessage(1500, "rootnode.NumOut " + rootnode.NumOut, "dbg");
            for (int i = 0; i < rootnode.NumOut; i++)
            {
                XrefGraphNode xRefNode = rootnode.Out(i) as XrefGraphNode;

                WriteLogMessage(1500, "is child " + i, "dbg");
                WriteLogMessage(1500, "XrefStatus " + xRefNode.XrefStatus.ToString(), "dbg");
                // Only resolved references become children. Unresolved ones and their subtrees are
                // skipped entirely.
                if (xRefNode.XrefStatus == Autodesk.AutoCAD.DatabaseServices.XrefStatus.Resolved)
                {
                    WriteLogMessage(1500, "xref " + i, "dbg");
                    CalroTec.CXPlmDocument child = new CalroTec.CXPlmDocumentClass();

                    child.ParameterList = new CalroTec.CParameterListClass();
                    child.Children = new CalroTec.CXPlmDocumentCollectionClass();


                    WriteLogMessage(1500, " XRefFullName", "dbg");
                    child.ParameterList.FieldCollection.AddField("XRefFullName", xRefNode.Database.Filename);

                    WriteLogMessage(1500, " OriginalFileName", "dbg");
                    child.ParameterList.FieldCollection.AddField("OriginalFileName", xRefNode.Database.OriginalFileName);

                    WriteLogMessage(1500, " XRefGraphNode", "dbg");
                    child.ParameterList.FieldCollection.AddField("XRefGraphNode", xRefNode);

                    WriteLogMessage(1500, " blockreckord", "dbg");
                    BlockTableRecord btr = transaction.GetObject(xRefNode.BlockTableRecordId, OpenMode.ForRead, false) as BlockTableRecord;
                    if (btr.IsFromExternalReference == true)
                    {
                        child.ParameterList.FieldCollection.AddField("OriginalPath", btr.PathName);
                    }

                    GetProperties(xRefNode.Database.SummaryInfo, child);

                    // The recursion passes the xref's own graph node, so its outgoing edges are
                    // the drawings that this xref refers to.
                    this.getChildren(xRefNode, transaction, child);
                    parent.Children.Add(child);
                }
            }
            WriteLogMessage(10, "<--- method getChildren(GraphNode rootnode, Transaction transaction, IXPlmDocument parent) ", "inf");
        }

        private void test()
        {
            ApplicationServices.Document acDoc = Application.DocumentManager.MdiActiveDocument;
            var acTransList = acDoc.TransactionManager;
            var acTrans = acTransList.StartTransaction();
            try
            {
                SymbolTableEnumerator enumerator = ((BlockTable)acDoc.Database.BlockTableId.GetObject(OpenMode.ForRead)).GetEnumerator();
                var blockTableRecordsToBeBound = new ObjectIdCollection();
                SymbolTableRecord record;
                while (enumerator.MoveNext())
                {
                    record = enumerator.Current.GetObject(OpenMode.ForRead) as SymbolTableRecord;
                    if (record.IsResolved && !record.Name.Contains("|")) blockTableRecordsToBeBound.Add(record.Id);
                }
                Autodesk.AutoCAD.DatabaseServices.Database db = Application.DocumentManager.MdiActiveDocument.Database;
                db.BindXrefs(blockTableRecordsToBeBound, true);
                acTrans.Commit();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            finally
            {
                acTrans.Dispose();
                acTransList.Dispose();
            }
        }

        private void detatchChildren(Autodesk.AutoCAD.DatabaseServices.GraphNode rootnode, Autodesk.AutoCAD.DatabaseServices.Database db, string modelPath, Autodesk.AutoCAD.DatabaseServices.Transaction transaction)
        {
            WriteLogMessage(10, "---> method detatchChildren(GraphNode rootnode, Database db, string modelPath, Transaction transaction)", "inf");
            XrefGraphNode maybeXrefNode = null;
            WriteLogMessage(1500, "root: " + db.Filename, "dbg");
            try
            {
                for (int i = 0; i < rootnode.NumOut; i++)
                {
                    XrefGraphNode xRefNode = rootnode.Out(i) as XrefGraphNode;

                    if (xRefNode.XrefStatus == XrefStatus.Resolved)
                    {
                        var btr = transaction.GetObject(xRefNode.BlockTableRecordId, OpenMode.ForRead, false) as BlockTableRecord;
                        if (btr.IsFromExternalReference)
                        {
                            maybeXrefNode = xRefNode;
                        }

                        Autodesk.AutoCAD.DatabaseServices.Database db2 = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;

                        try
                        {
                            ObjectId btrId = btr.ObjectId;
                            if (!ObjectId.Null.Equals(btrId))
                            {
                                
                                using (ObjectIdCollection objIds = new ObjectIdCollection())
                                {
                                    MessageBox.Show("Test 3");
                                    objIds.Add(btrId);
                                    MessageBox.Show(xRefNode.Database.Filename);
                                    db2.BindXrefs(objIds, false);

                                    MessageBox.Show("Test 4");
                                }
                                Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog("The external reference is bound.");
                            }
                        }
                        catch (Exception ex)
                        {
                            WriteLogMessage(10, "Exception: " + ex.ToString(), "err");
                        }
                    }
                }

                
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, "Exception: " + ex.ToString(), "err");
            }
            if (maybeXrefNode != null)
            {
                ObjectId id = maybeXrefNode.BlockTableRecordId;
                WriteLogMessage(1500, "DetachXref: " + maybeXrefNode.Database.Filename, "dbg");
                WriteLogMessage(1500, "XrefStatus: " + maybeXrefNode.XrefStatus, "dbg");
                db.DetachXref(id);
            }
            
            WriteLogMessage(10, "<--- method detatchChildren(GraphNode rootnode, Database db, string modelPath, Transaction transaction)", "inf");
        }

     

        /// <summary>
        /// Attaches modelPath to the active drawing as an xref named after its upper-cased file
        /// name without extension, then adds a reference to it in the current space. For example,
        /// "C:\parts\frame.dwg" becomes block name "FRAME". Failures are not logged here and are
        /// rethrown with the formatted exception chain.
        /// </summary>
        public void Insert(Object disp, string modelPath, bool zero)
        {
            WriteLogMessage(10, "---> method Insert(Object disp, string modelPath, bool zero)", "inf");
            try
            {
                // The block name comes from the file name only, so two files with the same name in
                // different folders map to the same xref name.
                var modelName = Path.GetFileNameWithoutExtension(modelPath).ToUpper();
                ApplicationServices.Document acDoc = Application.DocumentManager.MdiActiveDocument;
                Editor acEd = acDoc.Editor;
                Autodesk.AutoCAD.DatabaseServices.Database db = acDoc.Database;
                using (Application.DocumentManager.MdiActiveDocument.LockDocument())
                {
                    using (Autodesk.AutoCAD.DatabaseServices.Transaction trans = db.TransactionManager.StartTransaction())
                    {
                        db.ResolveXrefs(true, false);
                        
                        // AttachFile returns a reference at the origin that is not yet owned by
                        // any space. It returns null when the file does not exist.
                        BlockReference br = AttachFile(modelPath, modelName, db, trans);
                       
                        // With a missing file nothing is added, and the transaction still commits
                        // without changes.
                        if (br != null)
                        {
                            // When zero is true the reference stays at 0,0,0 as created. Otherwise
                            // it is passed, together with the editor, to a new helper instance
                            // before it is appended.
                            if (!zero)
                            {
                                CAutoCADNoneCoreConnect core = new CAutoCADNoneCoreConnect();
                                core.Insert(acDoc, acEd, br);

                            }
                            (trans.GetObject(db.CurrentSpaceId, OpenMode.ForWrite, false) as BlockTableRecord).AppendEntity(br);
                            // A new entity appended to a block record must also be registered with
                            // the transaction. Without this call the transaction would not take
                            // ownership of the new reference.
                            trans.AddNewlyCreatedDBObject(br, true);
                        }
                        // The attach and the append are committed together. An exception before
                        // this point disposes the transaction and rolls both back.
                        trans.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                StringBuilder description = null;
                ErrorHandling(ex, ref description);
                throw new Exception("Error in Function SelroNex.Insert(Object disp, string modelPath, bool zero): " + description, ex);
            }
            WriteLogMessage(10, "<--- method Insert(Object disp, string modelPath, bool zero)", "inf");
        }

        /// <summary>
        /// Copies a drawing into dbase as a block definition and returns a reference to it at the
        /// origin, not yet added to any space. It returns null when the file is missing. The block
        /// name is the path with backslashes removed and dots and colons turned into dashes:
        /// "C:\dwg\a.dwg" becomes "C:dwga.dwg", then "C:dwga-dwg", then "C-dwga-dwg".
        /// </summary>
        private BlockReference InsertFile(string FileName, Autodesk.AutoCAD.DatabaseServices.Database dbase, Autodesk.AutoCAD.DatabaseServices.Transaction tr)
        {
            WriteLogMessage(10, "---> method InsertFile(string FileName, Database dbase, Transaction tr)", "inf");
            BlockReference result = null;
            WriteLogMessage(1500, "TempDB", "dbg");
           
            using (Autodesk.AutoCAD.DatabaseServices.Database TempDB = new Autodesk.AutoCAD.DatabaseServices.Database(false, true))
            {
                BlockTable bt = tr.GetObject(dbase.BlockTableId, OpenMode.ForWrite, false) as BlockTable;
                WriteLogMessage(1500, "BlockName", "dbg");
                // Deriving the name from the full path keeps same-named files from different
                // folders apart.
                string BlockName = FileName.Replace("\\", "").Replace(".", "-").Replace(":", "-");

                if (System.IO.File.Exists(FileName))
                {
                    WriteLogMessage(1500, "ReadDwgFile", "dbg");
                    WriteLogMessage(1500, "FileName: " + FileName, "dbg");
                    TempDB.ReadDwgFile(FileName, System.IO.FileShare.ReadWrite, true, null);


                    WriteLogMessage(1500, "dbase", "dbg");
                    WriteLogMessage(1500, "BlockName: " + BlockName, "dbg");
                    // Insert with preserveSourceDatabase true copies TempDB's model space into a
                    // new block definition and leaves TempDB intact, so the using block can
                    // dispose it normally.
                    ObjectId Block_id = dbase.Insert(BlockName, TempDB, true);

                    WriteLogMessage(1500, "BlockReference", "dbg");
                    
                    // The caller has to append this reference to a block record and register it
                    // with the transaction.
                    result = new BlockReference(new Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0), Block_id);
                }
            }
            WriteLogMessage(10, "<--- method InsertFile(string FileName, Database dbase, Transaction tr)", "inf");
            return result;
        }

        /// <summary>
        /// Attaches FileName as an external reference named BlockName and returns a reference at
        /// the origin that is not yet owned. It returns null when the file does not exist.
        /// </summary>
        private BlockReference AttachFile(string FileName, string BlockName, Autodesk.AutoCAD.DatabaseServices.Database dbase, Autodesk.AutoCAD.DatabaseServices.Transaction tr)
        {
            WriteLogMessage(10, "---> method AttachFile(string FileName, Database dbase, Transaction tr)", "inf");
            BlockReference result = null;

            using (Autodesk.AutoCAD.DatabaseServices.Database TempDB = new Autodesk.AutoCAD.DatabaseServices.Database(false, true))
            {
                if (System.IO.File.Exists(FileName))
                {
                    TempDB.ReadDwgFile(FileName, System.IO.FileShare.ReadWrite, true, null);
                    // AttachXref creates the xref block definition in dbase and returns its id.
                    // The reference below points at that definition.
                    ObjectId Block_id = dbase.AttachXref(FileName, BlockName);

                    // As in InsertFile, appending and registering the reference is left to the
                    // caller.
                    result = new BlockReference(new Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0), Block_id);
                }
            }
            WriteLogMessage(10, "<--- method AttachFile(string FileName, Database dbase, Transaction tr)", "inf");
            return result;
        }

        /// <summary>
        /// Depth-first over the xref graph. For each resolved xref, looks up blockName in that
        /// xref's own block table, writes attribute values on every reference of that block found
        /// there, then descends into that xref's references. The caller's transaction is used
        /// throughout.
        /// </summary>
        void SetBlockAttributesToChild(string blockName, GraphNode rootnode, Transaction transaction, CalroTec.IFieldCollection pAttributes, Autodesk.AutoCAD.DatabaseServices.Database db)
        {
            WriteLogMessage(10, "---> method SetBlockAttributesToChild(string blockName, GraphNode rootnode, Transaction transaction, IFieldCollection pAttributes)", "inf");
            for (int i = 0; i < rootnode.NumOut; i++)
            {
                Autodesk.AutoCAD.DatabaseServices.XrefGraphNode xRefNode = (Autodesk.AutoCAD.DatabaseServices.XrefGraphNode)rootnode.Out(i);
                if (xRefNode.XrefStatus == Autodesk.AutoCAD.DatabaseServices.XrefStatus.Resolved)
                {
                    // The block table of the xref's own database is searched for blockName.
                    BlockTable blockTable = transaction.GetObject(xRefNode.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                    if (blockTable != null)
                    {
                        // A missing block name only skips the update for this xref. The descent
                        // below still runs.
                        if (blockTable.Has(blockName))
                        {
                            BlockTableRecord btr = (BlockTableRecord)transaction.GetObject(blockTable[blockName], OpenMode.ForRead);
                            if (btr != null)
                            {
                                // directOnly false also returns references nested inside other
                                // blocks, not just those placed directly in a space.
                                ObjectIdCollection attrIds = btr.GetBlockReferenceIds(false, true);
                                if (attrIds != null)
                                {
                                    foreach (ObjectId id in attrIds)
                                    {
                                        BlockReference blkref = (BlockReference)transaction.GetObject(id, OpenMode.ForRead);
                                        if (blkref != null)
                                        {
                                            SetBlockAttributes(blkref, transaction, pAttributes, db);
                                        }
                                    }
                                }
                            }
                        }
                        // The recursion sits outside the Has test, so xrefs deeper down are
                        // searched even when this xref lacks the block.
                        SetBlockAttributesToChild(blockName, xRefNode, transaction, pAttributes, db);
                    }
                }
            }
            WriteLogMessage(10, "<--- method SetBlockAttributesToChild(string blockName, GraphNode rootnode, Transaction transaction, IFieldCollection pAttributes)", "inf");
        }
        /// <summary>
        /// Sets attribute values on every reference of blockName in three steps: first throughout
        /// the resolved xref tree, then in the active drawing itself, then by reloading the active
        /// drawing's xrefs. Failures are logged and swallowed, so the caller gets no sign that the
        /// call did not complete.
        /// </summary>
        public void SetBlockAttributesAllLayouts(string blockName, bool allLayouts, CalroTec.IFieldCollection pAttributes)
        {
            WriteLogMessage(10, "---> method SetBlockAttributesAllLayouts(string blockName, bool allLayouts, IFieldCollection pAttributes/*, bool oneBlock*/)", "inf");
            try
            {
                Autodesk.AutoCAD.ApplicationServices.Document acDocAd = Application.DocumentManager.MdiActiveDocument;
                using (DocumentLock aclock = acDocAd.LockDocument())
                {
                    Autodesk.AutoCAD.DatabaseServices.Database cldb = acDocAd.Database;
                    using (Autodesk.AutoCAD.DatabaseServices.Transaction transaction = cldb.TransactionManager.StartTransaction())
                    {
                        // Xrefs are resolved before the graph is read, so each node's Database is
                        // available to the first pass.
                        cldb.ResolveXrefs(true, false);
                        GraphNode rootnode = cldb.GetHostDwgXrefGraph(true).RootNode;
                        SetBlockAttributesToChild(blockName, rootnode, transaction, pAttributes, acDocAd.Database);
                        transaction.Commit();
                    }
                }
                // The second pass handles the active drawing's own references. SetBlockAttributes
                // takes the document lock for each reference, so no outer lock is needed here.
                using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acDocAd.TransactionManager.StartTransaction())
                {
                    BlockTable acBlkTbl;
                    acBlkTbl = acTrans.GetObject(acDocAd.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                    if (acBlkTbl.Has(blockName))
                    {
                        BlockTableRecord btr = (BlockTableRecord)acTrans.GetObject(acBlkTbl[blockName], OpenMode.ForRead);
                        if (btr != null)
                        {
                            ObjectIdCollection attrIds = btr.GetBlockReferenceIds(false, true);
                            if (attrIds != null)
                            {
                                foreach (ObjectId id in attrIds)
                                {
                                    BlockReference blkref = (BlockReference)acTrans.GetObject(id, OpenMode.ForRead);
                                    if (blkref != null)
                                    {
                                        SetBlockAttributes(blkref, acTrans, pAttributes, acDocAd.Database);
                                    }
                                }
                            }
                        }
                    }
                    acTrans.Commit();
                }
                // Reloading makes the host re-read each xref file, so the drawing shows their
                // current state after the updates.
                ReloadXrefs();

            }
            catch (Exception ex)
            {
                StringBuilder description = null;
                ErrorHandling(ex, ref description);
                WriteLogMessage(10, "Exception: " + description, "err");
            }
            WriteLogMessage(10, "<--- method SetBlockAttributesAllLayouts(string blockName, bool allLayouts, IFieldCollection pAttributes/*, bool oneBlock*/)", "inf");
        }

        public void ReloadXrefsCurDrawing()
        {
            ReloadXrefs();
        }

        /// <summary>
        /// Gathers every block record that comes from an external reference and reloads them
        /// together in one call. The call is skipped when there is none. Being static, it always
        /// works on the active document.
        /// </summary>
        public static void ReloadXrefs()
        {
            Database acBlkDb;
            using (DocumentLock aclock = Application.DocumentManager.MdiActiveDocument.LockDocument())
            {
                acBlkDb = Application.DocumentManager.MdiActiveDocument.Database;
                using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = acBlkDb.TransactionManager.StartTransaction())
                {
                    BlockTable acBlkTbl = (BlockTable)acTrans.GetObject(acBlkDb.BlockTableId, OpenMode.ForRead);
                    ObjectIdCollection idc = new ObjectIdCollection();
                    foreach (ObjectId id in acBlkTbl)
                    {
                        // ObjectId.GetObject works without naming a transaction because acTrans is
                        // the top transaction at this point.
                        if (!idc.Contains(id) && ((BlockTableRecord)id.GetObject(OpenMode.ForRead)).IsFromExternalReference)
                            idc.Add(id);
                    }
                    // The reload call is skipped for an empty collection, which is the case when
                    // the drawing has no xrefs.
                    if (idc.Count > 0)
                        acBlkDb.ReloadXrefs(idc);
                    acTrans.Commit();
                }
            }
        }

        /// <summary>
        /// For each attribute reference of blkref, looks up a field whose name equals the tag. When
        /// one exists and its value differs, the attribute is switched to write, changed and
        /// switched back. Tags with no matching field keep their text. Failures are logged and
        /// rethrown wrapped.
        /// </summary>
        private void SetBlockAttributes(BlockReference blkref, Autodesk.AutoCAD.DatabaseServices.Transaction tr, CalroTec.IFieldCollection pAttributes, Database db)
        {
            WriteLogMessage(10, "---> method SetBlockAttributes(BlockReference blkref, Transaction tr, IFieldCollection pAttributes, Database db)", "inf");
            try
            {
                using (DocumentLock aclock = Application.DocumentManager.MdiActiveDocument.LockDocument())
                {
                    // The active document is locked for the duration. The lock is reentrant, so
                    // callers that already hold it are unaffected.
                    foreach (ObjectId attrId in blkref.AttributeCollection)
                    {
                        AttributeReference attRef = tr.GetObject(attrId, OpenMode.ForRead, false) as AttributeReference;
                        if (attRef != null)
                        {
                            string tag = attRef.Tag;
                            string oldValue = attRef.TextString;
                            string newValue;
                            // Tags are matched against field names with whatever rules
                            // getItemByName applies. A null result means this attribute is not
                            // part of the update.
                            CalroTec.IField field = pAttributes.getItemByName(tag);
                            if (field != null)
                            {
                                newValue = field.StringValue;
                                // Equal text skips the write entirely, so unchanged attributes are
                                // not opened for write and not modified.
                                if (oldValue.CompareTo(newValue) != 0)
                                {
                                    // The attribute was opened for read. UpgradeOpen is required
                                    // before the assignment, and DowngradeOpen returns it to read
                                    // state for the rest of the transaction.
                                    attRef.UpgradeOpen();
                                    attRef.TextString = newValue;
                                    attRef.DowngradeOpen();
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                System.Text.StringBuilder description = null;
                ErrorHandling(ex, ref description);
                WriteLogMessage(10, "Exception: " + description, "err");
                throw new Exception("Error in Function SelroNex.SetBlockAttributes(AttributeCollection attcoll, Transaction tr, IFieldCollection pAttributes) " + description, ex);
            }
            WriteLogMessage(10, "<--- method SetBlockAttributes(BlockReference blkref, Transaction tr, IFieldCollection pAttributes, Database db)", "inf");
        }

        /// <summary>
        /// Lists the names of blocks placed in model space and in the paper space block record (the
        /// current paper layout) in one collection. With deepscan, blocks nested inside those
        /// blocks are included as well. Failures are logged and rethrown wrapped.
        /// </summary>
        public CalroTec.IFieldCollection GetDrawingTemplates(bool deepscan)
        {
            CalroTec.IFieldCollection erg = null;
            try
            {
                ApplicationServices.Document acDoc = Application.DocumentManager.MdiActiveDocument;
                var db = acDoc.Database;
                var acTransM = acDoc.TransactionManager;
                // This first transaction only fetches the two space ids and is committed before
                // the scans start, each of which opens its own transaction.
                var acTrans = acTransM.StartTransaction();
                erg = new CalroTec.CFieldCollectionClass();
                ObjectId mspaceId;
                ObjectId pspaceId;
                using (acTrans)
                {
                    BlockTable bt = (BlockTable)acTrans.GetObject(db.BlockTableId, OpenMode.ForRead);
                    mspaceId = bt[BlockTableRecord.ModelSpace];
                    pspaceId = bt[BlockTableRecord.PaperSpace];
                    acTrans.Commit();
                }
                // The model space entries come first, then those of paper space. A null part is
                // not added.
                CalroTec.CFieldCollection x = GetDrawingTemplate(mspaceId, deepscan);
                if (x != null)
                {
                    erg.Add2(x);
                }
                x = GetDrawingTemplate(pspaceId, deepscan);
                if (x != null)
                {
                    erg.Add2(x);
                }
            }
            catch (Exception ex)
            {
                StringBuilder description = null;
                ErrorHandling(ex, ref description);
                WriteLogMessage(10, "Exception: " + description, "err");
                throw new Exception("Error in Function SelroNex.GetDrawingTemplates()" + description, ex);
            }
            
            return erg;
        }

        /// <summary>
        /// Returns one field per block reference found directly in btroId. The name is the
        /// referenced definition's name, and the value is that name without the container's name
        /// plus one more character when the name starts with it. With deepscan each referenced
        /// definition is scanned recursively and its fields are merged in through Add2.
        /// </summary>
        private CalroTec.CFieldCollection GetDrawingTemplate(ObjectId btroId, bool deepscan)
        {
            WriteLogMessage(10, "---> method GetDrawingTemplate(ObjectId btroid, bool deepscan)", "inf");
            CalroTec.CFieldCollection erg = null;

            try
            {

                ApplicationServices.Document acDoc = Application.DocumentManager.MdiActiveDocument;
                var acTransL = acDoc.TransactionManager;
                var acTrans = acTransL.StartTransaction();
                erg = new CalroTec.CFieldCollectionClass();
                using (acTrans)
                {
                    WriteLogMessage(1600, "tr.GetObject(btroid", "dbg");
                    // The record's own name is kept to shorten the names of the blocks it
                    // contains.
                    var btr = (BlockTableRecord)acTrans.GetObject(btroId, OpenMode.ForRead);
                    WriteLogMessage(1600, "spaceName", "dbg");
                    String spaceName = btr.Name;
                    WriteLogMessage(1600, spaceName, "dbg");
                    // Every entity of the record is visited. Only block references produce fields.
                    foreach (ObjectId entId in btr)
                    {
                        WriteLogMessage(1600, "tr.GetObject(entId", "dbg");
                        Entity ent = acTrans.GetObject(entId, OpenMode.ForRead) as Entity;
                        WriteLogMessage(1600, "ent.BlockName", "dbg");
                        WriteLogMessage(1600, ent.BlockName, "dbg");
                        if (ent != null)
                        {
                            BlockReference br = ent as BlockReference;
                            if (br != null)
                            {
                                WriteLogMessage(1600, "tr.GetObject(br.BlockTableRecord", "dbg");
                                var bd = (BlockTableRecord)acTrans.GetObject(br.BlockTableRecord, OpenMode.ForRead);
                                WriteLogMessage(1600, "bd.Name", "dbg");
                                WriteLogMessage(1600, bd.Name, "dbg");
                                
                                // Example: inside a container named "TITLE", a block "TITLE_A4"
                                // gives Name "TITLE_A4" and Value "A4". A block "FRAME" gives
                                // Value "FRAME", because it does not start with the container's
                                // name.
                                CalroTec.IField x = new CalroTec.CFieldClass();
                                x.Name = bd.Name;
                                if (bd.Name.StartsWith(spaceName))
                                    x.Value = bd.Name.Substring(spaceName.Length + 1);
                                else x.Value = bd.Name;

                                erg.Add(x);

                                // Each nested scan starts its own transaction while this one is
                                // still open, so the transactions nest, one per level of block
                                // nesting.
                                if (deepscan)
                                {
                                    var basec = GetDrawingTemplate(br.BlockTableRecord, deepscan);
                                    erg.Add2(basec);
                                }

                            }
                        }

                    }
                    acTrans.Commit();
                }
            }
            catch (Exception ex)
            {
                StringBuilder description = null;
                ErrorHandling(ex, ref description);
                throw new Exception("Error in Function SelroNex.GetDrawingTemplate(ObjectId btroid) " + description, ex);
            }
            WriteLogMessage(10, "<--- method GetDrawingTemplate(ObjectId btroid, bool deepscan)", "inf");
            return erg;

        }

        /// <summary>
        /// Builds a tree for the active drawing in which bill-of-material rows are attached to the
        /// xref drawing of the same name. BOM rows are read either from a table or from attribute
        /// blocks, depending on BOMType. Rows that match no xref become separate BOM documents
        /// under the root. The transaction is never committed, because everything here only reads.
        /// </summary>
        public CalroTec.IXPlmDocument TraverseBOM(string NotUsed, XPlmAutoCADConnector.IAutoCADTraverseOptions pOptions)
        {
            ApplicationServices.Document acDoc = Application.DocumentManager.MdiActiveDocument;
            // The root comes from the connector, so SetComConnector must have been called. The
            // root's Children is replaced with an empty collection.
            CalroTec.IXPlmDocument traversedDocument = m_ComConnector.CreateDocument(m_ComConnector.GetActiveDocument(), 1);
            traversedDocument.Children = new CalroTec.CXPlmDocumentCollectionClass();
            using (acDoc.LockDocument())
            {
                Autodesk.AutoCAD.DatabaseServices.Database db = acDoc.Database;
                using (Transaction transaction = db.TransactionManager.StartTransaction())
                {
                    Dictionary<String, CalroTec.CStructure> myBomTables = new Dictionary<string, CalroTec.CStructure>();

                    // BOMType is compared exactly, including case. Any value other than "Table" or
                    // "AttributeDefinition" leaves the map empty and returns the root with no
                    // children.
                    switch (pOptions.BOMType)
                    {
                        case "Table":
                            {
                                getTableBomStructures(db, transaction, pOptions, ref myBomTables);
                                break;
                            }
                        case "AttributeDefinition":
                            {
                                getAttributeDefinitionBomStructures(db, transaction, pOptions, ref myBomTables);
                                break;
                            }
                    }


                    // When no BOM rows were found, the xref tree is not walked at all.
                    if (myBomTables != null && myBomTables.Count > 0)
                    {
                        
                        // Xrefs are resolved first so the graph nodes carry their databases for
                        // TraverseBOMChildren.
                        db.ResolveXrefs(true, false);
                        GraphNode rootnode = db.GetHostDwgXrefGraph(true).RootNode;
                        TraverseBOMChildren(rootnode, transaction, traversedDocument, ref myBomTables);
                        // TraverseBOMChildren removes each entry it uses, so at this point only
                        // rows whose part name matched no xref remain. For example, with parts
                        // FRAME and BOLT and one xref FRAME.dwg, only BOLT reaches this loop.
                        foreach (KeyValuePair<string, CalroTec.CStructure> myBomPair in myBomTables)
                        {
                            string myBomName = myBomPair.Key;
                            CalroTec.IXPlmDocument myBomDocument = new CalroTec.CXPlmDocumentClass();
                            myBomDocument.ParameterList = new CalroTec.CParameterListClass();
                            
                            CalroTec.IFieldCollection myDummyParameters = myBomDocument.ParameterList.FieldCollection;
                            // The document added to the tree is the one the connector creates for
                            // this part name. The BOM structure is then attached to it.
                            myBomDocument = (CalroTec.CXPlmDocument)m_ComConnector.CreateBOMDocument(myBomName, 1);
                            CalroTec.CStructure myBomStructure = myBomPair.Value;
                            if (myBomStructure != null)
                            {
                                myBomDocument.ParameterList.StructureCollection.Add(myBomStructure);
                            }
                            traversedDocument.Children.Add(myBomDocument);
                        }

                    }
                }
            }


            return traversedDocument;
        }

        /// <summary>
        /// Recursive walk over resolved xrefs that fills each child with file name fields,
        /// OriginalPath and properties. When bomTables holds an entry whose key equals the xref's
        /// file name without extension, that structure is attached to the child and removed from
        /// the map.
        /// </summary>
        void TraverseBOMChildren(Autodesk.AutoCAD.DatabaseServices.GraphNode rootnode, Autodesk.AutoCAD.DatabaseServices.Transaction transaction, CalroTec.IXPlmDocument parent, ref Dictionary<String, CalroTec.CStructure> bomTables)
        {
            for (int i = 0; i < rootnode.NumOut; i++)
            {
                XrefGraphNode xRefNode = rootnode.Out(i) as XrefGraphNode;
                // Unresolved references and everything below them are skipped.
                if (xRefNode.XrefStatus == Autodesk.AutoCAD.DatabaseServices.XrefStatus.Resolved)
                {
                    CalroTec.CXPlmDocument child = new CalroTec.CXPlmDocumentClass();
                    child.ParameterList = new CalroTec.CParameterListClass();
                    child.Children = new CalroTec.CXPlmDocumentCollectionClass();

                    CalroTec.IXPlmDocument myFenraTraDocument = child;

                    myFenraTraDocument.ParameterList.FieldCollection.AddField("XRefFullName", xRefNode.Database.Filename);    
                    myFenraTraDocument.ParameterList.FieldCollection.AddField("OriginalFileName", xRefNode.Database.OriginalFileName);
                    
                    BlockTableRecord btr = transaction.GetObject(xRefNode.BlockTableRecordId, OpenMode.ForRead, false) as BlockTableRecord;
                    if (btr.IsFromExternalReference == true)
                    {
                        myFenraTraDocument.ParameterList.FieldCollection.AddField("OriginalPath", btr.PathName);
                    }

                    GetProperties(xRefNode.Database.SummaryInfo, myFenraTraDocument);
                    // The key is the file name without folder and extension, for example "FRAME"
                    // for "C:\x\FRAME.dwg". The map uses the default case-sensitive comparer, so
                    // "frame" would not match.
                    string modelName = Path.GetFileNameWithoutExtension(xRefNode.Database.Filename);
                    CalroTec.CStructure myBomTable;
                    if (bomTables.TryGetValue(modelName, out myBomTable))
                    {
                        myFenraTraDocument.ParameterList.StructureCollection.Add(myBomTable);
                        // Removing the entry means a part referenced by two xrefs gets its
                        // structure only on the first one visited in this depth-first order.
                        bomTables.Remove(modelName);
                    }
                    TraverseBOMChildren(xRefNode, transaction, myFenraTraDocument, ref bomTables);
                    parent.Children.Add(myFenraTraDocument);
                }
            }
        }

        /// <summary>
        /// Loads an assembly from filename and, for each exported type that implements an interface
        /// named IXPlmMacroReceiver, creates an instance with the parameterless constructor and
        /// calls its ExecuteMacro(macroname, container). When several types qualify, each runs in
        /// turn and the last result is returned. When none qualifies the result is null. A missing
        /// file and all other failures end as a COMException.
        /// </summary>
        public Object ExecuteMacro(string filename, string macroname, object container)
        {
            object erg = null;
            try
            {
                if (File.Exists(filename))
                {
                    Assembly myAssembly = Assembly.LoadFrom(filename);
                    if (myAssembly == null)
                    {
                        throw new Exception("Assebly " + filename + " not loaded");
                    }
                    foreach (Type myType in myAssembly.GetExportedTypes())
                    {
                        if (myType.GetInterface("IXPlmMacroReceiver", true) != null) //this throws a FileNotFoundException, if the assembly extends an non existing assembly e.g. PDM-Adapter for ME10
                        {
                            object myObject = Activator.CreateInstance(myType);
                            Object[] myArgs = { macroname, container };
                            try
                            {
                                // The method is found by name and called with the two arguments.
                                // An exception thrown inside it arrives wrapped by reflection, is
                                // logged, and is rewrapped with the type's full name so the
                                // message shows which receiver failed.
                                erg = myType.InvokeMember("ExecuteMacro", BindingFlags.InvokeMethod, null, myObject, myArgs);
                            }
                            catch (Exception ex)
                            {
                                WriteLogMessage(10, "Exception: " + ex.ToString(), "err");
                                throw new Exception("ExecuteMacro fails in: " + myType.FullName, ex);
                            }
                        }
                    }
                }
                else
                {
                    WriteLogMessage(10, "File does not exist: " + filename, "err");
                    throw new Exception("Assembly File does not exist: " + filename);
                }
            }
            catch (Exception ex)
            {
                StringBuilder description = null;
                ErrorHandling(ex, ref description);
                WriteLogMessage(10, "Exception: " + description, "err");
                // A COMException makes the failure reach COM callers as an error result, with the
                // formatted chain in its message.
                throw new System.Runtime.InteropServices.COMException("Error in Function SelroNex.ExecuteMacro(string filename, string macroname, object container) " + description, ex);
            }
            return erg;
        }

        /// <summary>
        /// Builds the "CustomProperties" structure from the summary info and appends its structures
        /// to the document. pDocument.ParameterList must already exist.
        /// </summary>
        void GetProperties(DatabaseSummaryInfo summaryInfo, CalroTec.IXPlmDocument pDocument)
        {
            WriteLogMessage(10, "---> method GetProperties(DatabaseSummaryInfo summaryInfo, IXPlmDocument pDocument)", "inf");
            CalroTec.IStructureCollection pStructureCollection = GetPropertiesSummaryInfo(summaryInfo);
            // Add2 appends the structures of the collection to the document's own structure
            // collection.
            pDocument.ParameterList.StructureCollection.Add2(pStructureCollection);
            WriteLogMessage(10, "<--- method GetProperties(DatabaseSummaryInfo summaryInfo, IXPlmDocument pDocument)", "inf");
        }

        /// <summary>
        /// Saves the drawing under its current name or, if it was never saved under a name, under
        /// defaultname.
        /// </summary>
        public static void SaveActiveDrawing(ApplicationServices.Document acDoc, string defaultname)
        {
            var fname = acDoc.Name;
            // DWGTITLED is 0 for a drawing that has never been given a file name, so defaultname
            // is used only in that case.
            if (Convert.ToInt16(Application.GetSystemVariable("DWGTITLED")) == 0)
                fname = defaultname;
            // The second argument of SaveAs is bBakAndRename. The document's security parameters
            // are passed through unchanged.
            acDoc.Database.SaveAs(fname, true, DwgVersion.Current, acDoc.Database.SecurityParameters);
        }

        /// <summary>
        /// Merges the attribute tags and values of every reference in acObjIdColl into one field
        /// collection. PartName is the trimmed value of the last attribute whose tag equals
        /// DefinitionCol. For example, two references that each carry PART and QTY give the fields
        /// PART, QTY, PART, QTY, and the PartName of the second one. The structure returned is
        /// never null, but it gets the fields only when a part name was found.
        /// </summary>
        CalroTec.CStructure getAttributeDefinitionBomStructure(ObjectIdCollection acObjIdColl, Transaction tran, string DefinitionCol, out string PartName)
        {
            CalroTec.CStructure myBomStructure = null;
            PartName = string.Empty;
            myBomStructure = new CalroTec.CStructureClass();
            CalroTec.CFieldCollection myBomParameters = new CalroTec.CFieldCollectionClass();
            myBomStructure.Name = "BOMParameters";
            foreach (ObjectId acObjId in acObjIdColl)
            {
                BlockReference myBlockReference = (BlockReference)tran.GetObject(acObjId, OpenMode.ForRead);
                AttributeCollection acAttrRefColl = myBlockReference.AttributeCollection;
                if (acAttrRefColl != null)
                {
                    foreach (ObjectId acObjId2 in acAttrRefColl)
                    {
                        AttributeReference myAttributeReference = (AttributeReference)tran.GetObject(acObjId2, OpenMode.ForRead);
                        string attrName = myAttributeReference.Tag;
                        string attrValue = myAttributeReference.TextString;
                        // The tag is compared exactly. A later match overwrites an earlier one.
                        if (attrName == DefinitionCol)
                        {
                            PartName = attrValue.Trim();
                        }
                        myBomParameters.AddField(attrName, attrValue);
                    }
                }
            }
            // Without a part name the structure stays empty. The caller then also discards it,
            // because the out value is empty.
            if (!string.IsNullOrEmpty(PartName))
            {
                myBomStructure.Add2(myBomParameters);
            }
            return myBomStructure;
        }

        /// <summary>
        /// Stores the structure under its part name. When a name repeats, the first one stays and
        /// the later one is only logged. A structure without a part name is dropped.
        /// </summary>
        void addAttributeDefinitionBomStructure(ObjectIdCollection acObjIdColl, Transaction tran, string DefinitionCol, ref Dictionary<String, CalroTec.CStructure> BomStructures)
        {
            string myPartName = string.Empty;
            CalroTec.CStructure myBomStructure = getAttributeDefinitionBomStructure(acObjIdColl, tran, DefinitionCol, out myPartName);
            if (myBomStructure != null && !string.IsNullOrEmpty(myPartName))
            {
                // The part name is the dictionary key that TraverseBOMChildren later compares with
                // xref file names.
                if (!BomStructures.ContainsKey(myPartName))
                {
                    BomStructures.Add(myPartName, myBomStructure);
                }
                else
                {
                    WriteLogMessage(10, "BOM structure with duplicate key name " + myPartName + " found ", "inf");
                }
            }
        }

        /// <summary>
        /// For each block definition that has attribute definitions and whose name matches
        /// SearchString, collects all of its references into one BOM structure. The match is exact
        /// for "equal" and a prefix match for "starts". The function name ignores case, the block
        /// name comparison does not. Failures are logged and swallowed, leaving whatever was added
        /// before.
        /// </summary>
        void getAttributeDefinitionBomStructures(Autodesk.AutoCAD.DatabaseServices.Database db, Transaction tran, XPlmAutoCADConnector.IAutoCADTraverseOptions pOptions, ref Dictionary<String, CalroTec.CStructure> BomStructures)
        {
            string myFoundPartName = string.Empty;

            try
            {
                Autodesk.AutoCAD.DatabaseServices.BlockTable myBlockTable = tran.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;

                if (myBlockTable != null)
                {
                    foreach (ObjectId entId in myBlockTable)
                    {
                        BlockTableRecord myBlockTableRecord = entId.GetObject(OpenMode.ForRead) as BlockTableRecord;
                        if (myBlockTableRecord.HasAttributeDefinitions)
                        {
                            ObjectIdCollection myObjectIdCollection = null;
                            // A SearchFunction other than "equal" or "starts" leaves the
                            // collection null, so no block contributes.
                            switch (pOptions.SearchFunction.ToLower())
                            {
                                case "equal":
                                    {
                                        if (myBlockTableRecord.Name.Equals(pOptions.SearchString))
                                        {
                                            // directOnly true returns only references placed
                                            // directly in a space or layout. Each matching
                                            // definition yields at most one BOM entry, however
                                            // many references it has.
                                            myObjectIdCollection = myBlockTableRecord.GetBlockReferenceIds(true, true);
                                        }
                                        break;
                                    }
                                case "starts":
                                    {
                                        if (myBlockTableRecord.Name.StartsWith(pOptions.SearchString))
                                        {
                                            myObjectIdCollection = myBlockTableRecord.GetBlockReferenceIds(true, true);
                                        }
                                        break;
                                    }
                            }
                            if (myObjectIdCollection != null)
                            {
                                addAttributeDefinitionBomStructure(myObjectIdCollection, tran, pOptions.PartnameColumn, ref BomStructures);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                StringBuilder description = null;
                ErrorHandling(ex, ref description);
                WriteLogMessage(10, "Exception: " + description, "err");
            }
        }

        /// <summary>
        /// Reads BOM rows from the first Table found among the references of the block named
        /// SearchString. The header row names the fields, and the column whose header equals
        /// PartnameColumn supplies the key. Exceptions are not caught here and propagate out of
        /// TraverseBOM.
        /// </summary>
        void getTableBomStructures(Autodesk.AutoCAD.DatabaseServices.Database db, Transaction tran, XPlmAutoCADConnector.IAutoCADTraverseOptions pOptions, ref Dictionary<String, CalroTec.CStructure> BomStructures)
        {
            Autodesk.AutoCAD.DatabaseServices.BlockTable myBlockTable = tran.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
            Autodesk.AutoCAD.DatabaseServices.Table myAcadTable = null;
            string myBomTableName = pOptions.SearchString;
            // When no block has that name, nothing is added.
            if (myBlockTable.Has(myBomTableName))
            {
                ObjectId myTableBlockId = myBlockTable[myBomTableName];
                BlockTableRecord myBlockTableRecord = tran.GetObject(myTableBlockId, OpenMode.ForRead) as BlockTableRecord;
                if (myBlockTableRecord != null)
                {
                    ObjectIdCollection myObjectIdCollection = myBlockTableRecord.GetBlockReferenceIds(true, true);
                    foreach (ObjectId myObjectId in myObjectIdCollection)
                    {
                        // Only the first reference that is a Table is used. Further tables of the
                        // same block are ignored.
                        myAcadTable = tran.GetObject(myObjectId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Table;
                        if (myAcadTable != null)
                        {
                            break;
                        }
                    }
                }

            }
            if (myAcadTable != null)
            {
                bool hasPartNameInDefinition = false;
                int myDefinitionColumn = 0;
                // A negative DefinitionRow puts the header in the last row. With 4 rows and
                // DefinitionRow -1, row 3 is the header and rows 0 to 2 are data.
                int myDefinitionRow = pOptions.DefinitionRow >= 0 ? pOptions.DefinitionRow : myAcadTable.Rows.Count - 1;
                for (int i = 0; i < myAcadTable.Columns.Count; i++)
                {
                    // Only the first content item of a cell is read. A cell without content counts
                    // as an empty string.
                    string definition = myAcadTable.Cells[myDefinitionRow, i].Contents.Count > 0 ? myAcadTable.Cells[myDefinitionRow, i].Contents[0].TextString : string.Empty;
                    // The first column whose header equals PartnameColumn exactly is taken. If no
                    // column matches, the table yields no rows at all.
                    if (!string.IsNullOrEmpty(definition) && string.Equals(definition, pOptions.PartnameColumn))
                    {
                        myDefinitionColumn = i;
                        hasPartNameInDefinition = true;
                        break;
                    }
                }
                if (hasPartNameInDefinition)
                {
                    for (int i = 0; i < myAcadTable.Rows.Count; i++)
                    {
                        // The header row is skipped wherever it sits. A data row with an empty
                        // part cell is skipped too.
                        if (i != myDefinitionRow)
                        {
                            // Example: header POS | PART | QTY and row 1 | FRAME | 2 give key
                            // FRAME with fields POS=1, PART=FRAME, QTY=2.
                            string part = myAcadTable.Cells[i, myDefinitionColumn].Contents.Count > 0 ? myAcadTable.Cells[i, myDefinitionColumn].Contents[0].TextString : string.Empty;
                            if (!string.IsNullOrEmpty(part))
                            {
                                CalroTec.CStructure myBomStructure = new CalroTec.CStructureClass();
                                CalroTec.CFieldCollection myBomParameters = new CalroTec.CFieldCollectionClass();
                                myBomStructure.Name = "BOMParameters";
                                for (int j = 0; j < myAcadTable.Columns.Count; j++)
                                {
                                    string attrDefinition = myAcadTable.Cells[myDefinitionRow, j].Contents.Count > 0 ? myAcadTable.Cells[myDefinitionRow, j].Contents[0].TextString : string.Empty;
                                    string attrValue = myAcadTable.Cells[i, j].Contents.Count > 0 ? myAcadTable.Cells[i, j].Contents[0].TextString : string.Empty;
                                    myBomParameters.AddField(attrDefinition, attrValue);
                                }
                                myBomStructure.Add2(myBomParameters);
                                // A part that appears twice in the table is logged and dropped, so
                                // the first row wins.
                                if (!BomStructures.ContainsKey(part))
                                {
                                    BomStructures.Add(part, myBomStructure);
                                }
                                else
                                {
                                    WriteLogMessage(10, "BOM structure with duplicate key name " + part + " found ", "inf");
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes a script next to filename that trusts this assembly's folder, loads the assembly and runs
        /// GETPROPERTIES to write to propertyFile. It then starts corePath with that drawing and
        /// script and blocks until the process ends. The return value is always an empty structure,
        /// and the results are in propertyFile.
        /// </summary>
        public CalroTec.IStructure GetPropertiesCore(string filename, string propertyFile, string corePath)
        {
            Debug.WriteLine("---> method CalroTec.IStructureCollection GetPropertiesCore(string filename)");
            string dlllocation = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string call2pxnetdlllocation = Assembly.GetExecutingAssembly().Location;
            string onlyfilename = Path.GetFileNameWithoutExtension(filename);
            string filenamedirectory = Path.GetDirectoryName(filename);
            // The script sits next to the drawing with the same base name and the extension .scr,
            // for example "C:\d\a.dwg" gives "C:\d\a.scr". Any earlier script of that name is
            // deleted first.
            var scriptname = Path.Combine(filenamedirectory, onlyfilename + ".scr");
            if (File.Exists(scriptname))
            {
                File.Delete(scriptname);
            }
            FileStream scriptfile = File.Open(scriptname, FileMode.Create);
            Encoding enc = Encoding.UTF8;
            StringBuilder sb = new StringBuilder();

            // Loading an assembly from an untrusted folder is blocked while SECURELOAD is on, and
            // the script could not run unattended. SECURELOAD stays on: only this assembly's
            // folder is added to the trusted paths.
            sb.AppendLine("TRUSTEDPATHS \"" + Application.GetSystemVariable("TRUSTEDPATHS") + ";" + dlllocation + "\"");
            
            // The new process loads this same assembly, so the command called on the next line is
            // available to it.
            sb.AppendLine("netload \"" + call2pxnetdlllocation + "\"");
            sb.AppendLine("GETPROPERTIES \"" + propertyFile + "\"");
            // Encoding.GetBytes writes the text without a byte-order mark.
            scriptfile.Write(enc.GetBytes(sb.ToString()), 0, enc.GetByteCount(sb.ToString()));
            scriptfile.Close();
            string parameters = " /i \"" + filename + "\" /s \"" + scriptname + "\"";
            // WaitForExit has no timeout here, so this call does not return until the started
            // process has ended.
            Process.Start(new ProcessStartInfo(corePath)
            {
                WindowStyle = ProcessWindowStyle.Minimized,
                CreateNoWindow = true,
                Arguments = parameters
            }).WaitForExit();

            Debug.WriteLine("<--- method CalroTec.IStructureCollection GetPropertiesCore(string filename)");
            // The structure returned is newly created and empty. The properties end up only in
            // propertyFile.
            return new CalroTec.CStructureClass();
        }

        /// <summary>
        /// Writes the active drawing's summary properties as a FenraTra import XML file with alias
        /// CustomProperties to propertyfile, replacing any existing file.
        /// </summary>
        public void GetPropertiesToFile(string propertyfile)
        {
            try
            {
                Debug.WriteLine("---> method GetPropertiesToFile(string propertyfile)");
                ApplicationServices.Document acDoc = Application.DocumentManager.MdiActiveDocument;
                CalroTec.IXPlmDocument xdoc = new CalroTec.CXPlmDocumentClass();
                xdoc.ParameterList = new CalroTec.CParameterListClass();
                xdoc.Children = new CalroTec.CXPlmDocumentCollectionClass();
                try
                {
                    this.GetProperties(acDoc.Database.SummaryInfo, xdoc);
                }
                catch (Exception ex)
                {
                    // The failure is rewrapped so the message states which step failed.
                    throw new Exception("GetProperties failed: " + ex.Message, ex);
                }
                CalroTec.IParameterList paramList = xdoc.ParameterList;
                if (paramList != null)
                {
                    // The parameter list's own XML becomes the body of the Import element written
                    // below.
                    string xmlstring = paramList.toXMLString();
                    try
                    {
                        if (File.Exists(propertyfile))
                        {
                            File.Delete(propertyfile);
                        }
                    }
                    catch (Exception ex)
                    {
                        throw new Exception("File delete error for '" + propertyfile + "': " + ex.Message, ex);
                    }
                    try
                    {
                        FileStream file = File.Open(propertyfile, FileMode.Create);
                        Encoding enc = Encoding.UTF8;
                        StringBuilder sb = new StringBuilder();

                        // The content is written without a byte-order mark, and the XML
                        // declaration states the encoding.
                        sb.AppendLine("<?xml version=\"1.0\" encoding=\"utf-8\" ?>");
                        sb.AppendLine("<FenraTra>");
                        sb.AppendLine("<Transaction>");
                        sb.AppendLine("<Aliasname>CustomProperties</Aliasname>");
                        sb.AppendLine("<Import>");
                        sb.AppendLine(xmlstring);
                        sb.AppendLine("</Import>");
                        sb.AppendLine("</Transaction>");
                        sb.AppendLine("</FenraTra>");
                        // Delete and write failures are each rewrapped with the file path. Nothing
                        // is caught outside them, so these exceptions reach the caller.
                        file.Write(enc.GetBytes(sb.ToString()), 0, enc.GetByteCount(sb.ToString()));
                        file.Close();
                    }
                    catch (Exception ex)
                    {
                        throw new Exception("File write error for '" + propertyfile + "': " + ex.Message, ex);
                    }
                }
            }
            finally
            {
                Debug.WriteLine("<--- method GetPropertiesToFile(string propertyfile)");
            }
        }

        /// <summary>
        /// Lists every block definition of the working database that is not a layout, including
        /// xref and anonymous blocks, with the name used as both field name and value. It uses
        /// HostApplicationServices.WorkingDatabase, so while OpenTmpDatabase has swapped in a side
        /// database, that database is listed instead of the active document's.
        /// </summary>
        public CalroTec.IFieldCollection GetBlockNames()
        {
            WriteLogMessage(10, "---> method GetBlockNames()", "inf");
            // The working database is read without taking a document lock.
            Autodesk.AutoCAD.DatabaseServices.Database workingDatabase = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase;
            CalroTec.IFieldCollection pFieldCollection = new CalroTec.CFieldCollectionClass();
            using (Transaction transaction = workingDatabase.TransactionManager.StartTransaction())
            {
                BlockTable blockTable = transaction.GetObject(workingDatabase.BlockTableId, OpenMode.ForRead) as BlockTable;
                foreach (ObjectId btrId in blockTable)
                {
                    BlockTableRecord btr = (BlockTableRecord)transaction.GetObject(btrId, OpenMode.ForRead);
                    // Model space and every paper space layout record are left out.
                    if (!btr.IsLayout)
                    {
                        pFieldCollection.AddField(btr.Name, btr.Name);
                    }
                }
                transaction.Commit();
            }
            WriteLogMessage(10, "<--- method GetBlockNames()", "inf");
            return pFieldCollection;
        }

        /// <summary>
        /// Collects the attribute tags and values of every direct reference of blockName into one
        /// collection. A block placed twice therefore contributes every tag twice. An unknown block
        /// name, or a block without attribute definitions, gives an empty collection.
        /// </summary>
        public CalroTec.IFieldCollection GetBlockAttributes(string blockName)
        {
            WriteLogMessage(10, "---> method GetBlockAttributes(string blockName)", "inf");
            Autodesk.AutoCAD.DatabaseServices.Database workingDatabase = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase;
            CalroTec.IFieldCollection pFieldCollection = new CalroTec.CFieldCollectionClass();
            using (Transaction transaction = workingDatabase.TransactionManager.StartTransaction())
            {
                BlockTable blockTable = transaction.GetObject(workingDatabase.BlockTableId, OpenMode.ForRead) as BlockTable;
                if (blockTable.Has(blockName))
                {
                    BlockTableRecord btr = transaction.GetObject(blockTable[blockName], OpenMode.ForRead) as BlockTableRecord;
                    if (btr != null && btr.HasAttributeDefinitions)
                    {
                        // directOnly true excludes references nested inside other blocks.
                        // forceValidity false takes the reference list as stored.
                        foreach (ObjectId brId in btr.GetBlockReferenceIds(true, false))
                        {
                            BlockReference br = (BlockReference)transaction.GetObject(brId, OpenMode.ForRead);
                            AttributeCollection ac = br.AttributeCollection;
                            foreach (ObjectId attrId in ac)
                            {
                                AttributeReference attRef = (AttributeReference)transaction.GetObject(attrId, OpenMode.ForRead);
                                if (attRef != null)
                                {
                                    // Name is the attribute tag and value its current text.
                                    pFieldCollection.AddField(attRef.Tag, attRef.TextString);
                                }
                            }
                        }
                    }
                }
                transaction.Commit();
            }
            WriteLogMessage(10, "<--- method GetBlockAttributes(string blockName)", "inf");
            return pFieldCollection;
        }

        /// <summary>
        /// Plots every layout in layoutsToPlot into one multi-sheet output file. Each layout's
        /// settings are copied and overridden to plot extents, scaled to fit and centered, on
        /// devname and medname. The plot and the document are opened on the first sheet, and the
        /// last sheet is flagged when its page begins.
        /// </summary>
        void plotconfig(Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection layoutsToPlot, Autodesk.AutoCAD.DatabaseServices.Transaction tr, string devname, string medname, string documentfilename, string plotfilename)
        {
            var info = new PlotInfo();
            var infoValidator = new PlotInfoValidator { MediaMatchingPolicy = MatchingPolicy.MatchEnabled };

            var engine = PlotFactory.CreatePublishEngine();

            using (engine)
            {
                using (var ppd = new PlotProgressDialog(false, layoutsToPlot.Count, true))
                {
                    int count = layoutsToPlot.Count;
                    // The overall progress range is ten steps per layout. With 3 layouts it runs
                    // from 0 to 30 and advances by 10 after each sheet.
                    int scale = (count) * 10;

                    int sheetNum = 1;
                    foreach (ObjectId id in layoutsToPlot)
                    {
                        BlockTableRecord layoutBtr = (BlockTableRecord)tr.GetObject(id, OpenMode.ForRead);
                        Layout layout = (Layout)tr.GetObject(layoutBtr.LayoutId, OpenMode.ForRead);
                        var ps = new PlotSettings(layout.ModelType);
                        ps.CopyFrom(layout);

                        var psv = PlotSettingsValidator.Current;

                        // These overrides apply only to the copy in ps. The layout's own stored
                        // plot settings stay untouched.
                        psv.SetPlotType(ps, Autodesk.AutoCAD.DatabaseServices.PlotType.Extents);
                        psv.SetUseStandardScale(ps, true);
                        psv.SetStdScaleType(ps, StdScaleType.ScaleToFit);
                        psv.SetPlotCentered(ps, true);
                        psv.SetPlotConfigurationName(ps, devname, medname);


                        info.Layout = layoutBtr.LayoutId;
                        LayoutManager.Current.CurrentLayout = layout.LayoutName;
                        info.OverrideSettings = ps;
                        // The info must be validated before the engine uses it in BeginDocument
                        // and BeginPage. MatchEnabled lets the validator match the requested media
                        // against the device.
                        infoValidator.Validate(info);

                        // Plot progress dialog
                        if (sheetNum == 1)
                        {
                            ppd.set_PlotMsgString(PlotMessageIndex.DialogTitle, "Custom Plot Progress");
                            ppd.set_PlotMsgString(PlotMessageIndex.CancelJobButtonMessage, "Cancel Job");
                            ppd.set_PlotMsgString(PlotMessageIndex.CancelSheetButtonMessage, "Cancel Sheet");
                            ppd.set_PlotMsgString(PlotMessageIndex.SheetSetProgressCaption, "Sheet Set Progress");
                            ppd.set_PlotMsgString(PlotMessageIndex.SheetProgressCaption, "Sheet Progress");


                            ppd.LowerPlotProgressRange = 0;
                            ppd.UpperPlotProgressRange = scale;
                            ppd.PlotProgressPos = 0;

                            // Let's start the plot, at last
                            ppd.OnBeginPlot();
                            ppd.IsVisible = true;
                            // BeginPlot and BeginDocument run once, on the first sheet. The
                            // document call passes plotToFile true with plotfilename as the target
                            // and one copy.
                            engine.BeginPlot(ppd, null);

                            // We'll be plotting a single document
                            engine.BeginDocument(info, documentfilename, null, 1, true, plotfilename);



                        }

                        // Which sheet are we plotting?
                        ppd.set_PlotMsgString(PlotMessageIndex.SheetName, documentfilename.Substring(documentfilename.LastIndexOf("\\") + 1) + " - sheet " + sheetNum + " of " + layoutsToPlot.Count);
                        ppd.OnBeginSheet();

                        ppd.LowerSheetProgressRange = 0;
                        ppd.UpperSheetProgressRange = 100;
                        ppd.SheetProgressPos = 0;

                        PlotPageInfo ppi = new PlotPageInfo();
                        // The third argument marks the last sheet. For 3 layouts it is true only
                        // when sheetNum is 3.
                        engine.BeginPage(ppi, info, (sheetNum == layoutsToPlot.Count), null);

                        engine.BeginGenerateGraphics(null);

                        ppd.SheetProgressPos = 50;

                        engine.EndGenerateGraphics(null);

                        // Finish the sheet

                        engine.EndPage(null);

                        ppd.SheetProgressPos = 100;
                        ppd.OnEndSheet();

                        sheetNum++;

                        // Integer division: with count 3 and scale 30 each step is 10, so the
                        // position reaches 30 after the last sheet.
                        ppd.PlotProgressPos += scale / count;
                    }
                    // Finish the document
                    engine.EndDocument(null);

                    // And finish the plot
                    ppd.PlotProgressPos = scale;
                    ppd.OnEndPlot();
                    engine.EndPlot(null);
                }
            }
        }

        private bool createpdfplotfile(CalroTec.IFieldCollection pLayouts, CalroTec.IFieldCollection pLayoutNames, string modelDSDName, string drawingname, string tempfile, string modelSaveAsName, string path, long layoutsCount)
        {
            return false;
        }

        private bool createdwfplotfile(CalroTec.IFieldCollection pLayouts, CalroTec.IFieldCollection pLayoutNames, string modelDSDName, string drawingname, string tempfile, string modelSaveAsName, string path, long layoutsCount)
        {
            return false;
        }

        public CalroTec.IFieldCollection SaveAsViewFile(Object pDisp, string format, string layoutName, bool multipage)
        {
            WriteLogMessage(10, "---> method SaveAsViewFile(Object pDisp, string As, string layoutName, bool multipage)", "inf");
            CalroTec.IFieldCollection files;
            try
            {
                files = new CalroTec.CFieldCollectionClass();
                CalroTec.IFieldCollection inputFields = new CalroTec.CFieldCollectionClass();
                if (pDisp != null)
                {
                    int n = 0;

                    char sep = ';';
                    var tokens = layoutName.Split(sep);
                    WriteLogMessage(1000, "TOKEN:", "dbg");
                    foreach (string tok in tokens)
                    {
                        inputFields.AddField(tok, tok);
                        WriteLogMessage(1000, tok, "dbg");
                    }
                    format = format.ToLower();
                    WriteLogMessage(1000, format, "dbg");
                    ApplicationServices.Document acDoc = pDisp as ApplicationServices.Document;
                    n = TraverseLayouts(pDisp).Count;

                    var fullname = acDoc.Database.Filename;
                    // A drawing without a file name returns the empty collection.
                    if (fullname.Length == 0)
                    {
                        return files;
                    }

                    var utis = new SolmeTro.CXPlmUtilitiesClass();
                    var filenameunformated = utis.RemoveExtension(fullname);
                    WriteLogMessage(1000, fullname, "dbg");
                    WriteLogMessage(1000, filenameunformated, "dbg");
                    var tempFileName = filenameunformated;
                    tempFileName += ".";
                    if (format.EndsWith("pdf"))
                    {
                        tempFileName += "pdf";
                    }
                    else tempFileName += format;

                    // The target name is the drawing name without extension plus "pdf" for any
                    // format that ends in "pdf", otherwise the format text. For example
                    // "C:\d\a.dwg" with "singlesheet-pdf" gives "C:\d\a.pdf". File.Delete does
                    // nothing when the file does not exist.
                    System.IO.File.Delete(tempFileName);

                    if (format.EndsWith("pdf") == true)
                    {


                        if (format.EndsWith("singlesheet-pdf") == true && multipage == true)
                        {
                            string fr = utis.GetFileStamp2(fullname);
                            var modelName = fullname;

                            fr += ".DWG";
                            modelName += fr;
                            acDoc.Database.SaveAs(modelName, true, DwgVersion.Current, acDoc.Database.SecurityParameters);
                        
                            acDoc.Database.SaveAs(fullname, true, DwgVersion.Current, acDoc.Database.SecurityParameters);
                            var documentfilename = acDoc.Name;
                            var modelSaveAsName = utis.RemoveExtension(documentfilename);
                            WriteLogMessage(1000, "Multipage 8", "dbg");
                        }

                    }


                }
                WriteLogMessage(1000, "before CopyTo", "dbg");


            }
            catch (System.Exception e)
            {
                var builder = new System.Text.StringBuilder("Error: ");
                builder.Append(e.Source);
                builder.Append("+");
                builder.Append(e.Message);
                WriteLogMessage(10, builder.ToString(), "err");
                throw new Exception(e.Source, e);
            }
            WriteLogMessage(10, "<-- method SaveAsViewFile(IDispatch *pDisp, BSTR as, BSTR layoutName, VARIANT_BOOL multipage, IFieldCollection **ppFiles)", "inf");
            return files;
        }

        /// <summary>
        /// Plots all paper space layouts of the active drawing in one job through plotconfig, to a
        /// file named after the drawing without extension. Empty device and medium arguments fall
        /// back to a PDF device and an A4 medium. BACKGROUNDPLOT is set to 0 for the job and set
        /// back afterwards.
        /// </summary>
        public void SaveAsViewFile2(string viewabletype, string layoutName, bool multipage, string device, string medium)
        {
            WriteLogMessage(10, "---> method SaveAsViewFile(string viewabletype, string layoutName, bool multipage)", "inf");
            ApplicationServices.Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Autodesk.AutoCAD.EditorInput.Editor acEd = acDoc.Editor;
            Autodesk.AutoCAD.DatabaseServices.Database acDwg = acDoc.Database;

            var acTransCl = acDoc.TransactionManager;
            var acTrans = acTransCl.StartTransaction();
            // The old value is kept so it can be restored once the plot has finished.
            var oldbackgroundplot = GetVariable("BACKGROUNDPLOT");
            SetVariable("BACKGROUNDPLOT", 0);
            try
            {
                string documentfilename = GetFullName(acDoc);
                // ChangeExtension with null removes the extension: "C:\d\a.dwg" becomes "C:\d\a".
                var modelSaveAsName = System.IO.Path.ChangeExtension(documentfilename, null);
                using (acTrans)
                {
                    BlockTable acBlkTbl = (BlockTable)acTrans.GetObject(acDwg.BlockTableId, OpenMode.ForRead);
                    // A new plot can start only while no other plot is running. Otherwise only an
                    // error is logged and nothing is plotted.
                    if (PlotFactory.ProcessPlotState == ProcessPlotState.NotPlotting)
                    {
                        string format2;
                        // An empty device string selects the default PDF configuration named
                        // below.
                        if (device.Length == 0)
                        {
                            format2 = "AutoCAD PDF (High Quality Print).pc3";
                        }
                        else
                        {
                            format2 = device;
                        }
                        string papermedium;
                        if (medium.Length == 0)
                        {
                            papermedium = "ISO_A4_(297.00_x_210.00_MM)";
                        }
                        else
                        {
                            papermedium = medium;
                        }
                        ObjectIdCollection layoutsToPlot = new ObjectIdCollection();
                        foreach (ObjectId id in acBlkTbl)
                        {
                            BlockTableRecord layoutBTR = (BlockTableRecord)acTrans.GetObject(id, OpenMode.ForRead);
                            // Every layout record except model space is plotted. The name
                            // comparison ignores case. The order is that of the block table, not
                            // the tab order.
                            if (layoutBTR.IsLayout && layoutBTR.Name.ToUpper() != BlockTableRecord.ModelSpace.ToUpper())
                            {
                                layoutsToPlot.Add(id);
                            }

                        }
                        // The whole job runs inside the open transaction, which plotconfig uses to
                        // open each layout.
                        plotconfig(layoutsToPlot, acTrans, format2, papermedium, documentfilename, modelSaveAsName);
                    }
                    else
                    {
                        // The message is only logged. The caller is not told that nothing was
                        // plotted.
                        WriteLogMessage(10, "\nAnother plot is in progress.", "err");
                    }
                }
            }
            catch (System.Exception e)
            {
                WriteLogMessage(10, e.ToString(), "err");
                throw e;
            }
            SetVariable("BACKGROUNDPLOT", oldbackgroundplot);
            WriteLogMessage(10, "<--- method SaveAsViewFile(string viewabletype, string layoutName, bool multipage)", "inf");
        }

        /// <summary>
        /// Returns Document.Name of the argument. The result is an empty string when the argument
        /// is null or not a Document.
        /// </summary>
        public string GetFullName(Object vDocument)
        {
            WriteLogMessage(10, "--> method GetFullName(object pDocument)", "inf");
            string erg = string.Empty;
            try
            {
                ApplicationServices.Document acDoc = null;
                if (vDocument != null)
                {
                    acDoc = vDocument as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        erg = acDoc.Name;
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw ex;
            }
            WriteLogMessage(10, "<-- method GetFullName(object pDocument)", "inf");
            return erg;
        }

        /// <summary>
        /// Thin wrapper over Application.SetSystemVariable. A failure is logged and rethrown.
        /// </summary>
        public void SetVariable(string name, object value)
        {
            WriteLogMessage(10, "--> method SetVariable(/*[in]*/string name, /*[in]*/object value)", "inf");
            try
            {
                Autodesk.AutoCAD.ApplicationServices.Application.SetSystemVariable(name, value);
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw ex;
            }
            WriteLogMessage(10, "<-- method SetVariable(/*[in]*/BSTR name, /*[in]*/VARIANT value)", "inf");
        }

        /// <summary>
        /// Thin wrapper over Application.GetSystemVariable. The value comes back as object, boxed
        /// in whatever type the variable has.
        /// </summary>
        public object GetVariable(string name)
        {
            WriteLogMessage(10, "--> method object GetVariable(/*[in]*/string name)", "inf");
            object erg = null;
            try
            {
                erg = Autodesk.AutoCAD.ApplicationServices.Application.GetSystemVariable(name);
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw ex;
            }
            WriteLogMessage(10, "<-- method object GetVariable(/*[in]*/BSTR name)", "inf");
            return erg;
        }

        /// <summary>
        /// Returns the active Document typed as object, so COM callers can hand it back to the
        /// members that take a document object.
        /// </summary>
        public object GetActiveDocument()
        {
            WriteLogMessage(10, "--> method object GetActiveDocument()", "inf");
            object erg = null;
            try
            {
                erg = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument ;
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetActiveDocument", ex);
            }
            WriteLogMessage(10, "method object GetActiveDocument()", "inf");
            return erg;
        }

        /// <summary>
        /// Returns the summary properties of pDisp as one "CustomProperties" structure. The result
        /// is null when pDisp is not a Document.
        /// </summary>
        public CalroTec.IStructureCollection GetProperties(Object pDisp)
        {
            WriteLogMessage(10, "--> method IStructureCollection GetProperties(object pDisp)", "inf");
            CalroTec.IStructureCollection pStructColl = null;
            try
            {
                Autodesk.AutoCAD.ApplicationServices.Document acDoc = pDisp as Autodesk.AutoCAD.ApplicationServices.Document;
                if (acDoc!=null)
                {
                    Autodesk.AutoCAD.DatabaseServices.DatabaseSummaryInfo pAcadSummaryInfo = acDoc.Database.SummaryInfo;
                    pStructColl = GetPropertiesSummaryInfo(pAcadSummaryInfo);
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetProperties", ex);
            }
            WriteLogMessage(10, "<-- method IStructureCollection GetProperties(object pDisp)", "inf");
            return pStructColl;
        }

        /// <summary>
        /// Puts the eight standard summary fields, followed by every custom property, into one
        /// structure named "CustomProperties". A custom property named like a standard field
        /// therefore appears twice under that name.
        /// </summary>
        CalroTec.IStructureCollection GetPropertiesSummaryInfo(DatabaseSummaryInfo pAcadSummaryInfo)
        {
            WriteLogMessage(10, "--> method IStructureCollection GetPropertiesSummaryInfo(ApplicationsServiceDocument pAcadSummaryInfo)", "inf");
            CalroTec.IStructureCollection pStructColl = null;
            try
            {
                pStructColl = new CalroTec.CStructureCollectionClass();
                CalroTec.IStructure pStru = new CalroTec.CStructureClass
                {
                    Name = "CustomProperties"
                };
                // The structure is added to the collection before it is filled. The fields are
                // added through the same object afterwards.
                pStructColl.Add(pStru);

                pStru.FieldCollection.AddField("Author", pAcadSummaryInfo.Author);
                pStru.FieldCollection.AddField("Comments", pAcadSummaryInfo.Comments);
                pStru.FieldCollection.AddField("HyperlinkBase", pAcadSummaryInfo.HyperlinkBase);
                pStru.FieldCollection.AddField("Keywords", pAcadSummaryInfo.Keywords);
                pStru.FieldCollection.AddField("LastSavedBy", pAcadSummaryInfo.LastSavedBy);
                pStru.FieldCollection.AddField("RevisionNumber", pAcadSummaryInfo.RevisionNumber);
                pStru.FieldCollection.AddField("Subject", pAcadSummaryInfo.Subject);
                pStru.FieldCollection.AddField("Title", pAcadSummaryInfo.Title);


                // CustomProperties is an enumerator, so MoveNext must be called before the first
                // Key and Value are read.
                var dict = pAcadSummaryInfo.CustomProperties;
                while (dict.MoveNext())
                {
                    pStru.FieldCollection.AddField(dict.Key.ToString(), dict.Value);
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetPropertiesSummaryInfo", ex);
            }
            WriteLogMessage(10, "<-- method IStructureCollection GetPropertiesSummaryInfo(ApplicationsServiceDocument pAcadSummaryInfo)", "inf");
            return pStructColl;

        }

        /// <summary>
        /// Reads the document's current properties, then for each incoming structure looks up the
        /// current structure of the same name and passes both to SetProperties2. That method
        /// rebuilds the whole summary info from the old values with the new ones laid over them.
        /// </summary>
        public void SetProperties(Object vDocument, CalroTec.IStructureCollection pProperties)
        {
            WriteLogMessage(10, "--> method SetProperties(Object vDocument, IStructureCollection pProperties)", "inf");
            try
            {
                if (vDocument != null)
                {
                    // Current values are read first, because the summary info is replaced as a
                    // whole and fields that are not in the request must be carried over.
                    var oldsets = GetProperties(vDocument);
                    if (pProperties != null)
                    {
                        foreach (CalroTec.IStructure pStru in pProperties)
                        {
                            string structureName = pStru.Name;
                            CalroTec.IFieldCollection pNew = pStru.FieldCollection;
                            CalroTec.IFieldCollection pOld = null;
                            if (oldsets!=null)
                            {
                                // With no current structure of that name, pOld stays null.
                                var oldfield = oldsets.getItemByName(structureName);
                                if (oldfield != null)
                                    pOld = oldfield.FieldCollection;
                            }
                            SetProperties2(vDocument, structureName, pNew, pOld);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw ex;
            }
            WriteLogMessage(10, "<-- method SetProperties(Object vDocument, IStructureCollection pProperties)", "inf");
        }

        /// <summary>
        /// Replaces the document's summary info with one built from pNew laid over pOld. The
        /// transaction is started first and the document lock taken inside it. Nothing happens when
        /// vDocument is not a Document or pNew is null.
        /// </summary>
        public void SetProperties2(Object vDocument, string structureName, CalroTec.IFieldCollection pNew, CalroTec.IFieldCollection pOld)
        {
            WriteLogMessage(10, "--> method SetProperties2(Object vDocument, string structureName, IFieldCollection pNew, IFieldCollection pOld)", "inf");
            try
            {
                if (vDocument != null && pNew!=null)
                {
                    ApplicationServices.Document acDoc = vDocument as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        using (Autodesk.AutoCAD.DatabaseServices.Transaction transaction = acDoc.Database.TransactionManager.StartTransaction())
                        {
                            using (acDoc.LockDocument())
                            {
                                // Assigning SummaryInfo replaces every summary field at once. That
                                // is why pOld has to contain everything that should survive.
                                acDoc.Database.SummaryInfo = SetPropertiesSummaryInfo(structureName, pNew, pOld);
                                transaction.Commit();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            WriteLogMessage(10, "<-- method SetProperties2(Object vDocument, string structureName, IFieldCollection pNew, IFieldCollection pOld)", "inf");
        }

        /// <summary>
        /// Merges pOld and pNew by field name, with new values replacing old ones and new names
        /// being added. The eight standard names go to the builder's own properties and all other
        /// names go to the custom table. For any other structureName no field is copied and the
        /// builder's defaults are returned.
        /// </summary>
        DatabaseSummaryInfo SetPropertiesSummaryInfo(string structureName, CalroTec.IFieldCollection pNew, CalroTec.IFieldCollection pOld)
        {
            WriteLogMessage(10, "--> method SetPropertiesSummaryInfo(string structureName, IFieldCollection pNew, IFieldCollection pOld)", "inf");
            DatabaseSummaryInfoBuilder erg = new Autodesk.AutoCAD.DatabaseServices.DatabaseSummaryInfoBuilder();
            try
            {

                if(pNew != null)
                {
                    Dictionary<String, String> map = new Dictionary<string, string>();
                    // Example: old {Author=A, Title=T, Project=P} and new {Title=T2, Phase=3} give
                    // Author A, Title T2, and custom Project=P and Phase=3.
                    if (structureName == "CustomProperties")
                    {
                        // pOld is enumerated without a null check. Both callers here take it from
                        // GetPropertiesSummaryInfo, which always creates this structure. A name
                        // occurring twice in pOld makes map.Add throw.
                        foreach (CalroTec.IField Field in pOld)
                        {
                            var o_name = Field.Name;
                            var o_value = Field.StringValue;
                            map.Add(o_name, o_value);
                        }

                        // Names are compared case-sensitively, so "author" does not replace
                        // "Author" and ends up as a custom property.
                        foreach (CalroTec.IField Field in pNew)
                        {
                            var n_name = Field.Name;
                            var n_value = Field.StringValue;
                            if (map.ContainsKey(n_name) == true) {
                                map[n_name] = n_value;
                            } else {
                                map.Add(n_name, n_value);
                            }
                        }
                        // Each name is written once, because the map holds one value per name.
                        foreach (String name in map.Keys)
                        {

                            switch (name)
                            {
                                case "Author":
                                    erg.Author = map["Author"];
                                    break;
                                case "Comments":
                                    erg.Comments = map["Comments"];
                                    break;
                                case "HyperlinkBase":
                                    erg.HyperlinkBase = map["HyperlinkBase"];
                                    break;
                                case "Keywords":
                                    erg.Keywords = map["Keywords"];
                                    break;
                                case "LastSavedBy":
                                    erg.LastSavedBy = map["LastSavedBy"];
                                    break;
                                case "RevisionNumber":
                                    erg.RevisionNumber = map["RevisionNumber"];
                                    break;
                                case "Subject":
                                    erg.Subject = map["Subject"];
                                    break;
                                case "Title":
                                    erg.Title = map["Title"];
                                    break;

                                // Every name that is not one of the eight standard fields becomes
                                // a custom property.
                                default:
                                    erg.CustomPropertyTable.Add(name, map[name]);
                                    break;
                            }

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            WriteLogMessage(10, "<-- method SetPropertiesSummaryInfo(string structureName, IFieldCollection pNew, IFieldCollection pOld)", "inf");
            return erg.ToDatabaseSummaryInfo();
        }

        /// <summary>
        /// Writes summary properties to a drawing given by path. An open document is handled by
        /// SetProperties. Otherwise the file is opened as a side database, only its
        /// "CustomProperties" structure is merged and written, and the file is saved if that
        /// succeeded. The working database is restored in every case, including on failure.
        /// </summary>
        public void SetProperties3(string modelFullName, CalroTec.IStructureCollection pProperties)
        {
            WriteLogMessage(10, "--> method SetProperties3(BSTR modelFullName, IStructureCollection *pProperties)", "inf");
            Autodesk.AutoCAD.DatabaseServices.Database acWorkingDb = null;
            bool bUseTempDb = false;
            bool bDbChanged = false;
            try
            {
                if (modelFullName.Length > 0)
                {
                    // The lookup matches Document.Name exactly, so a path that differs in case or
                    // form is treated as not open.
                    var doc2 = this.GetDocument(modelFullName);
                    if (doc2 == null)
                    {
                        // The side database becomes the working database until CloseTmpDatabase
                        // runs in the finally block.
                        acWorkingDb = OpenTmpDatabase(modelFullName, out bUseTempDb);
                        if (bUseTempDb)
                        {
                            var oldsets = GetPropertiesSummaryInfo(acWorkingDb.SummaryInfo);
                            if (pProperties != null)
                            {
                                foreach (CalroTec.IStructure pStru in pProperties)
                                {
                                    var name = pStru.Name;
                                    // Only the "CustomProperties" structure is applied to a closed
                                    // file. Other structures are skipped.
                                    if (name.Equals("CustomProperties"))
                                    {
                                        CalroTec.IFieldCollection pNew = pStru.FieldCollection;
                                        CalroTec.IFieldCollection pOld = null;
                                        if (oldsets != null)
                                        {
                                            var oldfield = oldsets.getItemByName(name);
                                            if (oldfield != null)
                                            {
                                                pOld = oldfield.FieldCollection;
                                                using (Transaction acTrans = acWorkingDb.TransactionManager.StartTransaction())
                                                {
                                                    acWorkingDb.SummaryInfo = SetPropertiesSummaryInfo(name, pNew, pOld);
                                                    acTrans.Commit();
                                                }
                                                bDbChanged = true;
                                                // Processing stops after the first matching
                                                // structure.
                                                break;
                                            }
                                        }
                                    }
                                }

                            }
                        }
                    }
                    else
                    {
                        SetProperties(doc2, pProperties);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            finally
            {
                if (bUseTempDb)
                {
                    // The file is saved only when the summary info was actually replaced.
                    CloseTmpDatabase(acWorkingDb, bDbChanged);
                }
                WriteLogMessage(10, "<-- method SetProperties3(BSTR modelFullName, IStructureCollection *pProperties)", "inf");
            }
        }

        /// <summary>
        /// Runs a command string on a document's editor. When vDocument is not a Document the
        /// active document's editor is used instead, and a null vDocument does nothing. The command
        /// text is passed to Editor.Command as a single argument.
        /// </summary>
        public void SendCommand(Object vDocument, string command)
        {
            WriteLogMessage(10, "--> method  SendCommand(Object vDocument, string command)", "inf");
            try
            {
                if (vDocument != null)
                {
                    ApplicationServices.Document acDoc = vDocument as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        // The command runs on the given document's editor.
                        acDoc.Editor.Command(command);
                    }
                    else
                    {
                        // A non-null object that is not a Document falls back to the active
                        // document.
                        Application.DocumentManager.MdiActiveDocument.Editor.Command(command);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            WriteLogMessage(10, "<-- method  SendCommand(Object vDocument, string command)", "inf");
        }

        /// <summary>
        /// Counts the paper space layouts of a document: every layout record except model space. It
        /// returns 0 when pDisp is null or not a Document. The read-only transaction is disposed
        /// without a commit.
        /// </summary>
        public int GetLayoutCount(/*[in]*/Object pDisp)
        {
            WriteLogMessage(10, "--> method GetLayoutCount(object pDisp)", "inf");
            int nLayoutCount = 0;
            try
            {
                if (pDisp != null)
                {
                    ApplicationServices.Document acDoc = pDisp as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        Autodesk.AutoCAD.DatabaseServices.Database db = acDoc.Database;
                        Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = db.TransactionManager.StartTransaction();
                        using (acTrans)
                        {
                            Autodesk.AutoCAD.DatabaseServices.BlockTable acBlkTbl;
                            acBlkTbl = acTrans.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                            var fieldcol = new CalroTec.CFieldCollectionClass();
                            WriteLogMessage(1000, "Before Layouts", "dbg");
                            foreach (ObjectId id in acBlkTbl)
                            {
                                BlockTableRecord layBtr = (BlockTableRecord)acTrans.GetObject(id, OpenMode.ForRead);
                                // Model space is excluded with a comparison that ignores case.
                                if (layBtr.IsLayout && layBtr.Name.ToUpper() != BlockTableRecord.ModelSpace.ToUpper())
                                {
                                    nLayoutCount++;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetLayoutCount", ex);
            }
            WriteLogMessage(10, "<-- method GetLayoutCount(object pDisp)", "inf");
            return nLayoutCount;
        }
        /// <summary>
        /// Returns "AutoCAD " followed by the running application's version as text from
        /// Version.ToString.
        /// </summary>
        public string GetCreationSystem()
        {
            WriteLogMessage(10, "--> method GetCreationSystem()", "inf");
            string erg = "AutoCAD ";
            try
            {
                erg += Autodesk.AutoCAD.ApplicationServices.Application.Version.ToString();
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetCreationSystem", ex);
            }
            WriteLogMessage(10, "<-- method GetCreationSystem()", "inf");
            return erg;
        }

        /// <summary>
        /// Erases the references found by DetectBlocks in the named drawing, or in the active
        /// drawing when that name is not open, then erases each affected block definition that has
        /// no references left. Dynamic block references are left alone. It returns true after the
        /// commit and false when blockNames is null or no document is available.
        /// </summary>
        public bool DeleteBlocks(/*[in]*/string modelFullName, /*[in]*/CalroTec.IParameterList blockNames, /*[in, optional]*/string onlyOnLayout = null)
        {
            WriteLogMessage(10, "--> method DeleteBlocks(string modelFullName, IParameterList blockNames, string onlyOnLayout)", "inf");
            try
            {
                if (blockNames != null)
                {
                    // An unknown or closed file name silently falls back to the active drawing.
                    var acDoc = GetDocumentByName(modelFullName);
                    if (acDoc == null)
                    {
                        acDoc = Application.DocumentManager.MdiActiveDocument;
                    }

                    if (acDoc != null)
                    {
                        using (Autodesk.AutoCAD.DatabaseServices.Transaction transaction = acDoc.Database.TransactionManager.StartTransaction())
                        {

                            using (acDoc.LockDocument())
                            {
                                // DetectBlocks returns reference ids. With onlyOnLayout, only
                                // references placed directly on that layout are included.
                                ObjectId[] detectedBlockIds = this.DetectBlocks(blockNames, acDoc, transaction, onlyOnLayout);
                                List<string> blocknames = new List<string>();
                                foreach (ObjectId id in detectedBlockIds)
                                {
                                    using (DBObject obj = id.GetObject(OpenMode.ForWrite, true, true))
                                    {
                                        if (obj != null)
                                        {
                                            BlockReference br = obj as BlockReference;
                                            if (br != null)
                                            {
                                                // Dynamic block references are skipped, so they and
                                                // their definitions remain.
                                                if (br.IsDynamicBlock == false)
                                                {
                                                    if (!br.IsErased)
                                                    {
                                                        br.Erase(true);
                                                        if(blocknames.Contains(br.Name) == false)
                                                        {
                                                            blocknames.Add(br.Name);
                                                        }
                                                        
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }

                                // Each definition name is handled once, because names are added to
                                // the list without duplicates.
                                foreach (String blockName in blocknames)
                                {
                                    using (BlockTable bt = (BlockTable)transaction.GetObject(acDoc.Database.BlockTableId, OpenMode.ForWrite))
                                    {
                                        if (bt.Has(blockName))
                                        {
                                            ObjectId bTROId = bt[blockName];

                                            BlockTableRecord blkTblRecord = transaction.GetObject(bTROId, OpenMode.ForWrite) as BlockTableRecord;
                                            if (blkTblRecord != null)
                                            {
                                                if (!blkTblRecord.IsErased)
                                                {
                                                    // A definition is erased only when no references
                                                    // remain after the erasures above. A block still
                                                    // used elsewhere, for example on a layout excluded
                                                    // by onlyOnLayout, keeps its definition.
                                                    if (blkTblRecord.GetBlockReferenceIds(true, true).Count == 0)
                                                    {
                                                        blkTblRecord.Erase(true);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                                transaction.Commit();
                                // The commit covers both passes. An exception before it disposes
                                // the transaction and rolls both back.
                                return true;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in DeleteBlocks(string modelFullName, IParameterList blockNames, string onlyOnLayout)", ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method DeleteBlocks(string modelFullName, IParameterList blockNames, string onlyOnLayout)", "inf");
            }
            // Reached only when blockNames is null or no document could be found.
            return false;
        }

        /// <summary>
        /// Finds the references of every block that DetectBlocks2 reports for this document. With
        /// onlyOnLayout set, a reference is kept only if it sits directly on a layout with exactly
        /// that name. References nested inside other blocks have no layout, so the filter drops
        /// them.
        /// </summary>
        private ObjectId[] DetectBlocks(CalroTec.IParameterList blockNames, ApplicationServices.Document aDocument, Transaction tran, string onlyOnLayout = null)
        {
            WriteLogMessage(10, "--> method DetectBlocks(IParameterList blockNames, ApplicationServicesDocument aDocument, Transaction tran, string onlyOnLayout)", "inf");
            try
            {
                List<ObjectId> retVal = new List<ObjectId>();
                Database db = aDocument.Database;

                // The document's own name is passed, so DetectBlocks2 finds it as an open document
                // and works on the same database with a transaction nested in tran.
                var possibleBlocks = DetectBlocks2(aDocument.Name, blockNames);

                foreach (CalroTec.IField possibleBlock in possibleBlocks)
                {
                    using (BlockTable bt = (BlockTable)tran.GetObject(db.BlockTableId, OpenMode.ForRead))
                    {
                        // The names come from DetectBlocks2 for this same database, so each one is
                        // present in the block table.
                        ObjectId bTROId = bt[possibleBlock.Name];
                        if (!bTROId.IsNull)
                        {
                            var bTR = tran.GetObject(bTROId, OpenMode.ForRead) as BlockTableRecord;
                            if (bTR != null)
                            {
                                foreach (ObjectId id in bTR.GetBlockReferenceIds(true, true))
                                {
                                    // A null onlyOnLayout keeps every reference without opening
                                    // it.
                                    if (onlyOnLayout != null)
                                    {
                                        using (DBObject obj = id.GetObject(OpenMode.ForRead, false, true))
                                        {
                                            BlockReference acBlkRef = obj as BlockReference;
                                            if (acBlkRef != null)
                                            {
                                                // The layout name comparison is exact and
                                                // case-sensitive.
                                                Layout lay = this.GetLayoutByBlockReference(acBlkRef, tran);
                                                if (lay == null)
                                                    continue;
                                                if (!lay.LayoutName.Equals(onlyOnLayout))
                                                    continue;
                                            }
                                        }
                                    }
                                    retVal.Add(id);
                                }
                            }
                        }
                    }
                }

                return retVal.ToArray();
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in DetectBlocks(IParameterList blockNames, ApplicationServicesDocument aDocument, Transaction tran, string onlyOnLayout)", ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method DetectBlocks(IParameterList blockNames, ApplicationServicesDocument aDocument, Transaction tran, string onlyOnLayout)", "inf");
            }
        }

        /// <summary>
        /// Returns the names of block definitions in a drawing that match the configuration in
        /// blockNames. A definition matches by exact name from the "BlockConfiguration" table, or
        /// by a regular expression from "REGULAREXPRESSIONS", or by carrying an attribute
        /// definition with tag AttributeName. The last two tests run only when enabled in
        /// "DETECTION_OPTIONS". Erased definitions are skipped. Each match gives a field with the
        /// block name as both name and value.
        /// </summary>
        public CalroTec.IFieldCollection DetectBlocks2(string modelFullName, CalroTec.IParameterList blockNames)
        {
            WriteLogMessage(10, "--> method DetectBlocks2(string modelFullName, IParameterList blockNames)", "inf");
            DocumentLock aDocLock = null;

            Database db = null;
            bool useTMPDB = false;
            try
            {
                var retVal = new CalroTec.CFieldCollectionClass();
                var aDocument = this.GetDocumentByName(modelFullName);
                if (aDocument != null)
                {
                    aDocLock = aDocument.LockDocument();
                    db = aDocument.Database;
                }
                // A drawing that is not open is read as a side database, which is closed again
                // without saving in the finally block.
                if (db == null)
                {
                    db = this.OpenTmpDatabase(modelFullName, out useTMPDB);
                }
                if (db != null)
                {

                    List<string> blocknames = new List<string>();

                    // For the side database an open-close transaction is used, otherwise a regular
                    // one.
                    using (Transaction acTrans = useTMPDB ? db.TransactionManager.StartOpenCloseTransaction() : db.TransactionManager.StartTransaction())
                    {

                        // Names are collected without duplicates from the BlockName column of
                        // every row of the configuration table.
                        foreach (object b in blockNames.getTable("BlockConfiguration").FieldCollectionTable)
                        {
                            var name = ((CalroTec.IFieldCollection)b).getItemByName2("BlockName");
                            if (!blocknames.Contains(name))
                            {
                                blocknames.Add(name);
                            }
                        }
                        
                        // The three option fields are used without null checks, so the structure
                        // has to provide all of them.
                        CalroTec.IStructure detection_conf = blockNames.getStructure("DETECTION_OPTIONS");
                        bool isAttribute = false, isRegex = false;

                        CalroTec.IField DetectBlocksWithAttribute = detection_conf.getFieldByName("DetectBlocksWithAttribute");
                        CalroTec.IField AttributeName = detection_conf.getFieldByName("AttributeName");
                        CalroTec.IField DetectBlocksViaRegularExpression = detection_conf.getFieldByName("DetectBlocksViaRegularExpression");

                        CalroTec.IStructure regexps = blockNames.getStructure("REGULAREXPRESSIONS");

                        string attName = AttributeName.StringValue;

                        // Only the text "TRUE", in any letter case, enables an option. Values such
                        // as "1" or "yes" leave it disabled.
                        isAttribute = DetectBlocksWithAttribute.StringValue.ToUpper().Equals("TRUE") ? true : false;
                        isRegex = DetectBlocksViaRegularExpression.StringValue.ToUpper().Equals("TRUE") ? true : false;

                        using (BlockTable bt = (BlockTable)acTrans.GetObject(db.BlockTableId, OpenMode.ForRead))
                        {
                            foreach (ObjectId id in bt)
                            {
                                bool ok = false;
                                BlockTableRecord acBlkTblRec = (BlockTableRecord)acTrans.GetObject(id, OpenMode.ForRead);

                                if (acBlkTblRec.IsErased)
                                {
                                    continue;
                                }
                                // The exact name test is case-sensitive.
                                ok = blocknames.Contains(acBlkTblRec.Name);
                                // Patterns are tested only when the name did not match. IsMatch
                                // looks for a match anywhere in the name, so "FRAME" matches
                                // "MYFRAME1" unless the pattern is anchored.
                                if (ok == false && isRegex)
                                {
                                    foreach (CalroTec.IField rgexp in regexps.FieldCollection)
                                    {
                                        // The first pattern that matches ends the loop.
                                        Regex r = new Regex(rgexp.StringValue);
                                        if (r.IsMatch(acBlkTblRec.Name))
                                        {
                                            ok = true;
                                            break;
                                        }
                                    }
                                }
                                // The attribute test runs only when both earlier tests failed and
                                // the definition has attribute definitions. The tag comparison is
                                // case-sensitive.
                                if (ok == false && isAttribute && acBlkTblRec.HasAttributeDefinitions)
                                {
                                    foreach (ObjectId id0 in acBlkTblRec)
                                    {
                                        AttributeDefinition attDef = acTrans.GetObject(id0, OpenMode.ForRead) as AttributeDefinition;
                                        if (attDef != null)
                                        {
                                            if (attDef.Tag.Equals(attName))
                                            {
                                                ok = true;
                                                break;
                                            }
                                        }
                                    }
                                }
                                if (ok)
                                {
                                    CalroTec.IField na = new CalroTec.CFieldClass();
                                    na.Name = acBlkTblRec.Name;
                                    na.Value = acBlkTblRec.Name;
                                    retVal.Add(na);
                                }
                            }
                        }
                    }
                }
                return retVal;
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in DetectBlocks2(string modelFullName, IParameterList blockNames)", ex);
            }
            finally
            {
                if (aDocLock != null)
                {
                    aDocLock.Dispose();
                }
                // The finally block releases the document lock and the side database on every
                // path, including exceptions.
                if (useTMPDB)
                {
                    CloseTmpDatabase(db, false);
                }
                WriteLogMessage(10, "<-- method DetectBlocks2(string modelFullName, IParameterList blockNames)", "inf");
            }
        }

        /// <summary>
        /// Returns the layout on which a block reference is placed directly, found through its
        /// owner block record. It returns null when the owner is not a layout, as for references
        /// inside another block definition, or when an argument is null.
        /// </summary>
        private Layout GetLayoutByBlockReference(BlockReference aBlockReference, Transaction curTransaction)
        {
            WriteLogMessage(10, "--> method GetLayoutByBlockReference(BlockReference aBlockReference, Transaction curTransaction)", "inf");
            Layout retVal = null;
            try
            {
                if (aBlockReference != null && curTransaction != null)
                {
                    // The owner of an entity in a space is that space's block record. For a nested
                    // reference it is the containing block definition.
                    DBObject obj = curTransaction.GetObject(aBlockReference.OwnerId, OpenMode.ForRead);
                    if (obj != null)
                    {
                        BlockTableRecord btr = obj as BlockTableRecord;
                        // Only layout block records have a LayoutId that leads to a Layout object.
                        if (btr != null && btr.IsLayout)
                        {
                            obj = curTransaction.GetObject(btr.LayoutId, OpenMode.ForRead);
                            if (obj != null)
                            {
                                retVal = obj as Layout;
                            }
                        }
                    }
                }
                return retVal;
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetLayoutByBlockReference(BlockReference aBlockReference, Transaction curTransaction)", ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method GetLayoutByBlockReference(BlockReference aBlockReference, Transaction curTransaction)", "inf");
            }
        }

        [CommandMethod("DetachXref")]
        public void detach_xref()
        {
            Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;
            string modelPath = @"C:\Temp\Test.dwg";
           
            using (Database db = new Database(false, false))
            {
                try
                {
                    // Read the DWG into our Database object
                    db.ReadDwgFile(modelPath, System.IO.FileShare.ReadWrite, false, "");
                }
                catch (System.Exception)
                {
                    ed.WriteMessage("\nUnable to read the drawingfile.");
                    return;
                }
                bool detached = false;
                db.ResolveXrefs(true, false);
                using (Transaction trans = db.TransactionManager.StartTransaction())
                {
                    XrefGraph xg = db.GetHostDwgXrefGraph(true);
                    for (int i = 0, count = xg.NumNodes; i < count; i++)
                    {
                        XrefGraphNode xNode = xg.GetXrefNode(i);
                        string xName = xNode.Name;
                        if (xNode.XrefStatus == Autodesk.AutoCAD.DatabaseServices.XrefStatus.FileNotFound)
                        {
                            ObjectId btrId = xNode.BlockTableRecordId;
                            db.DetachXref(btrId);
                            detached = true;
                            ed.WriteMessage("\nDetached successfully");
                            break;
                        }
                    }
                    trans.Commit();
                }
                if (detached)
                {
                    db.SaveAs(modelPath, DwgVersion.Current);
                }
            }
        }

        /// <summary>
        /// Re-paths references in a drawing using pairs in which Name holds the old file and
        /// StringValue the new path. For a DWG, broken xrefs whose name contains the old short name
        /// get the new path. For other files, raster images and PDF, DGN or DWF underlays whose
        /// file name equals Name are re-pathed. Changes are committed, and a closed file is saved
        /// in place, only when something matched.
        /// </summary>
        public void ReplaceReferencedDocument(string modelFullName, CalroTec.IFieldCollection references)
        {
            WriteLogMessage(10, "--> method ReplaceReferencedDocument(string modelFullName, IFieldCollection references)", "inf");
            DocumentLock aDocLock = null;
            bool useTMPDB = false;
            Database db = null;

            try
            {
                if (modelFullName != null && references != null)
                {
                    var utis = new SolmeTro.CXPlmUtilitiesClass();
                    var aDocument = this.GetDocumentByName(modelFullName);
                    if (aDocument != null)
                    {
                        aDocLock = aDocument.LockDocument();
                        db = aDocument.Database;
                    }
                    // A closed drawing is read with exclusive access. CloseInput(true) reads it
                    // completely and releases the file, so SaveAs can later overwrite the same
                    // path.
                    if (db == null)
                    {
                        useTMPDB = true;
                        db = new Autodesk.AutoCAD.DatabaseServices.Database(false, true);
                        db.ReadDwgFile(modelFullName, FileOpenMode.OpenForReadAndWriteNoShare, false, "");
                        db.CloseInput(true);
                    }
                    using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = db.TransactionManager.StartTransaction())
                    {
                        bool bDbChanged = false;
                        foreach (CalroTec.IField pColl in references)
                        {
                            // The old reference's name is reduced to the file name, then split
                            // into a short name and an extension.
                            string oldReferenceName = utis.GetNameByPath(pColl.Name);
                            string shortName = utis.RemoveExtension(oldReferenceName);
                            string ext = utis.GetExtension(oldReferenceName);
                            // The DWG branch compares the extension exactly with "DWG", so it
                            // relies on GetExtension returning the upper-case form.
                            if (ext == "DWG")
                            {
                                var bTR = db.GetHostDwgXrefGraph(true);
                                for (int idx=0;idx<bTR.NumNodes; idx++)
                                {
                                    var dO = bTR.GetXrefNode(idx);
                                    // Containment is tested without regard to case: the short name
                                    // "PART" also matches xrefs named "PART_OLD" or "SUBPART".
                                    if(dO!= null && dO.Name.ToLower().Contains(shortName.ToLower()))
                                    {
                                        // Only broken references are re-pathed. An xref that still
                                        // resolves keeps its path even when its name matches.
                                        if (dO.XrefStatus == XrefStatus.Unresolved ||
                                            dO.XrefStatus == XrefStatus.FileNotFound)
                                        {
                                            var c = (BlockTableRecord)acTrans.GetObject(dO.BlockTableRecordId, OpenMode.ForWrite);
                                            db.XrefEditEnabled = true;
                                            c.PathName = pColl.StringValue;
                                            bDbChanged = true;
                                        }
                                    }

                                }
                            }
                            else
                            {
                                // The image dictionary's entries are enumerated (an ObjectId itself
                                // is not enumerable).
                                dynamic obID = RasterImageDef.GetImageDictionary(db);
                                if (!obID.IsNull)
                                {
                                    foreach (DictionaryEntry dictEntry in (DBDictionary)acTrans.GetObject(obID, OpenMode.ForRead))
                                    {
                                        ObjectId asorID = (ObjectId)dictEntry.Value;

                                        RasterImageDef zw = acTrans.GetObject(asorID, OpenMode.ForWrite, false) as RasterImageDef;
                                        var currentPath = zw.SourceFileName;
                                        // For images the current file name is compared with
                                        // pColl.Name exactly as given, so Name must be a bare file
                                        // name for an image to match.
                                        if (utis.GetNameByPath(currentPath).Equals(pColl.Name))
                                        {
                                            zw.SourceFileName = pColl.StringValue;
                                            bDbChanged = true;
                                            // Load reads the image from its new path, so the
                                            // definition reflects the change at once.
                                            zw.Load();
                                        }
                                    }
                                }
                                DBDictionary namedObjdict = acTrans.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead) as DBDictionary;
                                if (namedObjdict != null)
                                {
                                    if (ext == "PDF")
                                    {
                                        // GetDictionaryKey gives the named-objects dictionary key
                                        // under which definitions of this underlay type are
                                        // stored. When the drawing has no such underlays the key
                                        // is absent and the step is skipped.
                                        String pdfADReactorsKey = UnderlayDefinition.GetDictionaryKey(typeof(PdfDefinition));
                                        if (namedObjdict.Contains(pdfADReactorsKey))
                                        {
                                            foreach (DBDictionaryEntry entry in (DBDictionary)acTrans.GetObject(namedObjdict.GetAt(pdfADReactorsKey), OpenMode.ForRead))
                                            {
                                                var dictEntry = (DictionaryEntry)entry;
                                                ObjectId asorID = (ObjectId)dictEntry.Value;
                                                PdfDefinition underlayDef = acTrans.GetObject(asorID, OpenMode.ForWrite, false) as PdfDefinition;

                                                String file2 = underlayDef.ActiveFileName;
                                                if (utis.GetNameByPath(file2).Equals(pColl.Name))
                                                {
                                                    underlayDef.SourceFileName = pColl.StringValue;
                                                    bDbChanged = true;
                                                }
                                            }
                                        }
                                    }
                                    else if (ext == "DGN")
                                    {
                                        String pdfADReactorsKey = UnderlayDefinition.GetDictionaryKey(typeof(DgnDefinition));
                                        if (namedObjdict.Contains(pdfADReactorsKey))
                                        {
                                            foreach (DBDictionaryEntry entry in (DBDictionary)acTrans.GetObject(namedObjdict.GetAt(pdfADReactorsKey), OpenMode.ForRead))
                                            {
                                                var dictEntry = (DictionaryEntry)entry;
                                                ObjectId asorID = (ObjectId)dictEntry.Value;
                                                DgnDefinition underlayDef = acTrans.GetObject(asorID, OpenMode.ForWrite, false) as DgnDefinition;

                                                String file2 = underlayDef.ActiveFileName;
                                                if (utis.GetNameByPath(file2).Equals(pColl.Name))
                                                {
                                                    underlayDef.SourceFileName = pColl.StringValue;
                                                    bDbChanged = true;
                                                }
                                            }
                                        }
                                    }
                                    else if (ext == "DWF")
                                    {
                                        String pdfADReactorsKey = UnderlayDefinition.GetDictionaryKey(typeof(DwfDefinition));
                                        if (namedObjdict.Contains(pdfADReactorsKey))
                                        {
                                            foreach (DBDictionaryEntry entry in (DBDictionary)acTrans.GetObject(namedObjdict.GetAt(pdfADReactorsKey), OpenMode.ForRead))
                                            {
                                                var dictEntry = (DictionaryEntry)entry;
                                                ObjectId asorID = (ObjectId)dictEntry.Value;
                                                DwfDefinition underlayDef = acTrans.GetObject(asorID, OpenMode.ForWrite, false) as DwfDefinition;

                                                String file2 = underlayDef.ActiveFileName;
                                                if (utis.GetNameByPath(file2).Equals(pColl.Name))
                                                {
                                                    underlayDef.SourceFileName = pColl.StringValue;
                                                    bDbChanged = true;
                                                }
                                            }
                                        }
                                    }
                                }

                                
                            }
                        }
                        // When nothing matched, the transaction is disposed without a commit and
                        // the file is not written.
                        if (bDbChanged)
                        {
                            acTrans.Commit();
                            if (useTMPDB)
                            {
                                // The side database is saved over its own path with bBakAndRename
                                // true.
                                db.SaveAs(modelFullName, true, DwgVersion.Current, null);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in ReplaceReferencedDocument(string modelFullName, IFieldCollection references)", ex);
            }
            finally
            {
                if (aDocLock != null)
                {
                    aDocLock.Dispose();
                }
                // The side database is disposed on every path. The open document's database is
                // not, because it belongs to AutoCAD.
                if (useTMPDB)
                {
                    db?.Dispose();
                }
                WriteLogMessage(10, "<-- method ReplaceReferencedDocument(string modelFullName, IFieldCollection references)", "inf");
            }
        }

        /// <summary>
        /// Re-paths raster images and data links whose current file name equals the file name of
        /// the old path, ignoring case. Each matching data link is repointed, refreshed from its
        /// source, and every table bound to it is updated. For example, Name "C:\old\parts.xlsx"
        /// with StringValue "C:\new\parts.xlsx" affects every image or link whose file is
        /// "PARTS.XLSX". A closed file is saved in place only when something changed.
        /// </summary>
        public void ReplaceAttachmentReferences(string modelFullName, CalroTec.IFieldCollection references)
        {
            WriteLogMessage(10, "--> method ReplaceAttachmentReferences(string modelFullName, IFieldCollection references)", "inf");
            DocumentLock aDocLock = null;
            Database db = null;
            bool useTMPDB = false;
            try
            {
                if (modelFullName != null && references != null)
                {
                    var utis = new SolmeTro.CXPlmUtilitiesClass();
                    var aDocument = this.GetDocumentByName(modelFullName);
                    if (aDocument != null)
                    {
                        aDocLock = aDocument.LockDocument();
                        db = aDocument.Database;
                    }
                    if (db == null)
                    {
                        useTMPDB = true;
                        db = new Autodesk.AutoCAD.DatabaseServices.Database(false, true);
                        db.ReadDwgFile(modelFullName, FileOpenMode.OpenForReadAndWriteNoShare, false, "");
                        db.CloseInput(true);
                    }
                    using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = db.TransactionManager.StartTransaction())
                    {
                        bool bDbChanged = false;

                        foreach (CalroTec.IField pColl in references)
                        {
                            string newReferenceName = pColl.StringValue;
                            // Only the file name of the old path is compared, so a file with the
                            // same name in another folder also matches.
                            string oldReferenceName = utis.GetNameByPath(pColl.Name);

                            ObjectId obID = RasterImageDef.GetImageDictionary(db);
                            if (!obID.IsNull)
                            {
                                foreach (DBDictionaryEntry entry in (DBDictionary)acTrans.GetObject(obID, OpenMode.ForRead))
                                {
                                    var dictEntry = (DictionaryEntry)entry;
                                    ObjectId asorID = (ObjectId)dictEntry.Value;

                                    RasterImageDef zw = acTrans.GetObject(asorID, OpenMode.ForWrite, false) as RasterImageDef;
                                    var currentPath = zw.SourceFileName;
                                    // Image file names are compared without regard to case.
                                    if (utis.GetNameByPath(currentPath).ToLower().Equals(oldReferenceName.ToLower()))
                                    {
                                        zw.SourceFileName = newReferenceName;
                                        bDbChanged = true;
                                        zw.Load();
                                    }
                                }
                            }
                            var dataLinkDictionaryId = db.DataLinkDictionaryId;
                            if (!dataLinkDictionaryId.IsNull)
                            {
                                // The data link dictionary is opened for write because links
                                // inside it are modified.
                                foreach (DBDictionaryEntry entry in (DBDictionary)acTrans.GetObject(db.DataLinkDictionaryId, OpenMode.ForWrite))
                                {
                                    var dictEntry = (DictionaryEntry)entry;
                                    ObjectId asorID = (ObjectId)dictEntry.Value;
                                    DataLink dataLink = (DataLink)acTrans.GetObject(asorID, OpenMode.ForWrite, false);

                                    ArrayList sourceFiles = dataLink.GetSourceFiles(DataLinkGetSourceContext.XrefManager);
                                    for (int i = 0; i < sourceFiles.Count; i++)
                                    {
                                        String sourceName = (String)sourceFiles[i];
                                        if (utis.GetNameByPath(sourceName).ToLower().Equals(oldReferenceName.ToLower()))
                                        {
                                            // Every source of the link is repointed to the new
                                            // absolute path as soon as any one of its sources
                                            // matches.
                                            dataLink.RepathSourceFiles(newReferenceName, PathOption.Absolute);
                                            // The link is refreshed from the new source before the
                                            // tables are updated, so the tables read the new data.
                                            dataLink.Update(UpdateDirection.SourceToData, UpdateOption.None);
                                            // GetTargets returns the objects bound to the link,
                                            // which can be tables or table content.
                                            ObjectIdCollection tableIds = dataLink.GetTargets();
                                            if (tableIds != null)
                                            {
                                                foreach (ObjectId tableId in tableIds)
                                                {
                                                    // Erased targets are opened as well, so the update
                                                    // does not fail on them.
                                                    DBObject tableObj = acTrans.GetObject(tableId, OpenMode.ForWrite, false, true);
                                                    if (tableObj != null)
                                                    {
                                                        Table table = tableObj as Table;
                                                        if (table != null)
                                                        {
                                                            table.UpdateDataLink(UpdateDirection.SourceToData, UpdateOption.None);
                                                        }
                                                        else
                                                        {
                                                            TableContent tableContent = tableObj as TableContent;
                                                            if (tableContent != null)
                                                            {
                                                                tableContent.UpdateDataLink(UpdateDirection.SourceToData, UpdateOption.None);
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                            bDbChanged = true;
                                        }
                                    }

                                }
                            }

                        }
                        // Without a match the transaction rolls back on dispose and nothing is
                        // saved.
                        if (bDbChanged)
                        {
                            acTrans.Commit();
                            if (useTMPDB)
                            {
                                db.SaveAs(modelFullName, true, DwgVersion.Current, null);
                            }
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in ReplaceAttachmentReferences(string modelFullName, IFieldCollection references)", ex);
            }
            finally
            {
                if (aDocLock != null)
                {
                    aDocLock.Dispose();
                }
                if (useTMPDB)
                {
                    db?.Dispose();
                }
                WriteLogMessage(10, "<-- method ReplaceAttachmentReferences(string modelFullName, IFieldCollection references)", "inf");
            }
        }

        /// <summary>
        /// Returns the open document whose Name equals modelFullName exactly. Case and path form
        /// must match, so "c:\a.dwg" does not find "C:\a.dwg". Null, empty or blank input returns
        /// null without searching.
        /// </summary>
        private Document GetDocumentByName(string modelFullName)
        {
            WriteLogMessage(10, "--> method GetDocumentByName(string modelFullName)", "inf");
            try
            {
                if (!String.IsNullOrWhiteSpace(modelFullName))
                {
                    foreach (Document aDocument in Application.DocumentManager)
                    {
                        // Document.Name is compared with string.Equals, which is ordinal and
                        // case-sensitive.
                        if (modelFullName.Equals(aDocument.Name))
                        {
                            return aDocument;
                        }
                    }
                }
                return null;
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetDocumentByName(string modelFullName)", ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method GetDocumentByName(string modelFullName)", "inf");
            }
        }

        /// <summary>
        /// Public wrapper that returns the document typed as object, or null when it is not open.
        /// </summary>
        public Object GetDocument(string modelFullName)
        {
            WriteLogMessage(10, "--> method GetDocument(string modelFullName)", "inf");
            try
            {
                return GetDocumentByName(modelFullName);
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetDocument(string modelFullName)", ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method GetDocument(string modelFullName)", "inf");
            }
        }

        /// <summary>
        /// Lists the paper space layouts of a document as fields. The name is the layout's tab
        /// order as text and the value is the layout block record's name, which is the internal
        /// paper space record name rather than the tab caption. The result is empty when pDisp is
        /// null or not a Document.
        /// </summary>
        public CalroTec.IFieldCollection TraverseLayouts(/*[in]*/Object pDisp)
        {
            WriteLogMessage(10, "--> method TraverseLayouts(/*[in]*/IDispatch *pDisp , /*[out,retval]*/IFieldCollection **ppLayouts)", "inf");
            var erg = new CalroTec.CFieldCollectionClass();
            try
            {
                if (pDisp != null)
                {
                    ApplicationServices.Document acDoc = pDisp as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        var n = GetLayoutCount(pDisp);
                        Autodesk.AutoCAD.DatabaseServices.Database db = acDoc.Database;
                        Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = db.TransactionManager.StartTransaction();
                        using (acTrans)
                        {
                            Autodesk.AutoCAD.DatabaseServices.BlockTable acBlkTbl;
                            acBlkTbl = acTrans.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                            var fieldcol = new CalroTec.CFieldCollectionClass();
                            WriteLogMessage(1000, "Before Layouts", "dbg");
                            foreach (ObjectId id in acBlkTbl)
                            {
                                BlockTableRecord layBtr = (BlockTableRecord)acTrans.GetObject(id, OpenMode.ForRead);
                                // Model space is excluded here with the same comparison as in
                                // GetLayoutCount.
                                if (layBtr.IsLayout && layBtr.Name.ToUpper() != BlockTableRecord.ModelSpace.ToUpper())
                                {

                                    Layout lay = acTrans.GetObject(layBtr.LayoutId, OpenMode.ForRead) as Layout;
                                    if (lay != null)
                                    {
                                        // Tab order starts at 1 for the first paper layout,
                                        // because model space takes position 0.
                                        erg.AddField(lay.TabOrder.ToString(), layBtr.Name);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.Message, ex);
            }
            WriteLogMessage(10, "<-- method TraverseLayouts(/*[in]*/IDispatch *pDisp , /*[out,retval]*/IFieldCollection **ppLayouts)", "inf");
            return erg;
        }

        /// <summary>
        /// Returns the current layout name. It comes from LayoutManager.Current, which follows the
        /// active document, so pDisp is only checked for null and does not choose the document.
        /// </summary>
        public string GetActiveLayoutName(Object pDisp)
        {
            WriteLogMessage(10, "--> method string GetActiveLayoutName(object pDisp)", "inf");
            string erg = "";
            try
            {
                if (pDisp != null)
                {
                    // A null pDisp leaves the result as an empty string.
                    erg = LayoutManager.Current.CurrentLayout;
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            WriteLogMessage(10, "<-- method string GetActiveLayoutName(object pDisp)", "inf");
            return erg;
        }

        /// <summary>
        /// Refreshes the display. The application screen is updated for any non-null argument, and
        /// when the argument is a Document its editor screen is updated and all of its viewports
        /// are regenerated.
        /// </summary>
        public void Regenerate(Object vDocument)
        {
            WriteLogMessage(10, "--> method Regenerate(/*[in]*/Object pDisp, /*[in]*/Boolean allViewports)", "inf");
            try
            {
                if (vDocument != null)
                {
                    WriteLogMessage(1500, "Before UpdateScreen", "dbg");
                    // This runs before the document test, so even an object that is not a Document
                    // triggers an application-wide update.
                    Application.UpdateScreen();
                    ApplicationServices.Document acDoc = vDocument as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        WriteLogMessage(1500, "Before Editor.UpdateScreen", "dbg");
                        //void 	UpdateScreen () Converts any fabricated "active area" in the current viewport into reality (OSNAP, etc.). This method does not refresh the graphics in the entire viewport.
                        acDoc.Editor.UpdateScreen();
                        //void 	Regen () Regenerates all viewports.
                        WriteLogMessage(1500, "Before Editor.Regen", "dbg");
                        acDoc.Editor.Regen();
                        WriteLogMessage(1500, "After Editor.Regen", "dbg");
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            WriteLogMessage(10, "<-- method Regenerate(/*[in]*/Object pDisp, /*[in]*/Boolean allViewports)", "inf");
        }

        /// <summary>
        /// Saves a document in place when GetFullName returns a name. Otherwise it saves as the
        /// default name supplied by the connector.
        /// </summary>
        public void Save(Object vDocument)
        {
            WriteLogMessage(10, "--> method Save(IDispatch *pDisp)", "inf");
            try
            {
                if (vDocument != null)
                {
                    ApplicationServices.Document acDoc = vDocument as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        WriteLogMessage(1000, "Save 1", "dbg");
                        string acDocFullName = GetFullName(acDoc);
                        WriteLogMessage(1000, "Save 2", "dbg");
                        WriteLogMessage(1000, acDocFullName, "dbg");
                        // A non-empty name means the database already has a file to save to.
                        if (acDocFullName.Length > 0)
                        {
                            WriteLogMessage(1000, "Save 3", "dbg");
                            acDoc.Database.Save();
                            WriteLogMessage(1000, "Save 31", "dbg");
                        }
                        else
                        {
                            WriteLogMessage(1000, "Save 4", "dbg");
                            // Without a connector the name stays empty and is passed to SaveAs as
                            // it is.
                            if (m_ComConnector != null)
                            {
                                acDocFullName = m_ComConnector.GetDefaultSaveName();
                            }
                            WriteLogMessage(1000, acDocFullName, "dbg");
                            WriteLogMessage(1000, "Save 5", "dbg");
                            acDoc.Database.SaveAs(acDocFullName, DwgVersion.Current);
                            WriteLogMessage(1000, "Save 6", "dbg");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            WriteLogMessage(10, "<-- method Save(IDispatch *pDisp)", "inf");
        }

        /// <summary>
        /// Saves to modelFullName in the current DWG format. Nothing happens when vDocument is null
        /// or not a Document.
        /// </summary>
        public void SaveAs(Object vDocument, string modelFullName)
        {
            WriteLogMessage(10, "--> method SaveAs(IDispatch *pDisp, BSTR modelFullName)", "inf");
            try
            {
                if (vDocument != null)
                {
                    ApplicationServices.Document acDoc = vDocument as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        acDoc.Database.SaveAs(modelFullName, DwgVersion.Current);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            WriteLogMessage(10, "<-- method SaveAs(IDispatch *pDisp, BSTR modelFullName)", "inf");
        }

        /// <summary>
        /// Saves in an older or the current format chosen by keyword. Keywords ending in "_dxf"
        /// write DXF through DxfOut with 16 decimal places of precision, and the rest write DWG
        /// through SaveAs. For example "ac2013_dxf" gives DxfOut(name, 16, AC1027). An unknown
        /// keyword throws, and the exception is rewrapped like any other failure.
        /// </summary>
        public void SaveAsVers(Object vDocument, string modelFullName, string acadVersionType)
        {
            WriteLogMessage(10, "--> method SaveAsVers(IDispatch *pDisp, BSTR modelFullName, BSTR acadVersionType)", "inf");
            try
            {
                if (vDocument != null)
                {
                    ApplicationServices.Document acDoc = vDocument as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        DwgVersion acDwgVers = DwgVersion.Current;
                        bool dxf = false;

                        // Keywords are matched exactly and case-sensitively. "ac2000" and "acR15"
                        // select the same format.
                        switch (acadVersionType)
                        {
                            case "acR12_dxf":
                                acDwgVers = DwgVersion.AC1009;
                                dxf = true;
                                break;
                            case "acR13_dwg":
                                acDwgVers = DwgVersion.AC1012;
                                break;
                            case "acR13_dxf":
                                acDwgVers = DwgVersion.AC1012;
                                dxf = true;
                                break;
                            case "acR14_dwg":
                                acDwgVers = DwgVersion.AC1014;
                                break;
                            case "acR14_dxf":
                                acDwgVers = DwgVersion.AC1014;
                                dxf = true;
                                break;
                            case "ac2000_dwg":
                                acDwgVers = DwgVersion.AC1015;
                                break;
                            case "ac2000_dxf":
                                acDwgVers = DwgVersion.AC1015;
                                dxf = true;
                                break;
                            case "acR15_dwg":
                                acDwgVers = DwgVersion.AC1015;
                                break;
                            case "acR15_dxf":
                                acDwgVers = DwgVersion.AC1015;
                                dxf = true;
                                break;
                            case "acR18_dwg":
                                // "acR18_dwg" maps to AC1018, the 2004 format.
                                acDwgVers = DwgVersion.AC1018;
                                break;
                            case "acR18_dxf":
                                acDwgVers = DwgVersion.AC1018;
                                dxf = true;
                                break;
                            case "ac2007_dwg":
                                acDwgVers = DwgVersion.AC1021;
                                break;
                            case "ac2007_dxf":
                                acDwgVers = DwgVersion.AC1021;
                                dxf = true;
                                break;
                            case "ac2010_dwg":
                                acDwgVers = DwgVersion.AC1024;
                                break;
                            case "ac2010_dxf":
                                acDwgVers = DwgVersion.AC1024;
                                dxf = true;
                                break;
                            case "acNative":
                                acDwgVers = DwgVersion.Current;
                                break;
                            case "ac2013_dwg":
                                acDwgVers = DwgVersion.AC1027;
                                break;
                            case "ac2013_dxf":
                                acDwgVers = DwgVersion.AC1027;
                                dxf = true;
                                break;
                            case "ac2018_dwg":
                                acDwgVers = DwgVersion.AC1032;
                                break;
                            case "ac2018_dxf":
                                acDwgVers = DwgVersion.AC1032;
                                dxf = true;
                                break;
                            default:
                                throw new Exception("SaveAsType: \"" + acadVersionType + "\" not found!");

                        }
                        // The dxf flag decides between DXF output and a DWG save.
                        if (dxf == true)
                        {
                            // DxfOut writes the file without changing the document's own file
                            // name.
                            acDoc.Database.DxfOut(modelFullName, 16, acDwgVers);
                        }
                        else
                        {
                            acDoc.Database.SaveAs(modelFullName, acDwgVers);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            WriteLogMessage(10, "<-- method SaveAsVers(IDispatch *pDisp, BSTR modelFullName, BSTR acadVersionType)", "inf");
        }

        /// <summary>
        /// Reads one extended data value of a layout in an open drawing. Index 0 of the buffer is
        /// the application name, so for data written by SetXDataFromLayout index 1 returns the
        /// stored string. The result is null when the drawing is not open or the layout has no data
        /// for appName.
        /// </summary>
        public string GetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice)
        {
            WriteLogMessage(10, "--> method GetXDataFromLayout(string modelFullName, string layoutName, string appName, long indice)", "inf");
            string erg = null;
            try
            {
                erg = null;
                ApplicationServices.Document acDoc = GetDocumentByName(modelFullName);
                if (acDoc != null)
                {
                    Database db = acDoc.Database;
                    Editor ed = acDoc.Editor;
                    using (Transaction tran = db.TransactionManager.StartTransaction())
                    {
                        // The layout is looked up by its key in the layout dictionary. An unknown
                        // name throws, and the exception is rewrapped below.
                        ObjectId layoutId = (ObjectId)((DBDictionary)tran.GetObject(db.LayoutDictionaryId, OpenMode.ForRead))[layoutName];
                        // GetXDataForApplication returns only this application's part of the
                        // extended data, starting with its registered name.
                        ResultBuffer resultBuf = ((Layout)tran.GetObject(layoutId, OpenMode.ForRead)).GetXDataForApplication(appName);
                        if (resultBuf != null)
                        {
                            // An index beyond the last value throws and is rewrapped.
                            erg = ((TypedValue[])resultBuf.AsArray())[indice].Value.ToString();
                        }
                        else
                        {
                            WriteLogMessage(10, "No info for xDATA " + appName + " found.", "inf");
                        }
                        tran.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method GetXDataFromLayout(string modelFullName, string layoutName, string appName, long indice)", "inf");
            }
            return erg;
        }

        /// <summary>
        /// Replaces a layout's extended data for appName with exactly two values: the application
        /// name and newValue. The application is registered first if it is missing. It returns true
        /// after the commit and false when the drawing is not open.
        /// </summary>
        public bool SetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice, string newValue)
        {
            WriteLogMessage(10, "--> method SetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice, string newValue)", "inf");
            bool erg = false;
            try
            {
                ApplicationServices.Document acDoc = GetDocumentByName(modelFullName);
                if (acDoc != null)
                {
                    Database db = acDoc.Database;
                    Editor ed = acDoc.Editor;
                    using (DocumentLock aclock = acDoc.LockDocument())
                    {
                        using (Transaction tran = db.TransactionManager.StartTransaction())
                        {

                            RegAppTable regTable = (RegAppTable)tran.GetObject(db.RegAppTableId, OpenMode.ForRead);
                            // Extended data may only name a registered application, so a missing
                            // entry is added to the RegAppTable first.
                            if (!regTable.Has(appName))
                            {
                                RegAppTableRecord regRecord = new RegAppTableRecord();
                                regTable.UpgradeOpen();
                                regRecord.Name = appName;
                                regTable.Add(regRecord);
                                // A new table record must be registered with the transaction so
                                // that it is committed along with the rest.
                                tran.AddNewlyCreatedDBObject(regRecord, true);
                            }
                            ObjectId layoutId = (ObjectId)((DBDictionary)tran.GetObject(db.LayoutDictionaryId, OpenMode.ForWrite))[layoutName];
                            Layout lay = (Layout)tran.GetObject(layoutId, OpenMode.ForWrite);

                            // Setting XData replaces only the data of the application named in the
                            // buffer. Data of other applications on the layout stays.
                            lay.XData = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, appName), new TypedValue((int)DxfCode.ExtendedDataAsciiString, newValue));
                            tran.Commit();
                            erg = true;
                        }
                    }


                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method SetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice, string newValue)", "inf");
            }
            return erg;
        }

        /// <summary>
        /// Returns one document per direct reference of blockName in an open drawing. Each holds
        /// BlockName, LayoutName when the reference sits directly on a layout, every attribute tag
        /// and value, and copies of the block's constant attributes. The result is empty when the
        /// drawing is not open. An unknown block name throws in the block table lookup and is
        /// rewrapped.
        /// </summary>
        public CalroTec.IXPlmDocumentCollection GetBlockAttributes3(string modelFullName, string blockName)
        {
            WriteLogMessage(10, "--> method GetBlockAttributes3(string modelFullName, string blockName)", "inf");
            CalroTec.IXPlmDocumentCollection acAttS = new CalroTec.CXPlmDocumentCollectionClass();
            try
            {

                ApplicationServices.Document acDoc = GetDocumentByName(modelFullName);
                if (acDoc != null && acDoc != null)
                {
                    Database db = acDoc.Database;
                    using (DocumentLock aclock = acDoc.LockDocument())
                    {
                        using (Transaction tran = db.TransactionManager.StartTransaction())
                        {
                            BlockTable blockTable = tran.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                            if (blockTable != null)
                            {
                                BlockTableRecord btr = tran.GetObject(blockTable[blockName], OpenMode.ForRead) as BlockTableRecord;
                                if (btr != null)
                                {
                                    var myList3 = new List<CalroTec.IField>();
                                    foreach (ObjectId ida in btr)
                                    {
                                        AttributeDefinition attDef = tran.GetObject(ida, OpenMode.ForRead) as AttributeDefinition;
                                        // Constant attribute definitions have no attribute
                                        // reference on the inserted blocks, so their values are
                                        // taken from the definition and added to every result.
                                        if ((attDef != null) && (attDef.Constant == true))
                                        {
                                            myList3.Add(new CalroTec.CFieldClass() { Name = attDef.Tag, Value = attDef.TextString });
                                        }
                                    }
                                    // directOnly true skips references nested in other blocks.
                                    // forceValidity false takes the list as stored.
                                    ObjectIdCollection ids = btr.GetBlockReferenceIds(true, false);
                                    foreach (ObjectId blkID in ids)
                                    {
                                        // References on locked layers can be opened as well,
                                        // because forceOpenOnLockedLayer is true.
                                        BlockReference blk = tran.GetObject(blkID, OpenMode.ForRead, false, true) as BlockReference;
                                        if (blk != null)
                                        {

                                            var pPro = new CalroTec.CXPlmDocumentClass();
                                            pPro.ParameterList = new CalroTec.CParameterListClass();

                                            AttributeCollection attColl = blk.AttributeCollection;

                                            pPro.ParameterList.FieldCollection.AddField("BlockName", blk.Name);

                                            // LayoutName is omitted when the reference is not
                                            // placed directly on a layout.
                                            Layout lay = GetLayoutByBlockReference(blk, tran);
                                            if (lay != null)
                                                pPro.ParameterList.FieldCollection.AddField("LayoutName", lay.LayoutName);

                                            if (attColl != null)
                                            {
                                                for (int i = 0; i < attColl.Count; i++)
                                                {
                                                    AttributeReference clonedAttRef = tran.GetObject(attColl[i], OpenMode.ForRead) as AttributeReference;
                                                    if (clonedAttRef != null)
                                                    {
                                                        pPro.ParameterList.FieldCollection.AddField(clonedAttRef.Tag, clonedAttRef.TextString);
                                                    }
                                                }
                                            }
                                            // Each constant attribute is cloned per document, so
                                            // no two documents share one field object.
                                            foreach (CalroTec.IField myField3 in myList3)
                                            {
                                                pPro.ParameterList.FieldCollection.Add(myField3.clone());
                                            }
                                            acAttS.Add(pPro);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method GetBlockAttributes3(string modelFullName, string blockName)", "inf");
            }
            return acAttS;
        }

        /// <summary>
        /// Builds a parameter list that describes a file for check-in: its full name, file name,
        /// name without extension, local check-in path, folder, extension, file stamp, level,
        /// access code and zeroed state flags. The connector then adds collaboration data, so
        /// SetComConnector must have been called first.
        /// </summary>
        public CalroTec.IXPlmDocument CreateBasicDocumentAttachment(string modelFullName, string creationSystem, int level)
        {
            WriteLogMessage(10, "--> method CreateBasicDocumentAttachment(string modelFullName, string creationSystem, int level)", "inf");
            CalroTec.IXPlmDocument erg = new CalroTec.CXPlmDocumentClass();
            erg.ParameterList = new CalroTec.CParameterListClass();
            try
            {
                var utis = new SolmeTro.CXPlmUtilitiesClass();
                // Settings are read through the CXPlmUtilitiesClass helper by property name.
                string scm = utis.GetProperty("SAPWebApplicationServer");
                string scn = utis.GetProperty("SAPRegisterRfcConnection");
                string pth = utis.GetProperty("LocalCheckinDir");
                string upth = utis.GetProperty("RemoteCheckinDir");
                erg.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName);

                var producingModelName = utis.GetNameByPath(modelFullName);
                erg.ParameterList.FieldCollection.AddField("ModelName", producingModelName);

                var producingModelName2 = utis.RemoveExtension(producingModelName);
                erg.ParameterList.FieldCollection.AddField("ModelName2", producingModelName2);

                var producingModelLocalCheckinFullName = pth;
                // The local check-in directory and the file name are joined by plain
                // concatenation: "C:\in\" + "a.pdf" gives "C:\in\a.pdf", while "C:\in" would give
                // "C:\ina.pdf". The setting therefore has to end with a separator.
                producingModelLocalCheckinFullName += producingModelName;
                erg.ParameterList.FieldCollection.AddField("ModelLocalCheckinFullName", producingModelLocalCheckinFullName);

                var producingPath = utis.GetPathByFullname(modelFullName);
                erg.ParameterList.FieldCollection.AddField("ModelPath", producingPath);

                var producingExt = utis.GetExtension(modelFullName);
                erg.ParameterList.FieldCollection.AddField("ModelExtension", producingExt);

                var producingStamp = utis.GetFileStamp2(modelFullName);
                erg.ParameterList.FieldCollection.AddField("ModelStamp", producingStamp);

                erg.ParameterList.FieldCollection.AddField("ModelVersion", creationSystem);

                erg.ParameterList.FieldCollection.AddField("ModelLevel", level);

                erg.ParameterList.FieldCollection.AddField("ModelSaved", "0");

                erg.ParameterList.FieldCollection.AddField("ModelModified", 0);

                erg.ParameterList.FieldCollection.AddField("ModelModifiedWorkspace", 0);

                erg.ParameterList.FieldCollection.AddField("ModelIsSuppressed", "0");

                var xPath = producingModelName;

                erg.ParameterList.FieldCollection.AddField("ModelNameAndConfigurationName", xPath);
                // ModelLocalStructureFile is added only when that setting equals "true" exactly,
                // in lower case. Its value is the full name with ".STR" appended.
                if (scn == "true")
                {
                    var producingModelLocalStructureFile = modelFullName;
                    producingModelLocalStructureFile += ".STR";
                    erg.ParameterList.FieldCollection.AddField("ModelLocalStructureFile", producingModelLocalStructureFile);
                }
                var maxAccess = "";
                // The codes 6, 4 and 2 are tested in that order and the first that FileAccess
                // accepts is stored as two-digit text. If none is accepted, ModelAccess is empty.
                if (utis.FileAccess(modelFullName, 6) == true)
                {
                    maxAccess = "06";
                }
                else if (utis.FileAccess(modelFullName, 4) == true)
                {
                    maxAccess = "04";
                }
                else if (utis.FileAccess(modelFullName, 2) == true)
                {
                    maxAccess = "02";
                }

                erg.ParameterList.FieldCollection.AddField("ModelAccess", maxAccess);

                // The connector adds its data to the structure collection of the document being
                // built.
                m_ComConnector.GetCollaborationData(erg.ParameterList.StructureCollection, erg);

            }
            catch (Exception ex)
            {
                 WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception(ex.ToString(), ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method CreateBasicDocumentAttachment(string modelFullName, string creationSystem, int level)", "inf");
            }
            return erg;
        }

        /// <summary>
        /// Lists all layouts of a drawing, model space included, as fields named "Layout1",
        /// "Layout2" and so on in the order of the layout dictionary. A closed file is read
        /// temporarily. The result is null when modelFullName is null or no layout is found.
        /// </summary>
        public CalroTec.IFieldCollection GetLayoutNames(string modelFullName)
        {
            WriteLogMessage(10, "--> method GetLayoutNames(string modelFullName)", "inf");
            DocumentLock aDocLock = null;
            CalroTec.IFieldCollection erg = null;
            Database db = null;

            bool useTMPDB = false;
            try
            {
                if (modelFullName != null)
                {
                    var utis = new SolmeTro.CXPlmUtilitiesClass();
                    var aDocument = this.GetDocumentByName(modelFullName);
                    if (aDocument != null)
                    {
                        aDocLock = aDocument.LockDocument();
                        db = aDocument.Database;
                    }
                    // A closed drawing is read into a private database with exclusive access, and
                    // that access is released in the finally block.
                    if (db == null)
                    {
                        useTMPDB = true;
                        db = new Autodesk.AutoCAD.DatabaseServices.Database(false, true);
                        db.ReadDwgFile(modelFullName, FileOpenMode.OpenForReadAndWriteNoShare, false, "");
                    }
                    using (Transaction acTrans = db.TransactionManager.StartTransaction())
                    {
                        // The counter starts at 1.
                        var cnt = 1;
                        var namesdict = (DBDictionary)acTrans.GetObject(db.LayoutDictionaryId, OpenMode.ForRead);
                        DbDictionaryEnumerator enumerator = namesdict.GetEnumerator();
                        while (enumerator.MoveNext())
                        {
                            Layout l = acTrans.GetObject(enumerator.Value, OpenMode.ForRead) as Layout;
                            if (l != null)
                            {
                                if (erg == null)
                                {
                                    erg = new CalroTec.CFieldCollectionClass();
                                }
                                // The field name carries the position and the value the layout's
                                // name, for example "Layout1" = "Model".
                                erg.AddField("Layout"+Convert.ToString(cnt), l.LayoutName);
                            }
                            // The counter advances for every dictionary entry, so an entry that is
                            // not a Layout leaves a gap in the numbering.
                            cnt++;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetLayoutNames(string modelFullName)", ex);
            }
            finally
            {
                if (aDocLock != null)
                {
                    aDocLock.Dispose();
                }
                if (useTMPDB)
                {
                    // CloseInput(true) is called only for the temporary database. An open
                    // document's database is left alone.
                    db.CloseInput(true);
                }
                WriteLogMessage(10, "<-- method GetLayoutNames(string modelFullName)", "inf");
            }
            return erg;
        }

        /// <summary>
        /// Sets attribute values on every reference of blockName, nested ones included, in an open
        /// or closed drawing. When allLayouts is false only references placed directly on the
        /// layouts listed in the semicolon-separated layouts are changed. Each changed attribute's
        /// width factor is adjusted to fit. Changes are committed, and a closed file saved, only
        /// when some attribute actually changed.
        /// </summary>
        public void SetBlockAttributes3(string modelFullName, string blockName, bool allLayouts, string layouts, CalroTec.IFieldCollection pAttributes)
        {
            WriteLogMessage(10, "--> method SetBlockAttributes3(string modelFullName, string blockName, bool allLayouts, string layouts, IFieldCollection pAttributes)", "inf");
            DocumentLock aDocLock = null;
            bool useTMPDB = false;
            bool bDbChanged = false;
            Database db = null;
            try
            {
                if (modelFullName != null && blockName != null)
                {
                    var utis = new SolmeTro.CXPlmUtilitiesClass();
                    var aDocument = this.GetDocumentByName(modelFullName);
                    if (aDocument != null)
                    {
                        aDocLock = aDocument.LockDocument();
                        db = aDocument.Database;
                    }
                    if (db == null)
                    {
                        useTMPDB = true;
                        db = new Autodesk.AutoCAD.DatabaseServices.Database(false, true);
                        db.ReadDwgFile(modelFullName, FileOpenMode.OpenForReadAndWriteNoShare, false, "");
                    }
                    using (Autodesk.AutoCAD.DatabaseServices.Transaction acTrans = db.TransactionManager.StartTransaction())
                    {
                        BlockTable acBlkTbl = acTrans.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                        if (acBlkTbl.Has(blockName))
                        {
                            BlockTableRecord btr = (BlockTableRecord)acTrans.GetObject(acBlkTbl[blockName], OpenMode.ForRead);
                            if (btr != null)
                            {
                                // directOnly false also covers references nested inside other
                                // blocks.
                                ObjectIdCollection attrIds = btr.GetBlockReferenceIds(false, true);
                                if (attrIds != null)
                                {
                                    foreach (ObjectId id in attrIds)
                                    {
                                        BlockReference blkref = acTrans.GetObject(id, OpenMode.ForRead) as BlockReference;
                                        if (blkref != null)
                                        {
                                            // The layout filter runs only when allLayouts is
                                            // false.
                                            if (allLayouts == false)
                                            {
                                                // A null layouts string with allLayouts false skips
                                                // every reference, so nothing changes.
                                                if (layouts == null)
                                                    continue;

                                                // check if block reference is within layouts to update
                                                Layout ulay = GetLayoutByBlockReference(blkref, acTrans);
                                                // Names are matched exactly. With layouts
                                                // "Layout1;Layout2" a reference on Layout2 is
                                                // updated and one on Model is skipped unless "Model"
                                                // is listed. Nested references have no layout and
                                                // are always skipped in this mode.
                                                if ((ulay == null) || (!new List<string>(layouts.Split(';')).Contains(ulay.LayoutName)))
                                                    continue;
                                            }

                                            AttributeCollection attColl = blkref.AttributeCollection;
                                            if (attColl != null)
                                            {
                                                foreach (ObjectId attrId in attColl)
                                                {
                                                    AttributeReference attRef = acTrans.GetObject(attrId, OpenMode.ForWrite) as AttributeReference;
                                                    if (attRef != null)
                                                    {
                                                        string newValue;

                                                        CalroTec.IField fn = pAttributes.getItemByName(attRef.Tag);

                                                        if (fn != null)
                                                        {
                                                            newValue = fn.StringValue;
                                                            if (!attRef.TextString.Equals(newValue))
                                                            {
                                                                attRef.TextString = newValue;
                                                                // The width factor is recomputed after the new text
                                                                // is set, because the fit depends on the new text's
                                                                // extents.
                                                                SetAttributeWidthFactor(attRef);
                                                                bDbChanged = true;
                                                            }
                                                        }
                                                    }

                                                }
                                            }
                                        }
                                    }

                                    // The commit and the save happen only when some attribute
                                    // changed. Otherwise the transaction rolls back on dispose.
                                    if (bDbChanged)
                                    {
                                        acTrans.Commit();
                                        if (useTMPDB)
                                        {
                                            // The save overwrites the source file with
                                            // bBakAndRename false.
                                            db.SaveAs(modelFullName, false, DwgVersion.Current, null);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in SetBlockAttributes3(string modelFullName, string blockName, bool allLayouts, string layouts, IFieldCollection pAttributes)", ex);
            }
            finally
            {
                if (aDocLock != null)
                {
                    aDocLock.Dispose();
                }
                if (useTMPDB)
                {
                    db.CloseInput(true);
                }
                WriteLogMessage(10, "<-- method SetBlockAttributes3(string modelFullName, string blockName, bool allLayouts, string layouts, IFieldCollection pAttributes)", "inf");
            }
        }

        /// <summary>
        /// Resets the attribute's width factor to 1 and, if the tag defines a maximum width,
        /// narrows the text until it fits. Example: tag "NAME{20}" with height 2.5 gives a maximum
        /// of 50. Text 80 wide at factor 1 gets factor 0.625, and text 40 wide keeps factor 1.
        /// </summary>
        private void SetAttributeWidthFactor(AttributeReference aAttributeReference)
        {
            // The reset comes first so that Bounds measures the text at its natural width.
            aAttributeReference.WidthFactor = 1.0;
            double maxWidth = GetMaxWidth(aAttributeReference);
            if (maxWidth > 0)
            {
                if (aAttributeReference.Bounds != null)
                {
                    if (aAttributeReference.Bounds.HasValue)
                    {
                        Autodesk.AutoCAD.Geometry.Point3d minPt = aAttributeReference.Bounds.Value.MinPoint;
                        Autodesk.AutoCAD.Geometry.Point3d maxPt = aAttributeReference.Bounds.Value.MaxPoint;
                        // Width is the horizontal extent of the bounding box. A width of 0 makes
                        // the quotient infinite, which fails the test below, so the factor stays
                        // 1.
                        double width = maxPt.X - minPt.X;
                        double newFactor = maxWidth / width;
                        WriteLogMessage(10, String.Format("Attribute: {0}", aAttributeReference.Tag), "dbg");
                        WriteLogMessage(10, String.Format("Max X: {0,24}", maxPt.X), "dbg");
                        WriteLogMessage(10, String.Format("Min X: {0,24}", minPt.X), "dbg");
                        WriteLogMessage(10, String.Format("Width: {0,24}", width), "dbg");
                        WriteLogMessage(10, String.Format("Max Width: {0,20}", maxWidth), "dbg");
                        WriteLogMessage(10, String.Format("New Factor: {0,19}", newFactor), "dbg");
                        // The factor is only ever lowered. Text that already fits keeps factor 1.
                        if (1 > newFactor)
                        {
                            aAttributeReference.WidthFactor = newFactor;
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Reads a maximum width from a tag ending in "{n}" or "{n.m}" and scales it by the
        /// attribute's text height. For example, "TITLE{12.5}" at height 3.5 gives 43.75. A tag
        /// without such a suffix returns -1, and SetAttributeWidthFactor treats -1 as no limit.
        /// </summary>
        private double GetMaxWidth(AttributeReference aAttributeReference)
        {
            // The pattern requires digits, optionally a decimal part, and the closing brace at the
            // very end. "{.5}", "{-3}" or "{12} " do not match.
            Regex reg = new Regex(@"\{\d+(\.\d+){0,1}\}$");
            Match m = reg.Match(aAttributeReference.Tag);
            if (!m.Success)
            {
                return -1;
            }
            double result;
            // The substring drops the two braces. The invariant culture makes "." the decimal
            // separator on any system locale.
            if (!Double.TryParse(aAttributeReference.Tag.Substring(m.Index + 1, m.Length - 2), NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowExponent, CultureInfo.InvariantCulture, out result))
            {
                return -1;
            }
            // The number is in units of text height: "{10}" at height 2 allows a width of 20.
            return result * aAttributeReference.Height;
        }

        /// <summary>
        /// Reads a drawing into a private database with exclusive access, loads it fully and makes
        /// it the working database. The previous working database is kept so CloseTmpDatabase can
        /// restore it. A blank name returns null and leaves useTMPDB false.
        /// </summary>
        private Database OpenTmpDatabase(string modelFullName, out bool useTMPDB)
        {
            WriteLogMessage(10, "--> method OpenTmpDatabase(string modelFullName, out bool useTMPDB)", "inf");
            useTMPDB = false;
            if (!String.IsNullOrWhiteSpace(modelFullName))
            {
                var workingDatabase = new Database(false, true);
                workingDatabase.ReadDwgFile(modelFullName, FileOpenMode.OpenForReadAndWriteNoShare, true, "");
                workingDatabase.CloseInput(true);
                // The current working database is saved before it is replaced.
                m_workingDataBase = HostApplicationServices.WorkingDatabase;
                // From here on, code that reads HostApplicationServices.WorkingDatabase sees the
                // side database.
                HostApplicationServices.WorkingDatabase = workingDatabase;
                useTMPDB = true;
                return workingDatabase;
            }
            WriteLogMessage(10, "<-- method OpenTmpDatabase(string modelFullName, out bool useTMPDB)", "inf");
            return null;
        }

        /// <summary>
        /// Ends the use of a side database from OpenTmpDatabase: it optionally saves the file over
        /// its own name, restores the previous working database, and disposes the side database.
        /// </summary>
        private void CloseTmpDatabase(Database tmpDB, bool savebeforedispose)
        {
            WriteLogMessage(10, "--> method CloseTmpDatabase(Database tmpDB, bool savebeforedispose)", "inf");
            if (tmpDB != null & savebeforedispose)
            {
                // The save uses the database's own file name with bBakAndRename true.
                tmpDB.SaveAs(tmpDB.Filename, true, DwgVersion.Current, null);
            }
            // The previous working database is restored before disposal, so the host is not left
            // with a disposed database as its working database.
            if (m_workingDataBase != null)
            {
                HostApplicationServices.WorkingDatabase = m_workingDataBase;
                m_workingDataBase = null;
            }

            // The null-conditional call allows a null tmpDB.
            tmpDB?.Dispose();
            WriteLogMessage(10, "<-- method CloseTmpDatabase(Database tmpDB, bool savebeforedispose)", "inf");
        }

        /// <summary>
        /// This member and the other members ending in NET pass straight through to
        /// AutoCADInteropHelper and add no logging or error wrapping of their own.
        /// </summary>
        public void InitAutoCADNET()
        {
            AutoCADInteropHelper.InitAutoCADNET();
        }

        public CalroTec.IField CreateDrawingNET(string dwtName)
        {
            return AutoCADInteropHelper.CreateDrawingNET(dwtName);
        }

        public CalroTec.IFieldCollection GetOpenDocumentsNET()
        {
            return AutoCADInteropHelper.GetOpenDocumentsNET();
        }

        public void SendCommandNET(string command, Object pDisp)
        {
            AutoCADInteropHelper.SendCommandNET(command, pDisp);
        }


        public void CloseAllNET()
        {
            AutoCADInteropHelper.CloseAllNET();
        }

        public void CloseNET(Object pDisp)
        {
            AutoCADInteropHelper.CloseNET(pDisp);

        }

        public void QuitNET()
        {
            AutoCADInteropHelper.QuitNET();
        }

        public CalroTec.IField GetProcessHandleNET()
        {
            return AutoCADInteropHelper.GetProcessHandleNET();

        }

        public CalroTec.IField GetActiveDocumentNET()
        {
            return AutoCADInteropHelper.GetActiveDocumentNET();
        }
        /// <summary>
        /// Returns the value of a LISP symbol in an open document found by exact name. The result
        /// is null when either argument is null or the drawing is not open.
        /// </summary>
        public Object GetLispSymbole(string modelFullName, string name)
        {
            Object erg = null;
            WriteLogMessage(10, "--> method GetLispSymbole(string modelFullName, string name)", "inf");

            try
            {
                if (modelFullName != null && name != null)
                {
                    var acDoc = this.GetDocumentByName(modelFullName);
                    if (acDoc != null)
                    {
                        erg = acDoc.GetLispSymbol(name);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogMessage(10, ex.ToString(), "err");
                throw new Exception("Error in GetLispSymbole(string modelFullName, string name)", ex);
            }
            finally
            {
                WriteLogMessage(10, "<-- method GetLispSymbole(string modelFullName, string name)", "inf");
            }
            return erg;
        }
        /// <summary>
        /// Saves a document under modelFullName in the DWG version named by dwgVersion. Unlike most
        /// members it catches nothing, so exceptions reach the caller unwrapped.
        /// </summary>
        public void SaveAs2(Object pDisp, string modelFullName, string dwgVersion)
        {
            try
            {
                WriteLogMessage(10, "--> method SaveAs2(object pDisp, string modelFullName, string dwgVersion)", "inf");
                if (pDisp != null && !string.IsNullOrWhiteSpace(modelFullName))
                {
                    ApplicationServices.Document acDoc = pDisp as ApplicationServices.Document;
                    if (acDoc != null)
                    {
                        DwgVersion saveAsVersion;
                        // The text is parsed as a DwgVersion member name, case-sensitively, for
                        // example "AC1027". Text that does not parse falls back to the current
                        // version.
                        if (!Enum.TryParse(dwgVersion, out saveAsVersion))
                        {
                            saveAsVersion = DwgVersion.Current;
                        }

                        // The save keeps a backup (bBakAndRename true) and passes the document's
                        // security parameters through.
                        acDoc.Database.SaveAs(modelFullName, true, saveAsVersion, acDoc.Database.SecurityParameters);
                    }
                }
            }
            finally
            {
                WriteLogMessage(10, "<-- method SaveAs2(object pDisp, string modelFullName, string dwgVersion)", "inf");
            }
        }
    }
}
