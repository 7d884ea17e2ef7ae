using System.Collections;
using System.Runtime.InteropServices;

namespace CalroTec
{
    /// <summary>
    /// A named table: rows of field collections.
    /// </summary>
    [Guid("F87E44E3-CE9F-42CC-AB81-D94085FA8897")]
    public interface ITable
    {
        /// <summary>Name of the table.</summary>
        string Name { get; set; }

        /// <summary>The rows of the table.</summary>
        IFieldCollectionTable FieldCollectionTable { get; set; }

        /// <summary>Adds a row.</summary>
        void Add(IFieldCollection pVal);
    }

    /// <summary>
    /// Collection of tables.
    /// </summary>
    [Guid("93BA8CB5-1FA1-476C-9D81-F35D3036B7F1")]
    public interface ITableCollection : IEnumerable
    {
        /// <summary>Get table by name, or null.</summary>
        ITable getItemByName(string Name);

        /// <summary>Adds a table.</summary>
        void Add(ITable pVal);

        /// <summary>Adds every table of another collection.</summary>
        void Add2(ITableCollection pTableCollection);

        /// <summary>Number of tables.</summary>
        int Count { get; }

        /// <summary>The table at the 1-based index n.</summary>
        ITable this[int n] { get; }
    }

    /// <summary>
    /// The rows of a table, each a field collection.
    /// </summary>
    [Guid("C76AB5D7-C2F7-4B5B-B324-A741FB94B318")]
    public interface IFieldCollectionTable : IEnumerable
    {
        /// <summary>Adds a row.</summary>
        void Add(IFieldCollection pVal);

        /// <summary>Deep copy of the rows.</summary>
        IFieldCollectionTable clone();

        /// <summary>Adds every row of another table.</summary>
        void Update(IFieldCollectionTable pFieldCollectionTable);

        /// <summary>Number of rows.</summary>
        int Count { get; }

        /// <summary>The row at the 1-based index n.</summary>
        IFieldCollection this[int n] { get; }
    }

    /// <summary>
    /// Collection of documents.
    /// </summary>
    [Guid("CAC15620-161D-4DCE-AB64-D688350384DC")]
    public interface IXPlmDocumentCollection : IEnumerable
    {
        /// <summary>Adds a document.</summary>
        void Add(IXPlmDocument pVal);

        /// <summary>Removes the document at the 1-based index n and returns it.</summary>
        IXPlmDocument Remove(int n);

        /// <summary>Number of documents.</summary>
        int Count { get; }

        /// <summary>The document at the 1-based index n.</summary>
        IXPlmDocument this[int n] { get; }
    }

    /// <summary>
    /// Options of a CAD connector's model traversal.
    /// </summary>
    [Guid("5B8E1C2A-6F0D-4B7E-9C1A-2D3E4F5A6B7C")]
    public interface ITraverseOptions
    {
        /// <summary>Fields that filter or tune the traversal.</summary>
        IFieldCollection Filter { get; set; }

        /// <summary>Depth of the traversal; 0 for no limit.</summary>
        int Level { get; set; }

        /// <summary>Whether components are traversed.</summary>
        bool Components { get; set; }

        /// <summary>Whether the models' properties are read.</summary>
        bool Properties { get; set; }
    }
}
