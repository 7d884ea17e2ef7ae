// Stand-in for the suite's Inventor add-in object XPlmInventorAddin.CXPlmAddin, which 010_PDMPInventorScriptengine
// reaches late-bound through XPlmInventorConnector.CInventor.GetAddInObject: the workspace browser's tree list view
// and property grids it fills, the documents the user selected in the tree list view, and the add-in's RunMacro2,
// which runs a script engine (created by its ProgId) inside the host's process.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using CalroTec;

namespace XPlmInventorAddin
{
    [ProgId("XPlmInventorAddin.CXPlmAddin")]
    public class CXPlmAddin
    {
        private IXPlmDocument tree;
        private readonly Dictionary<string, IXPlmDocument> grids = new Dictionary<string, IXPlmDocument>(StringComparer.OrdinalIgnoreCase);
        private readonly List<IXPlmDocument> selection = new List<IXPlmDocument>();
        private readonly Dictionary<string, object> engines = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        /// <summary>What the tree list view shows (its model trees are the children), or null when it is empty.</summary>
        public IXPlmDocument GetDataTreeListView(IXPlmDocument context) => tree;

        /// <summary>Shows the document's children as the tree list view's model trees; the selection is cleared.</summary>
        public void SetDataTreeListView(IXPlmDocument doc)
        {
            tree = doc?.Children != null && doc.Children.Count > 0 ? doc : null;
            selection.Clear();
        }

        /// <summary>Shows the document in the property grid of the workspace browser page named by its AddinContext's EdgeBar.</summary>
        public void SetDataPropertyGrid(IXPlmDocument doc) =>
            grids[doc?.ParameterList?.getStructure("AddinContext")?.FieldCollection.getItemByName2("EdgeBar") ?? ""] = doc;

        /// <summary>Shows the document of the model view in the property grid of the page edgeBar.</summary>
        public void SetDataPropertyGrid(object view, string edgeBar, IXPlmDocument doc) => grids[edgeBar ?? ""] = doc;

        /// <summary>What the property grid of a page shows, or null.</summary>
        public IXPlmDocument GetDataPropertyGrid(string edgeBar) => grids.TryGetValue(edgeBar ?? "", out var d) ? d : null;

        /// <summary>The user's click: selects the tree nodes whose ModelFullName or ModelName is given.</summary>
        public int SelectInTreeListView(params string[] names)
        {
            selection.Clear();
            if (tree == null) return 0;
            foreach (IXPlmDocument d in tree.Flat().Cast<IXPlmDocument>().Skip(1))
            {
                var fc = d.ParameterList?.FieldCollection;
                if (fc != null && names.Any(n => string.Equals(n, fc.getItemByName2("ModelFullName"), StringComparison.OrdinalIgnoreCase)
                                              || string.Equals(n, fc.getItemByName2("ModelName"), StringComparison.OrdinalIgnoreCase))
                    && !selection.Any(s => string.Equals(s.ParameterList.FieldCollection.getItemByName2("ModelFullName"), fc.getItemByName2("ModelFullName"), StringComparison.OrdinalIgnoreCase)))
                    selection.Add(d);
            }
            return selection.Count;
        }

        /// <summary>A document with the context's parameter list and the selected tree nodes as children.</summary>
        public IXPlmDocument GetSelectedDocuments(IXPlmDocument context)
        {
            var doc = new CXPlmDocument { ParameterList = context?.ParameterList ?? new CParameterList(), Children = new CXPlmDocumentCollection() };
            foreach (var d in selection) doc.Children.Add(d);
            return doc;
        }

        /// <summary>Runs the method of the script engine progId (one engine object per ProgId, kept by the add-in):
        /// RunMacro for parameter lists, RunMacro2 for documents.</summary>
        public void RunMacro2(string progId, string methodName, object pInput, object pOutput)
        {
            if (!engines.TryGetValue(progId, out object engine)) engines[progId] = engine = SolmeTro.ComRegistry.CreateObject(progId);
            string entry = pInput is IXPlmDocument || pOutput is IXPlmDocument ? "RunMacro2" : "RunMacro";
            engine.GetType().GetMethod(entry).Invoke(engine, new[] { methodName, pInput, pOutput });
        }
    }
}
