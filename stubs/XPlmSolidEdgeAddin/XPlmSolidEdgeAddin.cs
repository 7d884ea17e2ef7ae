// Stand-in for the suite's Solid Edge add-in object XPlmSolidEdgeAddin.XPlmAddIn (its automation object), which
// 018_PDMPSolidEdgeScriptengine reaches late-bound through CSolidEdge.GetAddInObject(...).Object: the Edge bar pages'
// property grids and tree list views it fills, and the documents the user selected in a tree list view.
using System;
using System.Collections.Generic;
using System.Linq;
using CalroTec;

namespace XPlmSolidEdgeAddin
{
    public class XPlmAddIn
    {
        private readonly Dictionary<string, IXPlmDocument> grids = new Dictionary<string, IXPlmDocument>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, IXPlmDocument> trees = new Dictionary<string, IXPlmDocument>(StringComparer.OrdinalIgnoreCase);
        private readonly List<IXPlmDocument> selection = new List<IXPlmDocument>();

        /// <summary>Shows the document's data in the property grid of an Edge bar page.</summary>
        public void SetDataPropertyGrid(object view, object pageId, IXPlmDocument doc) => grids[Convert.ToString(pageId)] = doc;

        /// <summary>Shows the document tree in the tree list view of an Edge bar page; the selection is cleared.</summary>
        public void SetDataTreeListView(object view, object pageId, IXPlmDocument doc)
        {
            trees[Convert.ToString(pageId)] = doc;
            selection.Clear();
        }

        /// <summary>What a page's property grid shows, or null.</summary>
        public IXPlmDocument GetDataPropertyGrid(string pageId) => grids.TryGetValue(pageId, out var d) ? d : null;

        /// <summary>What a page's tree list view shows, or null.</summary>
        public IXPlmDocument GetDataTreeListView(string pageId) => trees.TryGetValue(pageId, out var d) ? d : null;

        /// <summary>The user's click: selects the nodes of a page's tree whose ModelFullName or ModelName is given.</summary>
        public int SelectInTreeListView(string pageId, params string[] names)
        {
            selection.Clear();
            var tree = GetDataTreeListView(pageId);
            if (tree == null) return 0;
            foreach (IXPlmDocument d in tree.Flat())
            {
                var fc = d.ParameterList?.FieldCollection;
                if (fc != null && names.Any(n => string.Equals(n, fc.getItemByName2("ModelFullName"), StringComparison.OrdinalIgnoreCase)
                                              || string.Equals(n, fc.getItemByName2("ModelName"), StringComparison.OrdinalIgnoreCase)))
                    selection.Add(d);
            }
            return selection.Count;
        }

        /// <summary>The selected documents as children of doc (a new document when doc is null).</summary>
        public IXPlmDocument GetSelectedDocuments(IXPlmDocument doc)
        {
            doc = doc ?? new CXPlmDocument();
            doc.Children = new CXPlmDocumentCollection();
            foreach (var d in selection) doc.Children.Add(d);
            return doc;
        }
    }
}
