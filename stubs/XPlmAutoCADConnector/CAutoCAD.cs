// Stand-in for the suite's AutoCAD connector (XPlmAutoCADConnector; 005 and 013 call it FenraTraAutoCADConnector):
// CAutoCAD hands every call that 013's SelroNex.CAutoCADUtil implements to that class (created by its ProgId,
// after SetComConnector) and does the rest itself on the AutoCAD stand-in: documents as IXPlmDocuments, the
// model tree, selection, replacing references, reloading, logging and the callbacks 013 makes.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using CalroTec;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace XPlmAutoCADConnector
{
    /// <summary>Options of the model and BOM traversal.</summary>
    public interface IAutoCADTraverseOptions : ITraverseOptions
    {
        string BOMType { get; set; }
        string SearchString { get; set; }
        string SearchFunction { get; set; }
        int DefinitionRow { get; set; }
        string PartnameColumn { get; set; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None), ProgId("XPlmAutoCADConnector.CAutoCADTraverseOptions")]
    public class CAutoCADTraverseOptions : IAutoCADTraverseOptions
    {
        public IFieldCollection Filter { get; set; }
        public int Level { get; set; }
        public bool Components { get; set; } = true;
        public bool Properties { get; set; } = true;
        public string BOMType { get; set; } = "";
        public string SearchString { get; set; } = "";
        public string SearchFunction { get; set; } = "equal";
        public int DefinitionRow { get; set; } = -1;
        public string PartnameColumn { get; set; } = "";
    }

    public interface IAutoCAD
    {
        // ---- the connector's own
        void WriteLogMessage(int loglevel, string message, string logType);
        IXPlmDocument CreateDocument(object pDisp, int level);
        IXPlmDocument GetActiveDocument2();
        IXPlmDocument CreateBOMDocument(string name, int level);
        string GetDefaultSaveName();
        void GetCollaborationData(IStructureCollection pStructures, IXPlmDocument pDocument);
        IXPlmDocumentCollection GetSelectedModels();
        IFieldCollection GetOpenDocuments();
        IXPlmDocument TraverseModel(object pDisp, IAutoCADTraverseOptions pOptions);
        void Replace(object pOccurrence = null, string modelFullName = null, bool keep = false);
        void ReloadDocumentsFromDisk();
        bool IsReadOnly(object pDisp);
        void Quit();
        void SetActiveDocument(object pDisp);

        // ---- handed to SelroNex.CAutoCADUtil
        IXPlmDocument getChildren();
        void Insert(object disp, string modelPath, bool zero);
        void SetBlockAttributesAllLayouts(string blockName, bool allLayouts, IFieldCollection pAttributes);
        IFieldCollection GetDrawingTemplates(bool deepscan);
        object ExecuteMacro(string filename, string macroname, object container);
        IXPlmDocument TraverseBOM(string viewName, IAutoCADTraverseOptions pOptions);
        IStructure GetPropertiesCore(string filename, string propertyFile, string corePath);
        void GetPropertiesToFile(string propertyfile);
        IFieldCollection GetBlockNames();
        IFieldCollection GetBlockAttributes(string blockName);
        IFieldCollection SaveAsViewFile(object pDisp, string format, string layoutName, bool multipage);
        void SaveAsViewFile2(string viewabletype, string layoutName, bool multipage, string device, string medium);
        string GetFullName(object pDocument);
        void SetVariable(string name, object value);
        object GetVariable(string name);
        object Open(string modelPath);
        void Close(object pDisp, bool bSaveChanges);
        void SetTraverseSleepTime(int sleeptime);
        object GetActiveDocument();
        int GetLayoutCount(object pDisp);
        bool DeleteBlocks(string modelFullName, IParameterList blockNames, string onlyOnLayout = null);
        void ReplaceAttachmentReferences(string modelFullName, IFieldCollection references);
        IFieldCollection DetectBlocks2(string modelFullName, IParameterList blockNames);
        IStructureCollection GetProperties(object pDisp);
        string GetCreationSystem();
        string GetActiveLayoutName(object pDisp);
        void Regenerate(object vDocument);
        object GetDocument(string modelFullName);
        void SetProperties(object vDocument, IStructureCollection pProperties);
        void SetProperties2(object vDocument, string structureName, IFieldCollection pNew, IFieldCollection pOld);
        void SetProperties3(string modelFullName, IStructureCollection pProperties);
        void Save(object vDocument);
        void SaveAs(object vDocument, string modelFullName);
        void SaveAsVers(object vDocument, string modelFullName, string acadVersionType);
        void ReplaceReferencedDocument(string modelFullName, IFieldCollection references);
        string GetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice);
        bool SetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice, string newValue);
        IXPlmDocumentCollection GetBlockAttributes3(string modelFullName, string blockName);
        IXPlmDocument CreateBasicDocumentAttachment(string modelFullName, string creationSystem, int level);
        IFieldCollection GetLayoutNames(string modelFullName);
        void SetBlockAttributes3(string modelFullName, string blockName, bool allLayouts, string layouts, IFieldCollection pAttributes);
        void InitAutoCADNET();
        IField CreateDrawingNET(string dwtName);
        IFieldCollection GetOpenDocumentsNET();
        void SendCommandNET(string command, object pDisp);
        void CloseAllNET();
        void CloseNET(object pDisp);
        void QuitNET();
        IField GetProcessHandleNET();
        IField GetActiveDocumentNET();
        void ReloadXrefsCurDrawing();
        object GetLispSymbole(string modelFullName, string name);
        void SaveAs2(object pDisp, string modelFullName, string dwgVersion);
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None), ProgId("XPlmAutoCADConnector.CAutoCAD")]
    public class CAutoCAD : IAutoCAD
    {
        private dynamic util;
        private readonly List<KeyValuePair<object, string>> replacements = new List<KeyValuePair<object, string>>();

        /// <summary>The log messages written through this connector (level, type, text).</summary>
        public List<string> LogMessages { get; } = new List<string>();

        public CAutoCAD()
        {
            util = SolmeTro.ComRegistry.CreateObject("SelroNex.CAutoCADUtil");
            IAutoCAD me = this;
            util.SetComConnector(ref me);
        }

        private dynamic Util => util ?? throw new InvalidOperationException("The AutoCAD connector was released (Quit).");
        private static DocumentCollection Docs => AcApp.DocumentManager;

        // ---- the connector's own
        public void WriteLogMessage(int loglevel, string message, string logType)
        {
            string line = loglevel + " " + logType + " " + message;
            LogMessages.Add(line);
            Trace.WriteLine(line, "XPlmAutoCADConnector");
        }

        /// <summary>The document as the suite's document: 013's basic document data, ModelDispatch and its summary properties.</summary>
        public IXPlmDocument CreateDocument(object pDisp, int level)
        {
            var doc = pDisp as Document;
            if (doc == null) return null;
            IXPlmDocument x;
            if (doc.IsNamedDrawing) x = Util.CreateBasicDocumentAttachment(doc.Name, Util.GetCreationSystem(), level);
            else
            {
                x = new CXPlmDocumentClass { ParameterList = new CParameterListClass() };
                x.ParameterList.FieldCollection.AddField("ModelFullName", "");
                x.ParameterList.FieldCollection.AddField("ModelName", "");
                x.ParameterList.FieldCollection.AddField("ModelLevel", level);
                x.ParameterList.FieldCollection.AddField("ModelSaved", "0");
            }
            x.ParameterList.FieldCollection.AddField("ModelDispatch", doc);
            x.ParameterList.FieldCollection.AddField("ModelReadOnly", IsReadOnly(doc) ? "1" : "0");
            IStructureCollection props = Util.GetProperties(doc);
            if (props != null) x.ParameterList.StructureCollection.Add2(props);
            if (x.Children == null) x.Children = new CXPlmDocumentCollectionClass();
            return x;
        }

        public IXPlmDocument GetActiveDocument2() => Docs.MdiActiveDocument == null ? null : CreateDocument(Docs.MdiActiveDocument, 1);

        public IXPlmDocument CreateBOMDocument(string name, int level)
        {
            IXPlmDocument x = new CXPlmDocumentClass { ParameterList = new CParameterListClass(), Children = new CXPlmDocumentCollectionClass() };
            x.ParameterList.FieldCollection.AddField("ModelName", name);
            x.ParameterList.FieldCollection.AddField("ModelType", "BOM");
            x.ParameterList.FieldCollection.AddField("ModelLevel", level);
            return x;
        }

        /// <summary>DrawingN.dwg, the first such name free in the folder of DWGPREFIX.</summary>
        public string GetDefaultSaveName()
        {
            string dir = Convert.ToString(AcApp.GetSystemVariable("DWGPREFIX"));
            for (int n = 1; ; n++)
            {
                string name = Path.Combine(dir, "Drawing" + n + ".dwg");
                if (!File.Exists(name) && !Docs.Cast<Document>().Any(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))) return name;
            }
        }

        /// <summary>Adds the structure XPlmCollaboration with the document's full name, name and file stamp.</summary>
        public void GetCollaborationData(IStructureCollection pStructures, IXPlmDocument pDocument)
        {
            IStructure s = new CStructureClass { Name = "XPlmCollaboration" };
            foreach (string f in new[] { "ModelFullName", "ModelName", "ModelStamp" })
                s.FieldCollection.AddField(f, pDocument.ParameterList.FieldCollection.getItemByName2(f) ?? "");
            pStructures.Add(s);
        }

        public IXPlmDocumentCollection GetSelectedModels()
        {
            if (Docs.MdiActiveDocument == null) return null;
            IXPlmDocumentCollection c = new CXPlmDocumentCollectionClass();
            c.Add(CreateDocument(Docs.MdiActiveDocument, 1));
            return c;
        }

        public IFieldCollection GetOpenDocuments()
        {
            IFieldCollection c = new CFieldCollectionClass();
            foreach (Document d in Docs) c.AddField("ModelFullName", d.Name);
            return c;
        }

        /// <summary>The drawing and, when components are asked for, its xrefs and attachments down to Level (0: all).</summary>
        public IXPlmDocument TraverseModel(object pDisp, IAutoCADTraverseOptions pOptions)
        {
            var doc = pDisp as Document ?? Docs.MdiActiveDocument;
            if (doc == null) return null;
            Document before = Docs.MdiActiveDocument;
            Docs.MdiActiveDocument = doc;
            try
            {
                IXPlmDocument head = CreateDocument(doc, 0);
                if (pOptions == null || pOptions.Components) AddChildren(head, (IXPlmDocument)Util.getChildren(), 1, pOptions?.Level ?? 0);
                return head;
            }
            finally { Docs.MdiActiveDocument = before; }
        }

        private void AddChildren(IXPlmDocument target, IXPlmDocument source, int level, int maxLevel)
        {
            if (source.Children == null || (maxLevel > 0 && level > maxLevel)) return;
            foreach (IXPlmDocument child in source.Children)
            {
                IXPlmDocument c = child;
                string xref = child.ParameterList.FieldCollection.getItemByName2("XRefFullName");
                if (!string.IsNullOrEmpty(xref))
                {
                    c = Util.CreateBasicDocumentAttachment(xref, Util.GetCreationSystem(), level);
                    c.ParameterList.StructureCollection.Add2(child.ParameterList.StructureCollection);
                    IField node = child.ParameterList.FieldCollection.getItemByName("XRefGraphNode");
                    if (node != null) c.ParameterList.FieldCollection.AddField("ModelOccurrenceDispatch", node.Value);
                    c.Children = new CXPlmDocumentCollectionClass();
                    AddChildren(c, child, level + 1, maxLevel);
                }
                c.Father = (CXPlmDocument)target;
                target.Children.Add(c);
            }
        }

        /// <summary>With arguments: notes that the xref (its graph node) is to point at the new file; without: does the noted changes and reloads those xrefs.</summary>
        public void Replace(object pOccurrence = null, string modelFullName = null, bool keep = false)
        {
            if (pOccurrence != null) { replacements.Add(new KeyValuePair<object, string>(pOccurrence, modelFullName)); return; }
            foreach (var r in replacements)
            {
                if (!(r.Key is XrefGraphNode node) || node.BlockTableRecordId.IsNull) continue;
                var btr = (BlockTableRecord)node.BlockTableRecordId.GetObject(OpenMode.ForWrite);
                btr.PathName = r.Value;
                btr.Database.ReloadXrefs(new ObjectIdCollection(new[] { btr.ObjectId }));
            }
            replacements.Clear();
        }

        /// <summary>Closes every saved drawing without saving and opens it again from its file; the active one stays active.</summary>
        public void ReloadDocumentsFromDisk()
        {
            string active = Docs.MdiActiveDocument?.Name;
            foreach (Document d in Docs.Cast<Document>().Where(d => d.IsNamedDrawing).ToList())
            {
                string name = d.Name;
                d.CloseAndDiscard();
                Docs.Open(name, false);
            }
            Document a = Docs.Cast<Document>().FirstOrDefault(d => d.Name == active);
            if (a != null) Docs.MdiActiveDocument = a;
        }

        public bool IsReadOnly(object pDisp) =>
            pDisp is Document d && (d.IsReadOnly || (d.IsNamedDrawing && File.Exists(d.Name) && (File.GetAttributes(d.Name) & FileAttributes.ReadOnly) != 0));

        /// <summary>Releases 013's object; AutoCAD keeps running.</summary>
        public void Quit() => util = null;

        public void SetActiveDocument(object pDisp) { if (pDisp is Document d) Docs.MdiActiveDocument = d; }

        // ---- handed to SelroNex.CAutoCADUtil
        public IXPlmDocument getChildren() => Util.getChildren();
        public void Insert(object disp, string modelPath, bool zero) => Util.Insert(disp, modelPath, zero);
        public void SetBlockAttributesAllLayouts(string blockName, bool allLayouts, IFieldCollection pAttributes) => Util.SetBlockAttributesAllLayouts(blockName, allLayouts, pAttributes);
        public IFieldCollection GetDrawingTemplates(bool deepscan) => Util.GetDrawingTemplates(deepscan);
        public object ExecuteMacro(string filename, string macroname, object container) => Util.ExecuteMacro(filename, macroname, container);
        public IXPlmDocument TraverseBOM(string viewName, IAutoCADTraverseOptions pOptions) => Util.TraverseBOM(viewName, pOptions);
        public IStructure GetPropertiesCore(string filename, string propertyFile, string corePath) => Util.GetPropertiesCore(filename, propertyFile, corePath);
        public void GetPropertiesToFile(string propertyfile) => Util.GetPropertiesToFile(propertyfile);
        public IFieldCollection GetBlockNames() => Util.GetBlockNames();
        public IFieldCollection GetBlockAttributes(string blockName) => Util.GetBlockAttributes(blockName);
        public IFieldCollection SaveAsViewFile(object pDisp, string format, string layoutName, bool multipage) => Util.SaveAsViewFile(pDisp, format, layoutName, multipage);
        public void SaveAsViewFile2(string viewabletype, string layoutName, bool multipage, string device, string medium) => Util.SaveAsViewFile2(viewabletype, layoutName, multipage, device, medium);
        public string GetFullName(object pDocument) => Util.GetFullName(pDocument);
        public void SetVariable(string name, object value) => Util.SetVariable(name, value);
        public object GetVariable(string name) => Util.GetVariable(name);
        public object Open(string modelPath) => Util.Open(modelPath);
        public void Close(object pDisp, bool bSaveChanges) => Util.Close(pDisp, bSaveChanges);
        public void SetTraverseSleepTime(int sleeptime) => Util.SetTraverseSleepTime(sleeptime);
        public object GetActiveDocument() => Util.GetActiveDocument();
        public int GetLayoutCount(object pDisp) => Util.GetLayoutCount(pDisp);
        public bool DeleteBlocks(string modelFullName, IParameterList blockNames, string onlyOnLayout = null) => Util.DeleteBlocks(modelFullName, blockNames, onlyOnLayout);
        public void ReplaceAttachmentReferences(string modelFullName, IFieldCollection references) => Util.ReplaceAttachmentReferences(modelFullName, references);
        public IFieldCollection DetectBlocks2(string modelFullName, IParameterList blockNames) => Util.DetectBlocks2(modelFullName, blockNames);
        public IStructureCollection GetProperties(object pDisp) => Util.GetProperties(pDisp);
        public string GetCreationSystem() => Util.GetCreationSystem();
        public string GetActiveLayoutName(object pDisp) => Util.GetActiveLayoutName(pDisp);
        public void Regenerate(object vDocument) => Util.Regenerate(vDocument);
        public object GetDocument(string modelFullName) => Util.GetDocument(modelFullName);
        public void SetProperties(object vDocument, IStructureCollection pProperties) => Util.SetProperties(vDocument, pProperties);
        public void SetProperties2(object vDocument, string structureName, IFieldCollection pNew, IFieldCollection pOld) => Util.SetProperties2(vDocument, structureName, pNew, pOld);
        public void SetProperties3(string modelFullName, IStructureCollection pProperties) => Util.SetProperties3(modelFullName, pProperties);
        public void Save(object vDocument) => Util.Save(vDocument);
        public void SaveAs(object vDocument, string modelFullName) => Util.SaveAs(vDocument, modelFullName);
        public void SaveAsVers(object vDocument, string modelFullName, string acadVersionType) => Util.SaveAsVers(vDocument, modelFullName, acadVersionType);
        public void ReplaceReferencedDocument(string modelFullName, IFieldCollection references) => Util.ReplaceReferencedDocument(modelFullName, references);
        public string GetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice) => Util.GetXDataFromLayout(modelFullName, layoutName, appName, indice);
        public bool SetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice, string newValue) => Util.SetXDataFromLayout(modelFullName, layoutName, appName, indice, newValue);
        public IXPlmDocumentCollection GetBlockAttributes3(string modelFullName, string blockName) => Util.GetBlockAttributes3(modelFullName, blockName);
        public IXPlmDocument CreateBasicDocumentAttachment(string modelFullName, string creationSystem, int level) => Util.CreateBasicDocumentAttachment(modelFullName, creationSystem, level);
        public IFieldCollection GetLayoutNames(string modelFullName) => Util.GetLayoutNames(modelFullName);
        public void SetBlockAttributes3(string modelFullName, string blockName, bool allLayouts, string layouts, IFieldCollection pAttributes) => Util.SetBlockAttributes3(modelFullName, blockName, allLayouts, layouts, pAttributes);
        public void InitAutoCADNET() => Util.InitAutoCADNET();
        public IField CreateDrawingNET(string dwtName) => Util.CreateDrawingNET(dwtName);
        public IFieldCollection GetOpenDocumentsNET() => Util.GetOpenDocumentsNET();
        public void SendCommandNET(string command, object pDisp) => Util.SendCommandNET(command, pDisp);
        public void CloseAllNET() => Util.CloseAllNET();
        public void CloseNET(object pDisp) => Util.CloseNET(pDisp);
        public void QuitNET() => Util.QuitNET();
        public IField GetProcessHandleNET() => Util.GetProcessHandleNET();
        public IField GetActiveDocumentNET() => Util.GetActiveDocumentNET();
        public void ReloadXrefsCurDrawing() => Util.ReloadXrefsCurDrawing();
        public object GetLispSymbole(string modelFullName, string name) => Util.GetLispSymbole(modelFullName, name);
        public void SaveAs2(object pDisp, string modelFullName, string dwgVersion) => Util.SaveAs2(pDisp, modelFullName, dwgVersion);
    }
}
