/*
 * Declares the COM-visible contract a client uses to drive AutoCAD drawings: opening, saving and
 * closing documents, reading and writing block attributes, properties, layout XData and Lisp
 * symbols, traversing a bill of materials, and a group of methods with a NET suffix. Documents
 * travel as untyped objects or as full model paths, and results come back as the field, structure
 * and document collection types from the imported namespaces.
 */
using System;
using System.Runtime.InteropServices;
using XPlmAutoCADConnector;
using CalroTec;

namespace SelroNex
{
    /// <summary>
    /// The GUID fixes this interface's identity for COM clients, so changing it breaks clients
    /// built or registered against it.
    /// </summary>
    [Guid("D619505C-B034-4372-B445-5F776BEA292F")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IAutoCADUtil
    {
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
        string GetFullName(object pDocument);
        void SetVariable(string name, object value);
        object GetVariable(string name);
        object Open(string modelPath);
        void Close(object pDisp, bool bSaveChanges);
        /// <summary>
        /// The connector is passed by reference, so the implementation can replace the caller's
        /// object as well as read it.
        /// </summary>
        void SetComConnector(ref IAutoCAD comConnector);
        void SetTraverseSleepTime(int sleeptime);
        object GetActiveDocument();
        int GetLayoutCount(object pDisp);
        /// <summary>
        /// Callers that omit onlyOnLayout pass null. This default is also exported to the type
        /// library as an optional parameter.
        /// </summary>
        bool DeleteBlocks(string modelFullName, IParameterList blockNames, string onlyOnLayout = null);
        void ReplaceAttachmentReferences(string modelFullName, IFieldCollection references);
        IFieldCollection DetectBlocks2(string modelFullName, IParameterList blockNames);
        IStructureCollection GetProperties(object pDisp);
        string GetCreationSystem();
        string GetActiveLayoutName(object pDisp);
        /// <summary>
        /// Parameters typed object are marshalled to COM as VARIANT, so late-bound callers can pass
        /// any document object without a typed interop reference.
        /// </summary>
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
}
