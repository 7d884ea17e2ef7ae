/*
 * Declares the two interfaces that split the connector's work. IAutoCADNoneCoreConnect holds only
 * opening and closing a drawing. IAutoCADCoreConnect holds everything else: BOM traversal, block
 * attributes, properties, saving, export and the NET-suffixed session calls. CAutoCADUtil creates
 * one implementation of each, links the two to each other and forwards each of its COM calls to
 * one of them. Methods take a document either as an object (pDisp, vDocument) or by its full file
 * name (modelFullName).
 */
using System;
using System.Runtime.InteropServices.ComTypes;
using System.EnterpriseServices;
using XPlmAutoCADConnector;
using CalroTec;

using Autodesk.AutoCAD.ApplicationServices;

namespace SelroNex
{
    /// <summary>
    /// Document arguments typed object take a value such as the one Open or GetDocument returns;
    /// the concrete type is checked by the implementation at run time, not by the compiler.
    /// </summary>
    public interface IAutoCADCoreConnect
    {
        IXPlmDocument getChildren();
        void Insert(Object disp, string modelPath , bool zero);
        void SetBlockAttributesAllLayouts(string blockName, bool allLayouts, IFieldCollection pAttributes);
        IFieldCollection GetDrawingTemplates(bool deepscan);
        Object ExecuteMacro(string filename, string macroname, Object container);

        IXPlmDocument TraverseBOM(string viewName, IAutoCADTraverseOptions pOptions);
        IStructure GetPropertiesCore(string filename, string propertyFile, string corePath);
        void GetPropertiesToFile(string propertyfile);
        IFieldCollection GetBlockNames();
        IFieldCollection GetBlockAttributes(string blockName);
        IFieldCollection SaveAsViewFile(Object pDisp, string format, string layoutName, bool multipage);
        void SaveAsViewFile2(string viewabletype, string layoutName, bool multipage, string device, string medium);
        string GetFullName(Object pDocument);
        void SetVariable(string name, Object value);
        Object GetVariable(string name);
        Object GetActiveDocument();
        System.Int32 GetLayoutCount(Object pDisp);
        /// <summary>
        /// Optional-parameter defaults bind at the call site, so a caller going through this
        /// interface gets null when it omits onlyOnLayout, whatever default the implementing class
        /// declares.
        /// </summary>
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
        /// <summary>
        /// These NET-suffixed members share their names and return types with the static
        /// AutoCADInteropHelper methods, which retry on COMException and, where they return a
        /// value, give null when no running application is found.
        /// </summary>
        void InitAutoCADNET();
        IField CreateDrawingNET(string dwtName);
        IFieldCollection GetOpenDocumentsNET();
        void SendCommandNET(string command, Object pDisp);
        void CloseAllNET();
        void QuitNET();
        IField GetProcessHandleNET();
        IField GetActiveDocumentNET();
        void ReloadXrefsCurDrawing();
        object GetLispSymbole(string modelFullName, string name);
        void SaveAs2(object pDisp, string modelFullName, string dwgVersion);
    }


    /// <summary>
    /// connects open and close
    /// </summary>
    public interface IAutoCADNoneCoreConnect
    {
        /// <summary>
        /// Returns the opened Document, or null when no file exists at modelPath.
        /// </summary>
        Object Open(String modelPath);
        /// <summary>
        /// pDisp should be the Document that Open returned; a value of another type, or null, comes
        /// back as a COMException.
        /// </summary>
        void Close(Object pDisp, bool bSaveChanges);

    }

}
