/*
 * Implements the in-memory data model of fields, field collections, structures, tables, parameter
 * lists and documents, each exposed through a COM coclass interface paired with a class that holds
 * the logic. Collections wrap a List in insertion order, index it from 1, and look names up
 * ignoring case, returning the first match. Their clone methods rebuild the containers and clone
 * each element. A parameter list holds one field collection, one structure collection and one
 * table collection. A document holds a parameter list and optional children, and Flat walks that
 * tree depth-first; text forms come from toString and XML forms from ParameterListXml.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace CalroTec
{
    // The creatable classes of the data model, in the interop naming the parts use:
    // the coclass interface CX (so that "new CX()" works) and the class CXClass that holds the logic.

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000001"), CoClass(typeof(CFieldClass))]
    public interface CField : IField { }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000002"), CoClass(typeof(CFieldCollectionClass))]
    public interface CFieldCollection : IFieldCollection { }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000003"), CoClass(typeof(CStructureClass))]
    public interface CStructure : IStructure { }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000004"), CoClass(typeof(CStructureCollectionClass))]
    public interface CStructureCollection : IStructureCollection { }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000005"), CoClass(typeof(CParameterListClass))]
    public interface CParameterList : IParameterList { }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000006"), CoClass(typeof(CTableClass))]
    public interface CTable : ITable { }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000007"), CoClass(typeof(CTableCollectionClass))]
    public interface CTableCollection : ITableCollection { }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000008"), CoClass(typeof(CFieldCollectionTableClass))]
    public interface CFieldCollectionTable : IFieldCollectionTable { }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000009"), CoClass(typeof(CXPlmDocumentClass))]
    public interface CXPlmDocument : IXPlmDocument { }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-00000000000A"), CoClass(typeof(CXPlmDocumentCollectionClass))]
    public interface CXPlmDocumentCollection : IXPlmDocumentCollection { }

    /// <summary>
    /// Unlike the other coclass interfaces, this one declares its members itself rather than
    /// deriving from an I-interface.
    /// </summary>
    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-00000000000B"), CoClass(typeof(CXPlmMultiMapDocumentCollectionClass))]
    public interface CXPlmMultiMapDocumentCollection
    {
        /// <summary>Adds a document under a key; one key may hold several documents.</summary>
        void Add(string key, IXPlmDocument pVal);
        /// <summary>The documents under the key, or null.</summary>
        CXPlmMultiMapDocumentCollection Find(string key);
        /// <summary>The first document, or null; starts the walk of GetNextElement.</summary>
        CXPlmDocument GetHeadElement();
        /// <summary>The next document of the walk, or null at its end.</summary>
        CXPlmDocument GetNextElement();
        /// <summary>Number of documents.</summary>
        int Count { get; }
    }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-00000000000C"), CoClass(typeof(CTraverseOptionsClass))]
    public interface CTraverseOptions : ITraverseOptions { }

    /// <summary>A named value.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CFieldClass : CField
    {
        public string Name { get; set; }
        public object Value { get; set; }
        public IFieldCollection Attributes { get; set; }

        /// <summary>
        /// Null becomes "" and the invariant culture fixes the format on every machine: 1.5 gives
        /// "1.5", and true gives "True".
        /// </summary>
        public string StringValue => Value == null ? "" : Convert.ToString(Value, System.Globalization.CultureInfo.InvariantCulture);

        /// <summary>
        /// Gives "Name=value", for example Name "Qty" with Value 3 gives "Qty=3"; a null Name
        /// concatenates as empty, giving "=3".
        /// </summary>
        public string toString() => Name + "=" + StringValue;

        public override string ToString() => toString();

        /// <summary>
        /// The Value reference is copied as it is, so a mutable object in Value is shared by both
        /// fields, while Attributes are cloned field by field.
        /// </summary>
        public IField clone() => new CFieldClass { Name = Name, Value = Value, Attributes = Attributes?.clone() };

        public string toXMLString() => ParameterListXml.Write(this);
    }

    /// <summary>Ordered fields; several may share a name, lookups take the first.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CFieldCollectionClass : CFieldCollection
    {
        /// <summary>
        /// Internal so that clone can fill the copy's list directly.
        /// </summary>
        internal readonly List<IField> items = new List<IField>();

        public IEnumerator GetEnumerator() => items.GetEnumerator();

        /// <summary>
        /// Skips null entries, ignores case and takes the first match: with "A"=1 then "a"=2
        /// stored, getItemByName("A") returns the field holding 1.
        /// </summary>
        public IField getItemByName(string Name) => items.FirstOrDefault(f => f != null && string.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase));

        /// <summary>
        /// Returns "" both when the field is absent and when its value is null, so callers cannot
        /// tell the two apart.
        /// </summary>
        public string getItemByName2(string Name) => getItemByName(Name)?.StringValue ?? "";

        public void AddField(string Name, object Value) => items.Add(new CFieldClass { Name = Name, Value = Value });

        public int Count => items.Count;

        public void Add(IField pVal) => items.Add(pVal);

        /// <summary>
        /// The index is 1-based: this[1] is the first field, and this[0] makes the List throw
        /// ArgumentOutOfRangeException.
        /// </summary>
        public IField this[int n] => items[n - 1];

        public string toString() => string.Join(Environment.NewLine, items.Select(f => f.toString()));

        public override string ToString() => toString();

        public void Update(IFieldCollection pData)
        {
            if (pData == null) return;
            // Takes a snapshot of pData first, so adding to items cannot disturb the enumeration
            // when pData is this same collection.
            foreach (IField f in pData.Cast<IField>().ToList()) Update2(f);
        }

        public void Update2(IField pData)
        {
            if (pData == null) return;
            // Merges by name: a field that exists gets only the new Value and keeps its own Name
            // casing and Attributes, for example own Qty=1 with incoming qty=5 gives Qty=5. An
            // unknown name is added as a clone, so later changes to pData do not reach this
            // collection.
            IField own = getItemByName(pData.Name);
            if (own == null) items.Add(pData.clone());
            else own.Value = pData.Value;
        }

        public void Add2(IFieldCollection pFieldCollection)
        {
            // Appends the same field objects without cloning or merging, so both collections share
            // them, and duplicate names are kept.
            foreach (IField f in pFieldCollection) items.Add(f);
        }

        /// <summary>
        /// Removes every field of that name, ignoring case, not just the first.
        /// </summary>
        public void RemoveByName(string Name) => items.RemoveAll(f => string.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase));

        public IFieldCollection clone()
        {
            var copy = new CFieldCollectionClass();
            // Each field is cloned, so the copy's fields and their attributes can change without
            // touching this collection.
            foreach (IField f in items) copy.items.Add(f.clone());
            return copy;
        }
    }

    /// <summary>A named group of fields.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CStructureClass : CStructure
    {
        public string Name { get; set; }
        /// <summary>
        /// Starts as an empty collection so that Add works on a new structure without setup.
        /// </summary>
        public IFieldCollection FieldCollection { get; set; } = new CFieldCollectionClass();

        public IField getFieldByName(string fieldName) => FieldCollection?.getItemByName(fieldName);

        public void Add(IField pVal) => FieldCollection.Add(pVal);

        public void Add2(IFieldCollection pFieldCollection)
        {
            // Shares the field objects of the source collection; nothing is cloned.
            foreach (IField f in pFieldCollection) FieldCollection.Add(f);
        }

        public IStructure clone() => new CStructureClass { Name = Name, FieldCollection = FieldCollection?.clone() };

        /// <summary>
        /// Produces a "[Name]" header line followed by the field lines, for example "[Head]" then
        /// "Qty=3".
        /// </summary>
        public override string ToString() => "[" + Name + "]" + Environment.NewLine + FieldCollection?.toString();
    }

    /// <summary>Ordered structures; lookups by name take the first.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CStructureCollectionClass : CStructureCollection
    {
        internal readonly List<IStructure> items = new List<IStructure>();

        public IEnumerator GetEnumerator() => items.GetEnumerator();

        public void Add(IStructure pVal) => items.Add(pVal);

        /// <summary>
        /// The first structure of that name wins, ignoring case.
        /// </summary>
        public IStructure getItemByName(string Name) => items.FirstOrDefault(s => string.Equals(s.Name, Name, StringComparison.OrdinalIgnoreCase));

        public int Count => items.Count;

        public IStructure this[int n] => items[n - 1];

        public void Add2(IStructureCollection pStructureCollection)
        {
            // Appends the same structure objects, so both collections share them.
            foreach (IStructure s in pStructureCollection) items.Add(s);
        }

        public string toString() => string.Join(Environment.NewLine, items.Select(s => s.ToString()));

        public override string ToString() => toString();

        public void RemoveByName(string Name) => items.RemoveAll(s => string.Equals(s.Name, Name, StringComparison.OrdinalIgnoreCase));

        public IStructureCollection clone()
        {
            var copy = new CStructureCollectionClass();
            // Each structure is cloned together with its field collection.
            foreach (IStructure s in items) copy.items.Add(s.clone());
            return copy;
        }
    }

    /// <summary>A named table of rows.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CTableClass : CTable
    {
        public string Name { get; set; }
        /// <summary>
        /// Starts with no rows; each row added later is its own field collection.
        /// </summary>
        public IFieldCollectionTable FieldCollectionTable { get; set; } = new CFieldCollectionTableClass();

        public void Add(IFieldCollection pVal) => FieldCollectionTable.Add(pVal);
    }

    /// <summary>Ordered tables.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CTableCollectionClass : CTableCollection
    {
        internal readonly List<ITable> items = new List<ITable>();

        public IEnumerator GetEnumerator() => items.GetEnumerator();

        /// <summary>
        /// The first table of that name wins, ignoring case.
        /// </summary>
        public ITable getItemByName(string Name) => items.FirstOrDefault(t => string.Equals(t.Name, Name, StringComparison.OrdinalIgnoreCase));

        public void Add(ITable pVal) => items.Add(pVal);

        public void Add2(ITableCollection pTableCollection)
        {
            foreach (ITable t in pTableCollection) items.Add(t);
        }

        public int Count => items.Count;

        /// <summary>
        /// 1-based like the other collections: this[1] is the first table.
        /// </summary>
        public ITable this[int n] => items[n - 1];
    }

    /// <summary>The rows of a table.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CFieldCollectionTableClass : CFieldCollectionTable
    {
        /// <summary>
        /// Rows are independent field collections and need not hold the same field names.
        /// </summary>
        internal readonly List<IFieldCollection> items = new List<IFieldCollection>();

        public IEnumerator GetEnumerator() => items.GetEnumerator();

        public void Add(IFieldCollection pVal) => items.Add(pVal);

        public IFieldCollectionTable clone()
        {
            var copy = new CFieldCollectionTableClass();
            foreach (IFieldCollection row in items) copy.items.Add(row.clone());
            return copy;
        }

        public void Update(IFieldCollectionTable pFieldCollectionTable)
        {
            // Appends the other table's row objects as they are, without cloning or matching by
            // name, unlike the name-based merge of CFieldCollectionClass.Update.
            foreach (IFieldCollection row in pFieldCollectionTable) items.Add(row);
        }

        public int Count => items.Count;

        public IFieldCollection this[int n] => items[n - 1];
    }

    /// <summary>Fields, structures and tables.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CParameterListClass : CParameterList
    {
        /// <summary>
        /// All three parts start empty, so reading and adding work on a new list without setup.
        /// </summary>
        public IFieldCollection FieldCollection { get; set; } = new CFieldCollectionClass();
        public IStructureCollection StructureCollection { get; set; } = new CStructureCollectionClass();
        public ITableCollection TableCollection { get; set; } = new CTableCollectionClass();

        public string toXMLString() => ParameterListXml.Write(this);

        public IField getFieldFromFieldCollection(string fieldName) => FieldCollection?.getItemByName(fieldName);

        /// <summary>
        /// Finds the structure first and then the field inside it; the result is null if either one
        /// is absent.
        /// </summary>
        public IField getFieldFromStructureCollection(string fieldName, string structureName) => getStructure(structureName)?.getFieldByName(fieldName);

        public ITable getTable(string Name) => TableCollection?.getItemByName(Name);

        public IStructure getStructure(string Name) => StructureCollection?.getItemByName(Name);

        /// <summary>
        /// The layout is the field lines, then the structure blocks, then for each table a
        /// "&lt;Name&gt;" line followed by one line per row with its fields joined by "; ", for
        /// example "&lt;Parts&gt;" then "Id=1; Qty=2".
        /// </summary>
        public string toString()
        {
            var sb = new StringBuilder();
            if (FieldCollection != null) sb.AppendLine(FieldCollection.toString());
            if (StructureCollection != null) sb.AppendLine(StructureCollection.toString());
            if (TableCollection != null)
                foreach (ITable t in TableCollection)
                {
                    sb.AppendLine("<" + t.Name + ">");
                    foreach (IFieldCollection row in t.FieldCollectionTable) sb.AppendLine(string.Join("; ", row.Cast<IField>().Select(f => f.toString())));
                }
            return sb.ToString();
        }

        public override string ToString() => toString();

        public IParameterList clone()
        {
            // Tables have no clone of their own, so each one is rebuilt as a new CTableClass with
            // cloned rows and added to the copy's empty table collection from the initializer. A
            // source whose TableCollection is null still yields a copy with an empty one.
            var copy = new CParameterListClass { FieldCollection = FieldCollection?.clone(), StructureCollection = StructureCollection?.clone() };
            if (TableCollection != null)
                foreach (ITable t in TableCollection) copy.TableCollection.Add(new CTableClass { Name = t.Name, FieldCollectionTable = t.FieldCollectionTable?.clone() });
            return copy;
        }
    }

    /// <summary>A document: its parameter list, children and parent.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CXPlmDocumentClass : CXPlmDocument
    {
        /// <summary>
        /// Starts as an empty parameter list.
        /// </summary>
        public IParameterList ParameterList { get; set; } = new CParameterListClass();
        /// <summary>Null until children are set, as callers test.</summary>
        public IXPlmDocumentCollection Children { get; set; }
        /// <summary>
        /// Nothing in this class sets or reads Father; Flat follows Children only.
        /// </summary>
        public IXPlmDocument Father { get; set; }

        /// <summary>
        /// Visits depth-first in pre-order, a document before its children: A with children B
        /// (which has child D) and C gives A, B, D, C. The collection holds the documents
        /// themselves, not copies.
        /// </summary>
        public IXPlmDocumentCollection Flat()
        {
            var all = new CXPlmDocumentCollectionClass();
            AddFlat(this, all);
            return all;
        }

        private static void AddFlat(IXPlmDocument doc, CXPlmDocumentCollectionClass all)
        {
            all.Add(doc);
            // A document whose Children is null counts as a leaf.
            if (doc.Children != null)
                foreach (IXPlmDocument child in doc.Children) AddFlat(child, all);
        }

        /// <summary>
        /// Delegates to the parameter list and gives null when there is none.
        /// </summary>
        public override string ToString() => ParameterList?.toString();
    }

    /// <summary>Ordered documents.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CXPlmDocumentCollectionClass : CXPlmDocumentCollection
    {
        internal readonly List<IXPlmDocument> items = new List<IXPlmDocument>();

        public IEnumerator GetEnumerator() => items.GetEnumerator();

        public void Add(IXPlmDocument pVal) => items.Add(pVal);

        public IXPlmDocument Remove(int n)
        {
            // The index is 1-based: Remove(1) takes the first document, and the ones after it
            // shift down by one.
            IXPlmDocument doc = items[n - 1];
            items.RemoveAt(n - 1);
            return doc;
        }

        public int Count => items.Count;

        public IXPlmDocument this[int n] => items[n - 1];
    }

    /// <summary>Documents by key, several under one key, walked with GetHeadElement and GetNextElement.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CXPlmMultiMapDocumentCollectionClass : CXPlmMultiMapDocumentCollection
    {
        /// <summary>
        /// Pairs are kept in insertion order, and one key may appear in several pairs.
        /// </summary>
        private readonly List<KeyValuePair<string, IXPlmDocument>> items = new List<KeyValuePair<string, IXPlmDocument>>();
        /// <summary>
        /// The index of the element GetNextElement returns next. It is shared by every walk on this
        /// instance, so interleaved walks move the same position.
        /// </summary>
        private int cursor;

        public void Add(string key, IXPlmDocument pVal) => items.Add(new KeyValuePair<string, IXPlmDocument>(key, pVal));

        public CXPlmMultiMapDocumentCollection Find(string key)
        {
            var found = new CXPlmMultiMapDocumentCollectionClass();
            // Matching ignores case, and the matching pairs go into a new instance with its own
            // cursor starting at 0. The result is null rather than empty when no key matches.
            foreach (var item in items.Where(i => string.Equals(i.Key, key, StringComparison.OrdinalIgnoreCase))) found.items.Add(item);
            return found.items.Count == 0 ? null : found;
        }

        public CXPlmDocument GetHeadElement()
        {
            // Resetting to 0 lets a new walk start from the first element at any time.
            cursor = 0;
            return GetNextElement();
        }

        /// <summary>
        /// The cursor advances only when an element is returned, so past the end every call gives
        /// null. A document added after that becomes reachable on the next call.
        /// </summary>
        public CXPlmDocument GetNextElement() => cursor < items.Count ? (CXPlmDocument)items[cursor++].Value : null;

        public int Count => items.Count;
    }

    /// <summary>Options of a model traversal.</summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class CTraverseOptionsClass : CTraverseOptions
    {
        /// <summary>
        /// A new options object starts with an empty filter and Level 0, and both Components and
        /// Properties are true.
        /// </summary>
        public IFieldCollection Filter { get; set; } = new CFieldCollectionClass();
        public int Level { get; set; }
        public bool Components { get; set; } = true;
        public bool Properties { get; set; } = true;
    }
}
