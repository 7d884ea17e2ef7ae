using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.EnterpriseServices;

using XPlmAutoCADConnector;
using CalroTec;

using Autodesk.AutoCAD.ApplicationServices;
namespace SelroNex
{
    // Class meta-data (GUID, ProgID)
    [Guid("C464E55A-A60F-4f35-8EF8-0EFDA67A9D27")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class CAutoCADUtil : ServicedComponent, IAutoCADUtil
    {
        /// <summary>
        /// Coreconnect object (which depends on NoneCoreConnect)
        /// </summary>
        private readonly CAutoCADCoreConnect m_CoreConnect;
        /// <summary>
        /// Both connect objects are created together in the constructor and live as long as this
        /// COM component.
        /// </summary>
        private readonly CAutoCADNoneCoreConnect m_NoneCoreConnect;

        /// <summary>
        /// Init CoreConnect and NoneCoreConnect Objects
        /// </summary>
        public CAutoCADUtil()
        {
            // instnatiate core, instanitate none-core and set core to none-core
            this.m_CoreConnect = new CAutoCADCoreConnect();
            // The order matters: both objects must exist before they are linked to each other.
            this.m_NoneCoreConnect = new CAutoCADNoneCoreConnect();
            this.m_CoreConnect.NoneCoreConnect = this.m_NoneCoreConnect;
            // This completes the two-way link. Core methods can then reach Open and Close through
            // NoneCoreConnect.
            this.m_NoneCoreConnect.CoreConnect = this.m_CoreConnect;
        }


        /// <summary>
        /// Set ComConnector to the classes
        /// </summary>
        /// <param name="comConnector"></param>
        public void SetComConnector(ref IAutoCAD comConnector)
        {
            // Both objects get the same connector, so log messages from either side go to the same
            // place.
            this.m_NoneCoreConnect.SetComConnector(ref comConnector);
            this.m_CoreConnect.SetComConnector(ref comConnector);
        }

        /// <summary>
        /// Set Sleeptime for Traverse
        /// </summary>
        /// <param name="sleeptime"></param>
        public void SetTraverseSleepTime(int sleeptime) {
            // Only stored on the core object. It takes effect for later traversals.
            this.m_CoreConnect.TraverseSleep = sleeptime;
        }

        public IXPlmDocument getChildren()
        {
            return this.m_CoreConnect.getChildren();
        }

        /// <summary>
        /// The insert-interface, passed on to the Core Connect Object
        /// </summary>
        /// <param name="disp">active doc</param>
        /// <param name="modelPath"></param>
        /// <param name="zero"></param>
        public void Insert(Object disp, string modelPath, bool zero)
        {
            this.m_CoreConnect.Insert(disp, modelPath, zero);
        }

        /// <summary>
        ///  block attributes
        /// </summary>
        /// <param name="blockName"></param>
        /// <param name="allLayouts"></param>
        /// <param name="pAttributes"></param>
        public void SetBlockAttributesAllLayouts(string blockName, bool allLayouts, IFieldCollection pAttributes)
        {
            this.m_CoreConnect.SetBlockAttributesAllLayouts(blockName, allLayouts, pAttributes);
        }

        /// <summary>
        /// get list of templates
        /// </summary>
        /// <param name="deepscan"></param>
        /// <returns></returns>
        public IFieldCollection GetDrawingTemplates(bool deepscan)
        {
            return this.m_CoreConnect.GetDrawingTemplates(deepscan);
        }

        /// <summary>
        /// execute a macro
        /// </summary>
        /// <param name="filename"></param>
        /// <param name="macroname"></param>
        /// <param name="container"></param>
        /// <returns></returns>
        public Object ExecuteMacro(string filename, string macroname, Object container)
        {
            return this.m_CoreConnect.ExecuteMacro(filename, macroname, container);
        }

        /// <summary>
        /// open a document by given path
        /// </summary>
        /// <param name="modelPath"></param>
        /// <returns></returns>
        public Object Open(string modelPath)
        {
            // Open and Close go to the non-core object. Every other method in this class goes to
            // the core object.
            return this.m_NoneCoreConnect.Open(modelPath);
        }

        /// <summary>
        /// close a document, save if true
        /// </summary>
        /// <param name="pDisp"></param>
        /// <param name="bSaveChanges">Save when true</param>
        public void Close(Object pDisp, bool bSaveChanges)
        {
            // The same bool decides between save-in-place and discard. Saving to another path goes
            // through SaveAs instead.
            this.m_NoneCoreConnect.Close(pDisp, bSaveChanges);
        }

        /// <summary>
        /// Traverse the BOM of the given view
        /// </summary>
        /// <param name="viewName"></param>
        /// <param name="pOptions"></param>
        /// <returns></returns>
        public IXPlmDocument TraverseBOM(string viewName, IAutoCADTraverseOptions pOptions)
        {
            return this.m_CoreConnect.TraverseBOM(viewName, pOptions);
        }

        /// <summary>
        /// Produce IStructure from filename contents
        /// </summary>
        /// <param name="filename"></param>
        /// <param name="propertyFile"></param>
        /// <param name="corePath"></param>
        /// <returns></returns>
        public IStructure GetPropertiesCore(string filename, string propertyFile, string corePath)
        {
            return this.m_CoreConnect.GetPropertiesCore(filename, propertyFile, corePath);
        }

        /// <summary>
        /// Write the properties to a file
        /// </summary>
        /// <param name="propertyfile"></param>
        public void GetPropertiesToFile(string propertyfile)
        {
            this.m_CoreConnect.GetPropertiesToFile(propertyfile);
        }

        /// <summary>
        /// Getter for all BlockNames in a doc
        /// </summary>
        /// <returns></returns>
        public IFieldCollection GetBlockNames()
        {
            return this.m_CoreConnect.GetBlockNames();
        }

        /// <summary>
        /// Get the block-attributes of a block.
        /// </summary>
        /// <param name="blockName"></param>
        /// <returns></returns>
        public IFieldCollection GetBlockAttributes(string blockName)
        {
            return this.m_CoreConnect.GetBlockAttributes(blockName);
        }

        /// <summary>
        /// Allows to print / export to a viewable format
        /// </summary>
        /// <param name="pDisp"></param>
        /// <param name="format"></param>
        /// <param name="layoutName"></param>
        /// <param name="multipage"></param>
        /// <returns></returns>
        public IFieldCollection SaveAsViewFile(Object pDisp, string format, string layoutName, bool multipage)
        {
            return this.m_CoreConnect.SaveAsViewFile(pDisp, format, layoutName, multipage);
        }

        /// <summary>
        /// Print / export to a viewable format with device and medium
        /// </summary>
        /// <param name="viewabletype"></param>
        /// <param name="layoutName"></param>
        /// <param name="multipage"></param>
        /// <param name="device"></param>
        /// <param name="medium"></param>
        public void SaveAsViewFile2(string viewabletype, string layoutName, bool multipage, string device, string medium)
        {
            this.m_CoreConnect.SaveAsViewFile2(viewabletype, layoutName, multipage, device, medium);
        }

        public string GetFullName(Object pDocument)
        {
            return this.m_CoreConnect.GetFullName(pDocument);
        }

        public void SetVariable(string name, Object value)
        {
            this.m_CoreConnect.SetVariable(name, value);
        }

        public Object GetVariable(string name)
        {
            return this.m_CoreConnect.GetVariable(name);
        }

        public object GetActiveDocument()
        {
            return this.m_CoreConnect.GetActiveDocument();
        }

        public System.Int32 GetLayoutCount(Object pDisp)
        {
            return this.m_CoreConnect.GetLayoutCount(pDisp);
        }

        /// <summary>
        /// method to remove blocks from a document
        /// </summary>
        /// <param name="modelFullName"></param>
        /// <param name="blockNames"></param>
        /// <param name="onlyOnLayout"></param>
        /// <returns></returns>
        public bool DeleteBlocks(string modelFullName, IParameterList blockNames, string onlyOnLayout = null)
        {
            // Passes the optional onlyOnLayout value as is. The default value null is passed
            // through unchanged.
            return this.m_CoreConnect.DeleteBlocks(modelFullName, blockNames, onlyOnLayout);
        }

        /// <summary>
        /// replace a given attachment-reference with another
        /// </summary>
        /// <param name="modelFullName"></param>
        /// <param name="references"></param>
        public void ReplaceAttachmentReferences(string modelFullName, IFieldCollection references)
        {
            this.m_CoreConnect.ReplaceAttachmentReferences(modelFullName, references);
        }

        public IFieldCollection DetectBlocks2(string modelFullName, IParameterList blockNames)
        {
            return this.m_CoreConnect.DetectBlocks2(modelFullName, blockNames);
        }

        public IStructureCollection GetProperties(object pDisp)
        {
            return this.m_CoreConnect.GetProperties(pDisp);
        }

        public string GetCreationSystem()
        {
            return this.m_CoreConnect.GetCreationSystem();
        }

        public string GetActiveLayoutName(object pDisp)
        {
            return this.m_CoreConnect.GetActiveLayoutName(pDisp);
        }

        public void Regenerate(object vDocument)
        {
            this.m_CoreConnect.Regenerate(vDocument);
        }

        public object GetDocument(string modelFullName)
        {
            return this.m_CoreConnect.GetDocument(modelFullName);
        }

        public void SetProperties(object vDocument, IStructureCollection pProperties)
        {
            this.m_CoreConnect.SetProperties(vDocument, pProperties);
        }

        public void SetProperties2(object vDocument, string structureName, IFieldCollection pNew, IFieldCollection pOld)
        {
            this.m_CoreConnect.SetProperties2(vDocument, structureName, pNew, pOld);
        }

        public void SetProperties3(string modelFullName, IStructureCollection pProperties)
        {
            this.m_CoreConnect.SetProperties3(modelFullName, pProperties);
        }

        public void Save(object vDocument)
        {
            this.m_CoreConnect.Save(vDocument);
        }

        public void SaveAs(object vDocument, string modelFullName)
        {
            this.m_CoreConnect.SaveAs(vDocument, modelFullName);
        }

        /// <summary>
        /// SaveAs Call to Save with verionId, acadVersionType should 
        /// be in the format acR14_dwg (the keywords of CAutoCADCoreConnect.SaveAsVers)
        /// </summary>
        /// <param name="vDocument"></param>
        /// <param name="modelFullName"></param>
        /// <param name="acadVersionType"></param>
        public void SaveAsVers(object vDocument, string modelFullName, string acadVersionType)
        {
            this.m_CoreConnect.SaveAsVers(vDocument, modelFullName, acadVersionType);
        }

        public void ReplaceReferencedDocument(string modelFullName, IFieldCollection references)
        {
            this.m_CoreConnect.ReplaceReferencedDocument(modelFullName, references);
        }

        public string GetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice)
        {
            return this.m_CoreConnect.GetXDataFromLayout(modelFullName, layoutName, appName, indice);
        }

        public bool SetXDataFromLayout(string modelFullName, string layoutName, string appName, int indice, string newValue)
        {
            return this.m_CoreConnect.SetXDataFromLayout(modelFullName, layoutName, appName, indice, newValue);
        }

        public IXPlmDocumentCollection GetBlockAttributes3(string modelFullName, string blockName)
        {
            return this.m_CoreConnect.GetBlockAttributes3(modelFullName, blockName);
        }

        public IXPlmDocument CreateBasicDocumentAttachment(string modelFullName, string creationSystem, int level)
        {
            return this.m_CoreConnect.CreateBasicDocumentAttachment(modelFullName, creationSystem, level);
        }

        public IFieldCollection GetLayoutNames(string modelFullName)
        {
            return this.m_CoreConnect.GetLayoutNames(modelFullName);
        }

        public void SetBlockAttributes3(string modelFullName, string blockName, bool allLayouts, string layouts, IFieldCollection pAttributes)
        {
            this.m_CoreConnect.SetBlockAttributes3(modelFullName, blockName, allLayouts, layouts, pAttributes);
        }

        /// <summary>
        /// initialize AutoCAD, start if this has not been done
        /// </summary>
        public void InitAutoCADNET()
        {
            // These NET methods are all forwarded to the core object.
            this.m_CoreConnect.InitAutoCADNET();
        }

        /// <summary>
        /// creat drawing from template
        /// </summary>
        /// <param name="dwtName"></param>
        /// <returns></returns>
        public IField CreateDrawingNET(string dwtName)
        {
            return this.m_CoreConnect.CreateDrawingNET(dwtName);
        }


        /// <summary>
        /// get currently opened docs in An NetField
        /// </summary>
        /// <returns></returns>
        public IFieldCollection GetOpenDocumentsNET()
        {
            return this.m_CoreConnect.GetOpenDocumentsNET();
        }

        /// <summary>
        /// Send a command to the active doc
        /// </summary>
        /// <param name="command"></param>
        /// <param name="pDisp"></param>
        public void SendCommandNET(string command, object pDisp)
        {
            this.m_CoreConnect.SendCommandNET(command, pDisp);
        }

        /// <summary>
        /// Close all active docs
        /// </summary>
        public void CloseAllNET()
        {
            this.m_CoreConnect.CloseAllNET();
        }

        /// <summary>
        /// close a specific doc
        /// </summary>
        /// <param name="pDisp"></param>
        public void CloseNET(object pDisp)
        {
            // The document is closed without saving any changes.
            this.m_CoreConnect.CloseNET(pDisp);
        }

        /// <summary>
        /// End the Connector and AutoCAD Completely
        /// </summary>
        public void QuitNET()
        {
            // Ends the drawing application itself, not only this connector.
            this.m_CoreConnect.QuitNET();
        }

        /// <summary>
        /// Get process id of the running application
        /// </summary>
        /// <returns></returns>
        public IField GetProcessHandleNET()
        {
            return this.m_CoreConnect.GetProcessHandleNET();
        }

        /// <summary>
        /// Get active doc (as NetField)
        /// </summary>
        /// <returns></returns>
        public IField GetActiveDocumentNET()
        {
            return this.m_CoreConnect.GetActiveDocumentNET();
        }

        public void ReloadXrefsCurDrawing()
        {
            this.m_CoreConnect.ReloadXrefsCurDrawing();
        }

        public object GetLispSymbole(string modelFullName, string name)
        {
            return this.m_CoreConnect.GetLispSymbole(modelFullName, name);
        }

        public void SaveAs2(object pDisp, string modelFullName, string dwgVersion)
        {
            this.m_CoreConnect.SaveAs2(pDisp, modelFullName, dwgVersion);
        }
    }
}
