// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices (acdbmgd): the drawing database with its
// block table, blocks and block references with attributes, layouts, xrefs and the xref graph, raster
// images, underlays, OLE links, data links and tables, summary info and XData, read from and written to
// a drawing file in the stand-in's plain XML form (see DrawingFile below).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;
using AcEx = Autodesk.AutoCAD.Runtime.Exception;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }
    public enum FileOpenMode { OpenForReadAndReadShare = 1, OpenForReadAndWriteNoShare = 2, OpenForReadAndAllShare = 3, OpenTryForReadShare = 4 }
    public enum DwgVersion { AC1009 = 16, AC1012 = 19, AC1014 = 21, AC1015 = 23, AC1018 = 25, AC1021 = 27, AC1024 = 29, AC1027 = 31, AC1032 = 33, Current = 33, Newest = 33 }
    public enum XrefStatus { NotAnXref = 0, Resolved = 1, Unloaded = 2, Unreferenced = 3, FileNotFound = 4, Unresolved = 5 }
    public enum PlotType { Display = 0, Extents = 1, Limits = 2, View = 3, Window = 4, Layout = 5 }
    public enum StdScaleType { ScaleToFit = 0, StdScale1To1 = 16 }
    public enum DxfCode { ExtendedDataAsciiString = 1000, ExtendedDataRegAppName = 1001 }
    public enum DataLinkGetSourceContext { Unknown = 0, XrefManager = 6 }
    public enum PathOption { Absolute = 1, Relative = 2, NoPath = 3 }
    public enum UpdateDirection { SourceToData = 1, DataToSource = 2 }
    public enum UpdateOption { None = 0 }

    public struct ObjectId : IEquatable<ObjectId>
    {
        internal readonly Database Db;
        internal readonly long Handle;
        internal ObjectId(Database db, long handle) { Db = db; Handle = handle; }
        public static ObjectId Null => default(ObjectId);
        public bool IsNull => Db == null;
        public Database Database => Db;
        public DBObject GetObject(OpenMode mode) => GetObject(mode, false, false);
        public DBObject GetObject(OpenMode mode, bool openErased) => GetObject(mode, openErased, false);
        public DBObject GetObject(OpenMode mode, bool openErased, bool forceOpenOnLockedLayer)
        {
            if (IsNull) throw new AcEx(ErrorStatus.NoDatabase, "null object id");
            DBObject o = Db.Lookup(Handle);
            if (o.IsErased && !openErased) throw new AcEx(ErrorStatus.WasErased);
            return o;
        }
        public bool Equals(ObjectId o) => Db == o.Db && Handle == o.Handle;
        public override bool Equals(object o) => o is ObjectId id && Equals(id);
        public override int GetHashCode() => Handle.GetHashCode();
        public static bool operator ==(ObjectId a, ObjectId b) => a.Equals(b);
        public static bool operator !=(ObjectId a, ObjectId b) => !a.Equals(b);
        public override string ToString() => "(" + Handle + ")";
    }

    public class ObjectIdCollection : IEnumerable, IDisposable
    {
        private readonly List<ObjectId> ids = new List<ObjectId>();
        public ObjectIdCollection() { }
        public ObjectIdCollection(ObjectId[] values) { ids.AddRange(values); }
        public int Add(ObjectId id) { ids.Add(id); return ids.Count - 1; }
        public bool Contains(ObjectId id) => ids.Contains(id);
        public void Remove(ObjectId id) => ids.Remove(id);
        public int Count => ids.Count;
        public ObjectId this[int i] => ids[i];
        public IEnumerator GetEnumerator() => ids.GetEnumerator();
        public void Dispose() { }
    }

    public struct TypedValue
    {
        public short TypeCode { get; }
        public object Value { get; }
        public TypedValue(int typeCode, object value) { TypeCode = (short)typeCode; Value = value; }
        public TypedValue(int typeCode) : this(typeCode, null) { }
    }

    public class ResultBuffer : IEnumerable, IDisposable
    {
        private readonly List<TypedValue> values = new List<TypedValue>();
        public ResultBuffer() { }
        public ResultBuffer(params TypedValue[] values) { this.values.AddRange(values); }
        public void Add(TypedValue value) => values.Add(value);
        public TypedValue[] AsArray() => values.ToArray();
        public IEnumerator GetEnumerator() => values.GetEnumerator();
        public void Dispose() { }
    }

    public class ObjectEventArgs : EventArgs
    {
        public DBObject DBObject { get; }
        public ObjectEventArgs(DBObject o) { DBObject = o; }
    }
    public delegate void ObjectEventHandler(object sender, ObjectEventArgs e);

    public class DatabaseIOEventArgs : EventArgs
    {
        public string FileName { get; }
        public DatabaseIOEventArgs(string fileName) { FileName = fileName; }
    }
    public delegate void DatabaseIOEventHandler(object sender, DatabaseIOEventArgs e);

    public class SecurityParameters { }

    public class DBObject : IDisposable
    {
        internal Database db;
        internal ObjectId id;
        private readonly List<KeyValuePair<string, List<TypedValue>>> xdata = new List<KeyValuePair<string, List<TypedValue>>>();
        public ObjectId ObjectId => id;
        public ObjectId Id => id;
        public ObjectId OwnerId { get; internal set; }
        public Database Database => db;
        public bool IsErased { get; private set; }
        public void Erase() => Erase(true);
        public void Erase(bool erasing) { IsErased = erasing; Touch(); }
        /// <summary>
        /// UpgradeOpen and DowngradeOpen do nothing here. This stub keeps no open mode, so an
        /// object opened ForRead can still be changed, where AutoCAD throws NotOpenForWrite.
        /// </summary>
        public void UpgradeOpen() { }
        public void DowngradeOpen() { }
        public void Dispose() { }
        internal void Touch() => db?.OnModified(this);

        /// <summary>All XData, app by app; setting it replaces the XData of the apps it names.</summary>
        public ResultBuffer XData
        {
            get => xdata.Count == 0 ? null : new ResultBuffer(xdata.SelectMany(Block).ToArray());
            set
            {
                string app = null;
                foreach (TypedValue v in value.AsArray())
                {
                    if (v.TypeCode == (short)DxfCode.ExtendedDataRegAppName)
                    {
                        app = Convert.ToString(v.Value);
                        // The app name is not checked against the RegApp table here, whereas
                        // AutoCAD rejects XData for an application that is not registered.
                        xdata.RemoveAll(p => p.Key == app);
                        xdata.Add(new KeyValuePair<string, List<TypedValue>>(app, new List<TypedValue>()));
                    }
                    else if (app != null) xdata.Last(p => p.Key == app).Value.Add(v);
                }
                Touch();
            }
        }

        public ResultBuffer GetXDataForApplication(string applicationName)
        {
            var entry = xdata.FirstOrDefault(p => string.Equals(p.Key, applicationName, StringComparison.OrdinalIgnoreCase));
            return entry.Key == null ? null : new ResultBuffer(Block(entry).ToArray());
        }

        private static IEnumerable<TypedValue> Block(KeyValuePair<string, List<TypedValue>> p) =>
            new[] { new TypedValue((int)DxfCode.ExtendedDataRegAppName, p.Key) }.Concat(p.Value);

        internal IEnumerable<XElement> XDataToXml() => xdata.Select(p => new XElement("XData", new XAttribute("App", p.Key),
            p.Value.Select(v => new XElement("Value", new XAttribute("Code", v.TypeCode), Convert.ToString(v.Value, System.Globalization.CultureInfo.InvariantCulture)))));

        internal void XDataFromXml(XElement e)
        {
            foreach (XElement x in e.Elements("XData"))
                xdata.Add(new KeyValuePair<string, List<TypedValue>>((string)x.Attribute("App"),
                    x.Elements("Value").Select(v => new TypedValue((int)v.Attribute("Code"), v.Value)).ToList()));
        }
    }

    public class Entity : DBObject
    {
        /// <summary>The name of the block (space) that owns the entity.</summary>
        public string BlockName => OwnerId.IsNull ? "" : ((BlockTableRecord)OwnerId.GetObject(OpenMode.ForRead, true)).Name;
        /// <summary>
        /// Only AttributeReference overrides this in the stub, so Bounds is null for inserts,
        /// tables, attribute definitions and OLE frames, where AutoCAD computes their geometric
        /// extents.
        /// </summary>
        public virtual Extents3d? Bounds => null;
    }

    public class AttributeCollection : IEnumerable
    {
        internal readonly List<ObjectId> ids = new List<ObjectId>();
        private readonly BlockReference owner;
        internal AttributeCollection(BlockReference owner) { this.owner = owner; }
        public int Count => ids.Count;
        public ObjectId this[int index] => ids[index];
        public IEnumerator GetEnumerator() => ids.GetEnumerator();
        public ObjectId AppendAttribute(AttributeReference attribute)
        {
            attribute.OwnerId = owner.ObjectId;
            owner.db.AddObject(attribute);
            ids.Add(attribute.ObjectId);
            owner.Touch();
            return attribute.ObjectId;
        }
    }

    public class BlockReference : Entity
    {
        private Point3d position;
        public BlockReference(Point3d position, ObjectId blockTableRecord)
        {
            this.position = position;
            BlockTableRecord = blockTableRecord;
            AttributeCollection = new AttributeCollection(this);
        }
        public Point3d Position { get => position; set { position = value; Touch(); } }
        public ObjectId BlockTableRecord { get; }
        public AttributeCollection AttributeCollection { get; }
        public string Name => ((BlockTableRecord)BlockTableRecord.GetObject(OpenMode.ForRead, true)).Name;
        public bool IsDynamicBlock => ((BlockTableRecord)BlockTableRecord.GetObject(OpenMode.ForRead, true)).IsDynamicBlock;
    }

    public class AttributeDefinition : Entity
    {
        public string Tag { get; set; } = "";
        public string TextString { get; set; } = "";
        public string Prompt { get; set; } = "";
        public bool Constant { get; set; }
        public double Height { get; set; } = 2.5;
    }

    /// <summary>Text of an attribute: its extents are len(text) x height x width factor wide and height high.</summary>
    public class AttributeReference : Entity
    {
        private string text = "";
        private double widthFactor = 1.0;
        public string Tag { get; set; } = "";
        public string TextString { get => text; set { text = value ?? ""; Touch(); } }
        public double Height { get; set; } = 2.5;
        public double WidthFactor { get => widthFactor; set { widthFactor = value; Touch(); } }
        public Point3d Position { get; set; }
        /// <summary>
        /// The box is an estimate from the text length, where AutoCAD measures the glyphs of the
        /// text style. For example, "ABC" at height 2.5 and width factor 1 placed at (10,20) spans
        /// (10,20) to (17.5,22.5).
        /// </summary>
        public override Extents3d? Bounds => new Extents3d(Position,
            new Point3d(Position.X + text.Length * Height * widthFactor, Position.Y + Height, Position.Z));
    }

    public class Ole2Frame : Entity
    {
        public enum ItemType { Unknown = 0, Link = 1, Embedded = 2, Static = 3 }
        public ItemType Type { get; set; }
        public string LinkPath { get; set; } = "";
    }

    public class CellContent
    {
        private readonly Table table; private readonly int row, col;
        internal CellContent(Table t, int r, int c) { table = t; row = r; col = c; }
        public string TextString { get => table.data[row][col]; set { table.data[row][col] = value; table.Touch(); } }
    }

    public class CellContentsCollection
    {
        private readonly Table table; private readonly int row, col;
        internal CellContentsCollection(Table t, int r, int c) { table = t; row = r; col = c; }
        public int Count => string.IsNullOrEmpty(table.data[row][col]) ? 0 : 1;
        public CellContent this[int index] => new CellContent(table, row, col);
    }

    public class Cell
    {
        private readonly Table table; private readonly int row, col;
        internal Cell(Table t, int r, int c) { table = t; row = r; col = c; }
        public CellContentsCollection Contents => new CellContentsCollection(table, row, col);
        public string TextString { get => table.data[row][col]; set => new CellContent(table, row, col).TextString = value; }
    }

    public class CellRange
    {
        private readonly Table table;
        internal CellRange(Table t) { table = t; }
        public Cell this[int row, int column] => new Cell(table, row, column);
    }

    public class RowsCollection { private readonly Func<int> count; internal RowsCollection(Func<int> c) { count = c; } public int Count => count(); }
    public class ColumnsCollection { private readonly Func<int> count; internal ColumnsCollection(Func<int> c) { count = c; } public int Count => count(); }

    /// <summary>A table: rows of cell texts; it may be filled from a data link's source file.</summary>
    public class Table : BlockReference
    {
        internal List<string[]> data = new List<string[]>();
        internal string DataLinkName { get; set; }
        public Table(ObjectId blockTableRecord) : base(Point3d.Origin, blockTableRecord) { }
        public RowsCollection Rows => new RowsCollection(() => data.Count);
        public ColumnsCollection Columns => new ColumnsCollection(() => data.Count == 0 ? 0 : data.Max(r => r.Length));
        public CellRange Cells => new CellRange(this);
        public void UpdateDataLink(UpdateDirection direction, UpdateOption option)
        {
            // A DataToSource update does nothing here, whereas AutoCAD writes the table back to
            // the link's source.
            if (direction != UpdateDirection.SourceToData || DataLinkName == null) return;
            var link = db.DataLinks().FirstOrDefault(l => l.Name == DataLinkName);
            string src = link == null ? null : db.ResolvePath(link.Source);
            if (src == null) return;
            // The source is read as plain text lines, with empty lines skipped and each line split
            // at semicolons, commas or tabs; AutoCAD reads a data link through its data adapter
            // instead. Short rows are then padded with empty cells to the widest row, so the rows
            // "a;b;c" and "d" both become three cells.
            data = File.ReadAllLines(src).Where(l => l.Length > 0).Select(l => l.Split(new[] { ';', ',', '\t' })).ToList();
            int n = Columns.Count;
            data = data.Select(r => r.Concat(Enumerable.Repeat("", n - r.Length)).ToArray()).ToList();
            Touch();
        }
    }

    public class TableContent : DBObject
    {
        /// <summary>
        /// Empty in this stub; in AutoCAD it refreshes the content from its data link.
        /// </summary>
        public void UpdateDataLink(UpdateDirection direction, UpdateOption option) { }
    }

    public class SymbolTableRecord : DBObject
    {
        private string name = "";
        public string Name { get => name; set { name = value; Touch(); } }
        public virtual bool IsResolved => true;
    }

    public class RegAppTableRecord : SymbolTableRecord { }

    public class SymbolTableEnumerator : IEnumerator
    {
        private readonly List<ObjectId> ids; private int i = -1;
        internal SymbolTableEnumerator(List<ObjectId> ids) { this.ids = ids; }
        public ObjectId Current => ids[i];
        object IEnumerator.Current => Current;
        public bool MoveNext() => ++i < ids.Count;
        public void Reset() => i = -1;
    }

    public class SymbolTable : DBObject, IEnumerable
    {
        internal readonly List<ObjectId> records = new List<ObjectId>();
        internal IEnumerable<SymbolTableRecord> Live => records.Select(r => (SymbolTableRecord)db.Lookup(r.Handle)).Where(r => !r.IsErased);
        public bool Has(string key) => Live.Any(r => string.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase));
        public bool Has(ObjectId id) => records.Contains(id);
        public ObjectId this[string key]
        {
            get
            {
                var r = Live.FirstOrDefault(x => string.Equals(x.Name, key, StringComparison.OrdinalIgnoreCase));
                if (r == null) throw new AcEx(ErrorStatus.KeyNotFound, key);
                return r.ObjectId;
            }
        }
        public ObjectId Add(SymbolTableRecord record)
        {
            if (Has(record.Name)) throw new AcEx(ErrorStatus.DuplicateKey, record.Name);
            record.OwnerId = ObjectId;
            db.AddObject(record);
            records.Add(record.ObjectId);
            Touch();
            return record.ObjectId;
        }
        public SymbolTableEnumerator GetEnumerator() => new SymbolTableEnumerator(Live.Select(r => r.ObjectId).ToList());
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class BlockTable : SymbolTable { }
    public class RegAppTable : SymbolTable { }

    public class BlockTableRecord : SymbolTableRecord, IEnumerable
    {
        public const string ModelSpace = "*Model_Space";
        public const string PaperSpace = "*Paper_Space";
        internal readonly List<ObjectId> entities = new List<ObjectId>();
        private string pathName = "";
        internal Database XrefDatabase;
        internal XrefStatus XrefState = XrefStatus.NotAnXref;
        public ObjectId LayoutId { get; internal set; }
        public bool IsLayout => !LayoutId.IsNull;
        public bool IsFromExternalReference { get; internal set; }
        public bool IsDynamicBlock { get; set; }
        public string PathName { get => pathName; set { pathName = value ?? ""; Touch(); } }
        public override bool IsResolved => !IsFromExternalReference || XrefState == XrefStatus.Resolved;
        internal IEnumerable<Entity> Entities => entities.Select(e => (Entity)db.Lookup(e.Handle)).Where(e => !e.IsErased);
        public bool HasAttributeDefinitions => Entities.OfType<AttributeDefinition>().Any();

        public ObjectId AppendEntity(Entity entity)
        {
            entity.OwnerId = ObjectId;
            db.AddObject(entity);
            entities.Add(entity.ObjectId);
            Touch();
            return entity.ObjectId;
        }

        /// <summary>The live references (tables included) of this block anywhere in the database.</summary>
        public ObjectIdCollection GetBlockReferenceIds(bool directOnly, bool forceValidity) =>
            new ObjectIdCollection(db.Records().SelectMany(b => b.Entities).OfType<BlockReference>()
                .Where(r => r.BlockTableRecord == ObjectId).Select(r => r.ObjectId).ToArray());

        public IEnumerator GetEnumerator() => Entities.Select(e => e.ObjectId).ToList().GetEnumerator();
    }

    public struct DBDictionaryEntry
    {
        public string Key { get; }
        public ObjectId Value { get; }
        public DBDictionaryEntry(string key, ObjectId value) { Key = key; Value = value; }
        public static implicit operator DictionaryEntry(DBDictionaryEntry e) => new DictionaryEntry(e.Key, e.Value);
    }

    public class DbDictionaryEnumerator : IEnumerator
    {
        private readonly List<DBDictionaryEntry> entries; private int i = -1;
        internal DbDictionaryEnumerator(List<DBDictionaryEntry> e) { entries = e; }
        public DBDictionaryEntry Current => entries[i];
        object IEnumerator.Current => Current;
        public string Key => Current.Key;
        public ObjectId Value => Current.Value;
        public bool MoveNext() => ++i < entries.Count;
        public void Reset() => i = -1;
    }

    public class DBDictionary : DBObject, IEnumerable
    {
        internal readonly List<DBDictionaryEntry> entries = new List<DBDictionaryEntry>();
        private IEnumerable<DBDictionaryEntry> Live => entries.Where(e => !db.Lookup(e.Value.Handle).IsErased);
        public int Count => Live.Count();
        public bool Contains(string key) => Live.Any(e => string.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase));
        public ObjectId GetAt(string key)
        {
            var e = Live.FirstOrDefault(x => string.Equals(x.Key, key, StringComparison.OrdinalIgnoreCase));
            if (e.Key == null) throw new AcEx(ErrorStatus.KeyNotFound, key);
            return e.Value;
        }
        public ObjectId this[string key] => GetAt(key);
        public ObjectId SetAt(string key, DBObject value)
        {
            if (value.db == null) { value.OwnerId = ObjectId; db.AddObject(value); }
            entries.RemoveAll(e => string.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase));
            entries.Add(new DBDictionaryEntry(key, value.ObjectId));
            Touch();
            return value.ObjectId;
        }
        public DbDictionaryEnumerator GetEnumerator() => new DbDictionaryEnumerator(Live.ToList());
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class PlotSettings : DBObject
    {
        public PlotSettings(bool modelType) { ModelType = modelType; }
        public bool ModelType { get; internal set; }
        public PlotType PlotType { get; internal set; } = PlotType.Layout;
        public bool UseStandardScale { get; internal set; }
        public StdScaleType StdScaleType { get; internal set; } = StdScaleType.StdScale1To1;
        public bool PlotCentered { get; internal set; }
        public string PlotConfigurationName { get; internal set; } = "None";
        public string CanonicalMediaName { get; internal set; } = "";
        public void CopyFrom(DBObject other)
        {
            if (!(other is PlotSettings p)) return;
            ModelType = p.ModelType; PlotType = p.PlotType; UseStandardScale = p.UseStandardScale; StdScaleType = p.StdScaleType;
            PlotCentered = p.PlotCentered; PlotConfigurationName = p.PlotConfigurationName; CanonicalMediaName = p.CanonicalMediaName;
        }
    }

    public class PlotSettingsValidator
    {
        public static PlotSettingsValidator Current { get; } = new PlotSettingsValidator();
        /// <summary>
        /// Each setter stores its value without checks here. AutoCAD's validator checks the values
        /// against the plot device and its media and throws on values it cannot use.
        /// </summary>
        public void SetPlotType(PlotSettings ps, PlotType type) => ps.PlotType = type;
        public void SetUseStandardScale(PlotSettings ps, bool value) => ps.UseStandardScale = value;
        public void SetStdScaleType(PlotSettings ps, StdScaleType type) => ps.StdScaleType = type;
        public void SetPlotCentered(PlotSettings ps, bool value) => ps.PlotCentered = value;
        public void SetPlotConfigurationName(PlotSettings ps, string device, string media) { ps.PlotConfigurationName = device; ps.CanonicalMediaName = media; }
    }

    public class Layout : PlotSettings
    {
        private string name = "";
        public Layout() : base(false) { }
        public string LayoutName { get => name; set { name = value; Touch(); } }
        public int TabOrder { get; set; }
        public ObjectId BlockTableRecordId { get; internal set; }
    }

    /// <summary>The layout manager of the working database.</summary>
    public class LayoutManager
    {
        public static LayoutManager Current { get; } = new LayoutManager();
        public string CurrentLayout
        {
            get => HostApplicationServices.WorkingDatabase?.CurrentLayoutName;
            set
            {
                Database db = HostApplicationServices.WorkingDatabase;
                if (!db.Layouts().Any(l => l.LayoutName == value)) throw new AcEx(ErrorStatus.InvalidLayout, value);
                db.CurrentLayoutName = value;
            }
        }
        public int LayoutCount => HostApplicationServices.WorkingDatabase.Layouts().Count();
    }

    public class RasterImageDef : DBObject
    {
        private string source = "";
        internal string Name { get; set; }
        internal bool Unloaded { get; set; }
        public static ObjectId GetImageDictionary(Database database) => database.NamedDictionaryId("ACAD_IMAGE_DICT");
        public string SourceFileName { get => source; set { source = value ?? ""; Touch(); } }
        public string ActiveFileName => db.ResolvePath(source) ?? "";
        public bool IsLoaded => !Unloaded && db.ResolvePath(source) != null;
        /// <summary>
        /// Load only clears the unloaded flag and reads no image file, unlike AutoCAD; IsLoaded
        /// still also needs the source path to resolve.
        /// </summary>
        public void Load() { Unloaded = false; }
    }

    public class UnderlayDefinition : DBObject
    {
        private string source = "";
        internal string Name { get; set; }
        internal bool Unloaded { get; set; }
        internal virtual string Kind => "";
        public static string GetDictionaryKey(Type underlayType) =>
            underlayType == typeof(PdfDefinition) ? "ACAD_PDFDEFINITIONS" : underlayType == typeof(DgnDefinition) ? "ACAD_DGNDEFINITIONS" : "ACAD_DWFDEFINITIONS";
        public string SourceFileName { get => source; set { source = value ?? ""; Touch(); } }
        public string ActiveFileName => db.ResolvePath(source) ?? "";
        public bool Loaded => !Unloaded && db.ResolvePath(source) != null;
        /// <summary>
        /// The password is ignored and no file is opened; only the unloaded flag is cleared.
        /// </summary>
        public void Load(string password) { Unloaded = false; }
    }
    public class PdfDefinition : UnderlayDefinition { internal override string Kind => "Pdf"; }
    public class DgnDefinition : UnderlayDefinition { internal override string Kind => "Dgn"; }
    public class DwfDefinition : UnderlayDefinition { internal override string Kind => "Dwf"; }

    /// <summary>A data link: a source file whose rows fill the tables linked to it.</summary>
    public class DataLink : DBObject
    {
        internal string Name { get; set; }
        internal string Source { get; set; } = "";
        public ArrayList GetSourceFiles(DataLinkGetSourceContext context) => new ArrayList { db.ResolvePath(Source) ?? Source };
        /// <summary>
        /// Source becomes basePath itself and option is ignored, while AutoCAD rewrites the source
        /// paths in the absolute, relative or no-path form that option selects.
        /// </summary>
        public void RepathSourceFiles(string basePath, PathOption option) { Source = basePath; Touch(); }
        public ObjectIdCollection GetTargets() =>
            new ObjectIdCollection(db.Records().SelectMany(b => b.Entities).OfType<Table>().Where(t => t.DataLinkName == Name).Select(t => t.ObjectId).ToArray());
        public void Update(UpdateDirection direction, UpdateOption option)
        {
            foreach (ObjectId id in GetTargets()) ((Table)id.GetObject(OpenMode.ForWrite)).UpdateDataLink(direction, option);
        }
    }

    public class DataLinkManager
    {
        private readonly Database db;
        internal DataLinkManager(Database db) { this.db = db; }
        public ObjectIdCollection GetDataLink() => new ObjectIdCollection(db.DataLinks().Select(d => d.ObjectId).ToArray());
        public int DataLinkCount => db.DataLinks().Count();
    }

    public class DatabaseSummaryInfo
    {
        internal readonly OrderedDictionary custom = new OrderedDictionary();
        public string Author { get; internal set; } = "";
        public string Comments { get; internal set; } = "";
        public string HyperlinkBase { get; internal set; } = "";
        public string Keywords { get; internal set; } = "";
        public string LastSavedBy { get; internal set; } = "";
        public string RevisionNumber { get; internal set; } = "";
        public string Subject { get; internal set; } = "";
        public string Title { get; internal set; } = "";
        public IDictionaryEnumerator CustomProperties => custom.GetEnumerator();
        public int CustomPropertiesCount => custom.Count;
    }

    public class DatabaseSummaryInfoBuilder
    {
        public DatabaseSummaryInfoBuilder() { }
        public DatabaseSummaryInfoBuilder(DatabaseSummaryInfo info)
        {
            Author = info.Author; Comments = info.Comments; HyperlinkBase = info.HyperlinkBase; Keywords = info.Keywords;
            LastSavedBy = info.LastSavedBy; RevisionNumber = info.RevisionNumber; Subject = info.Subject; Title = info.Title;
            foreach (DictionaryEntry e in info.custom) CustomPropertyTable.Add(e.Key, e.Value);
        }
        public string Author { get; set; } = "";
        public string Comments { get; set; } = "";
        public string HyperlinkBase { get; set; } = "";
        public string Keywords { get; set; } = "";
        public string LastSavedBy { get; set; } = "";
        public string RevisionNumber { get; set; } = "";
        public string Subject { get; set; } = "";
        public string Title { get; set; } = "";
        public IDictionary CustomPropertyTable { get; } = new OrderedDictionary();
        public DatabaseSummaryInfo ToDatabaseSummaryInfo()
        {
            var s = new DatabaseSummaryInfo { Author = Author, Comments = Comments, HyperlinkBase = HyperlinkBase, Keywords = Keywords,
                LastSavedBy = LastSavedBy, RevisionNumber = RevisionNumber, Subject = Subject, Title = Title };
            foreach (DictionaryEntry e in CustomPropertyTable) s.custom[e.Key] = e.Value;
            return s;
        }
    }

    public static class SymbolUtilityServices
    {
        public static ObjectId GetBlockModelSpaceId(Database db) => ((BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead))[BlockTableRecord.ModelSpace];
    }

    public class HostApplicationServices
    {
        private static Database working;
        /// <summary>The database that commands work on: the one set last, else the active document's.</summary>
        public static Database WorkingDatabase
        {
            get => working ?? ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument?.Database;
            set => working = value;
        }
        internal static void ResetWorkingDatabase() => working = null;
        public static HostApplicationServices Current { get; } = new HostApplicationServices();
        /// <summary>
        /// The same fixed key is returned whatever product is running, and the user key repeats it;
        /// AutoCAD gives the running product's own machine and user keys.
        /// </summary>
        public string MachineRegistryProductRootKey => @"Software\Autodesk\AutoCAD\R24.1\ACAD-5101:409";
        public string UserRegistryProductRootKey => MachineRegistryProductRootKey;
    }

    public class GraphNode
    {
        internal readonly List<GraphNode> outs = new List<GraphNode>();
        public int NumOut => outs.Count;
        public GraphNode Out(int index) => outs[index];
    }

    public class XrefGraphNode : GraphNode
    {
        public Database Database { get; internal set; }
        public string Name { get; internal set; }
        public bool IsNested { get; internal set; }
        public XrefStatus XrefStatus { get; internal set; }
        public ObjectId BlockTableRecordId { get; internal set; }
        internal string Key;
    }

    public class Graph
    {
        internal readonly List<GraphNode> nodes = new List<GraphNode>();
        public int NumNodes => nodes.Count;
        public GraphNode RootNode => nodes[0];
        public GraphNode Node(int index) => nodes[index];
    }

    public class XrefGraph : Graph
    {
        public XrefGraphNode GetXrefNode(int index) => (XrefGraphNode)nodes[index];
        public XrefGraphNode HostDrawing => (XrefGraphNode)nodes[0];
    }

    public class Transaction : IDisposable
    {
        internal Transaction() { }
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.GetObject(mode, false, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => id.GetObject(mode, openErased, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer) => id.GetObject(mode, openErased, forceOpenOnLockedLayer);
        public bool Committed { get; private set; }
        /// <summary>
        /// Commit only sets Committed, and Abort does nothing. Every change lands on the object at
        /// once and stays, so an aborted transaction, or one disposed without commit, keeps its
        /// changes here, whereas AutoCAD rolls them back.
        /// </summary>
        public void Commit() => Committed = true;
        public void Abort() { }
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) { if (obj.db == null) throw new AcEx(ErrorStatus.NoDatabase, "object is not in a database"); }
        public void Dispose() { }
    }

    public class OpenCloseTransaction : Transaction { }

    public class TransactionManager : IDisposable
    {
        public Database Database { get; }
        internal TransactionManager(Database db) { Database = db; }
        public Transaction StartTransaction() => new Transaction();
        public OpenCloseTransaction StartOpenCloseTransaction() => new OpenCloseTransaction();
        public void Dispose() { }
    }

    public class Database : IDisposable
    {
        private readonly Dictionary<long, DBObject> objects = new Dictionary<long, DBObject>();
        private long nextHandle = 1;
        private bool loading;
        private DatabaseSummaryInfo summary = new DatabaseSummaryInfo();
        internal string CurrentLayoutName = "Model";
        internal bool ReadOnly;
        public event ObjectEventHandler ObjectModified;
        public event DatabaseIOEventHandler SaveComplete;

        /// <summary>
        /// noDocument is ignored. With buildDefaultDrawing false AutoCAD gives an empty database
        /// meant to be filled by ReadDwgFile, while here Init always creates the block table, the
        /// regapp table with ACAD, the named objects dictionary and the Model layout.
        /// </summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            TransactionManager = new TransactionManager(this);
            DataLinkManager = new DataLinkManager(this);
            Init();
            if (buildDefaultDrawing) { AddLayout("Layout1", 1); AddLayout("Layout2", 2); }
        }

        public string Filename { get; private set; } = "";
        public string OriginalFileName { get; private set; } = "";
        internal void ClearFilename() { Filename = ""; OriginalFileName = ""; }
        public DwgVersion OriginalFileVersion { get; internal set; } = DwgVersion.Current;
        public TransactionManager TransactionManager { get; }
        public DataLinkManager DataLinkManager { get; }
        public SecurityParameters SecurityParameters => null;
        public bool XrefEditEnabled { get; set; } = true;
        public ObjectId BlockTableId { get; private set; }
        public ObjectId RegAppTableId { get; private set; }
        public ObjectId NamedObjectsDictionaryId { get; private set; }
        public ObjectId LayoutDictionaryId => NamedDictionaryId("ACAD_LAYOUT");
        public ObjectId DataLinkDictionaryId => NamedDictionaryId("ACAD_DATALINK");
        public ObjectId CurrentSpaceId => Layouts().First(l => l.LayoutName == CurrentLayoutName).BlockTableRecordId;
        public DatabaseSummaryInfo SummaryInfo { get => summary; set { summary = value; OnModified(null); } }

        // ---- object store
        internal DBObject Lookup(long handle) => objects[handle];
        internal void AddObject(DBObject o)
        {
            if (o.db != null) return;
            o.db = this;
            o.id = new ObjectId(this, nextHandle++);
            objects[o.id.Handle] = o;
        }
        internal void OnModified(DBObject o) { if (!loading) ObjectModified?.Invoke(this, new ObjectEventArgs(o)); }
        internal BlockTable Blocks => (BlockTable)Lookup(BlockTableId.Handle);
        internal IEnumerable<BlockTableRecord> Records() => Blocks.Live.Cast<BlockTableRecord>();
        internal IEnumerable<Layout> Layouts() => ((DBDictionary)Lookup(LayoutDictionaryId.Handle)).GetEnumeratorList().Select(e => (Layout)Lookup(e.Value.Handle)).OrderBy(l => l.TabOrder);
        internal DBDictionary Named => (DBDictionary)Lookup(NamedObjectsDictionaryId.Handle);
        internal ObjectId NamedDictionaryId(string key) => Named.Contains(key) ? Named.GetAt(key) : ObjectId.Null;
        internal DBDictionary NamedDictionary(string key)
        {
            if (!Named.Contains(key)) Named.SetAt(key, new DBDictionary());
            return (DBDictionary)Lookup(Named.GetAt(key).Handle);
        }
        internal IEnumerable<DataLink> DataLinks() => DataLinkDictionaryId.IsNull ? Enumerable.Empty<DataLink>()
            : ((DBDictionary)Lookup(DataLinkDictionaryId.Handle)).GetEnumeratorList().Select(e => (DataLink)Lookup(e.Value.Handle));

        private void Init()
        {
            objects.Clear();
            var bt = new BlockTable(); AddObject(bt); BlockTableId = bt.ObjectId;
            var rt = new RegAppTable(); AddObject(rt); RegAppTableId = rt.ObjectId;
            var nod = new DBDictionary(); AddObject(nod); NamedObjectsDictionaryId = nod.ObjectId;
            NamedDictionary("ACAD_LAYOUT");
            rt.Add(new RegAppTableRecord { Name = "ACAD" });
            AddLayout("Model", 0);
            summary = new DatabaseSummaryInfo();
            CurrentLayoutName = "Model";
        }

        internal Layout AddLayout(string name, int tabOrder)
        {
            bool model = name == "Model";
            int paper = Layouts().Count(l => !l.ModelType);
            var btr = new BlockTableRecord { Name = model ? BlockTableRecord.ModelSpace : paper == 0 ? BlockTableRecord.PaperSpace : BlockTableRecord.PaperSpace + (paper - 1) };
            Blocks.Add(btr);
            var layout = new Layout { LayoutName = name, TabOrder = tabOrder, ModelType = model, BlockTableRecordId = btr.ObjectId };
            NamedDictionary("ACAD_LAYOUT").SetAt(name, layout);
            btr.LayoutId = layout.ObjectId;
            return layout;
        }

        /// <summary>A path written in the drawing as a full path, or by file name in the drawing's folder; null when not found.</summary>
        internal string ResolvePath(string path)
        {
            if (string.IsNullOrEmpty(path)) return null;
            string folder = Filename.Length > 0 ? Path.GetDirectoryName(Filename) : Environment.CurrentDirectory;
            string p = path.Replace('\\', Path.DirectorySeparatorChar);
            string full = Path.IsPathRooted(p) ? p : Path.GetFullPath(Path.Combine(folder, p));
            if (File.Exists(full)) return full;
            string byName = Path.Combine(folder, Path.GetFileName(p));
            return File.Exists(byName) ? byName : null;
        }

        // ---- file
        public void ReadDwgFile(string fileName, FileOpenMode mode, bool allowCPConversion, string password) => Read(fileName);
        public void ReadDwgFile(string fileName, FileShare fileSharing, bool allowCPConversion, string password) => Read(fileName);
        /// <summary>
        /// Does nothing here, because reading keeps no file open.
        /// </summary>
        public void CloseInput(bool closeFile) { }

        private void Read(string fileName)
        {
            string full = Path.GetFullPath(fileName.Replace('\\', Path.DirectorySeparatorChar));
            if (!File.Exists(full)) throw new AcEx(ErrorStatus.FileNotFound, fileName);
            XElement root;
            try { root = XElement.Load(full); }
            catch (System.Xml.XmlException ex) { throw new AcEx(ErrorStatus.FileAccessErr, fileName + ": " + ex.Message); }
            loading = true;
            try
            {
                Init();
                Filename = full;
                OriginalFileName = full;
                DrawingFile.Load(this, root);
            }
            finally { loading = false; }
        }

        public void Save()
        {
            if (Filename.Length == 0) throw new AcEx(ErrorStatus.NotApplicable, "the drawing has no file name");
            Write(Filename, DwgVersion.Current, false);
        }
        public void SaveAs(string fileName, DwgVersion version) => SaveAs(fileName, false, version, null);
        public void SaveAs(string fileName, bool bBakAndRename, DwgVersion version, SecurityParameters security)
        {
            string full = Path.GetFullPath(fileName.Replace('\\', Path.DirectorySeparatorChar));
            if (bBakAndRename && File.Exists(full)) File.Copy(full, Path.ChangeExtension(full, ".bak"), true);
            Filename = full;
            Write(full, version, false);
        }
        /// <summary>
        /// Writes the same XML form as a save, marked Format="DXF", and ignores precision; AutoCAD
        /// writes a DXF file.
        /// </summary>
        public void DxfOut(string fileName, int precision, DwgVersion version) =>
            DrawingFile.Save(this, version, true).Save(Path.GetFullPath(fileName.Replace('\\', Path.DirectorySeparatorChar)));

        private void Write(string full, DwgVersion version, bool dxf)
        {
            if (ReadOnly && string.Equals(full, OriginalFileName, StringComparison.OrdinalIgnoreCase)) throw new AcEx(ErrorStatus.FileAccessErr, "the drawing is open read-only");
            DrawingFile.Save(this, version, dxf).Save(full);
            SaveComplete?.Invoke(this, new DatabaseIOEventArgs(full));
        }

        // ---- xrefs
        public void ResolveXrefs(bool useThreadEngine, bool doNewOnly) => Resolve(new List<string>());

        internal void Resolve(List<string> chain)
        {
            var inner = new List<string>(chain) { Filename };
            foreach (BlockTableRecord btr in Records().Where(b => b.IsFromExternalReference))
            {
                string full = ResolvePath(btr.PathName);
                if (full == null) { btr.XrefState = XrefStatus.FileNotFound; btr.XrefDatabase = null; continue; }
                btr.XrefState = XrefStatus.Resolved;
                if (inner.Contains(full, StringComparer.OrdinalIgnoreCase)) { btr.XrefDatabase = null; continue; }
                if (btr.XrefDatabase == null || !string.Equals(btr.XrefDatabase.Filename, full, StringComparison.OrdinalIgnoreCase))
                {
                    btr.XrefDatabase = new Database(false, true);
                    btr.XrefDatabase.Read(full);
                }
                btr.XrefDatabase.Resolve(inner);
            }
        }

        /// <summary>
        /// includeGhosts is ignored here.
        /// </summary>
        public XrefGraph GetHostDwgXrefGraph(bool includeGhosts)
        {
            var g = new XrefGraph();
            var root = new XrefGraphNode { Database = this, Name = Path.GetFileNameWithoutExtension(Filename), XrefStatus = XrefStatus.NotAnXref, Key = Filename };
            g.nodes.Add(root);
            AddNodes(g, root, this, new List<string> { Filename });
            return g;
        }

        private static void AddNodes(XrefGraph g, XrefGraphNode parent, Database db, List<string> chain)
        {
            foreach (BlockTableRecord btr in db.Records().Where(b => b.IsFromExternalReference))
            {
                string key = btr.XrefDatabase?.Filename ?? btr.Name;
                if (chain.Contains(key, StringComparer.OrdinalIgnoreCase)) continue;
                var node = g.nodes.Skip(1).Cast<XrefGraphNode>().FirstOrDefault(n => string.Equals(n.Key, key, StringComparison.OrdinalIgnoreCase));
                bool isNew = node == null;
                if (isNew)
                {
                    node = new XrefGraphNode { Name = btr.Name, Database = btr.XrefDatabase, XrefStatus = btr.XrefState == XrefStatus.NotAnXref ? XrefStatus.Unresolved : btr.XrefState,
                        BlockTableRecordId = btr.ObjectId, IsNested = parent != g.nodes[0], Key = key };
                    g.nodes.Add(node);
                }
                if (parent == g.nodes[0]) node.IsNested = false;
                if (!parent.outs.Contains(node)) parent.outs.Add(node);
                if (isNew && node.Database != null) AddNodes(g, node, node.Database, new List<string>(chain) { key });
            }
        }

        /// <summary>Attaches the drawing as xref block; an xref of that name already there is used again.</summary>
        public ObjectId AttachXref(string fileName, string blockName)
        {
            if (Blocks.Has(blockName) && Lookup(Blocks[blockName].Handle) is BlockTableRecord old && old.IsFromExternalReference) return old.ObjectId;
            var btr = new BlockTableRecord { Name = blockName, IsFromExternalReference = true, XrefState = XrefStatus.Unresolved };
            btr.PathName = fileName;
            Blocks.Add(btr);
            Resolve(new List<string>());
            return btr.ObjectId;
        }

        public void ReloadXrefs(ObjectIdCollection xrefBlockIds)
        {
            foreach (ObjectId id in xrefBlockIds) ((BlockTableRecord)Lookup(id.Handle)).XrefDatabase = null;
            Resolve(new List<string>());
        }

        public void DetachXref(ObjectId xrefBlockId)
        {
            var btr = (BlockTableRecord)Lookup(xrefBlockId.Handle);
            foreach (ObjectId r in btr.GetBlockReferenceIds(true, false)) Lookup(r.Handle).Erase();
            btr.Erase();
        }

        /// <summary>Binds xrefs: each becomes a plain block holding the xref drawing's model space.</summary>
        public void BindXrefs(ObjectIdCollection xrefIds, bool insertBind)
        {
            foreach (ObjectId id in xrefIds)
            {
                var btr = (BlockTableRecord)Lookup(id.Handle);
                if (btr.XrefDatabase != null) DrawingFile.CopyModelSpace(btr.XrefDatabase, this, btr);
                btr.IsFromExternalReference = false;
                btr.XrefState = XrefStatus.NotAnXref;
                btr.PathName = "";
            }
        }

        /// <summary>Inserts the source drawing's model space as a new block.</summary>
        public ObjectId Insert(string blockName, Database dataBase, bool preserveSourceDatabase)
        {
            var btr = new BlockTableRecord { Name = blockName };
            Blocks.Add(btr);
            DrawingFile.CopyModelSpace(dataBase, this, btr);
            return btr.ObjectId;
        }

        public void Dispose() { }
    }

    internal static class DictionaryListExtension
    {
        internal static List<DBDictionaryEntry> GetEnumeratorList(this DBDictionary d)
        {
            var list = new List<DBDictionaryEntry>();
            var e = d.GetEnumerator();
            while (e.MoveNext()) list.Add(e.Current);
            return list;
        }
    }

    /// <summary>
    /// The stand-in's plain drawing file (XML):
    /// &lt;Drawing Version="AC1032" CurrentLayout="Model"&gt;
    ///   &lt;Summary Author="" Title="" ...&gt;&lt;Custom Name="" Value=""/&gt;&lt;/Summary&gt;
    ///   &lt;RegApp Name=""/&gt;
    ///   &lt;Block Name="TITLE" Dynamic="false"&gt;&lt;AttributeDefinition Tag="" Text="" Height="2.5" Constant="false"/&gt;&lt;/Block&gt;
    ///   &lt;Xref Name="PART" Path="part.dwg"/&gt;
    ///   &lt;Image Name="" Path="" Unloaded="false"/&gt;  &lt;Underlay Kind="Pdf|Dgn|Dwf" Name="" Path=""/&gt;  &lt;DataLink Name="" Source=""/&gt;
    ///   &lt;Layout Name="Model|Layout1" TabOrder="0"&gt; XData, and the entities of the space:
    ///     &lt;Insert Block="" X="" Y=""&gt;&lt;Attribute Tag="" Text="" Height="" WidthFactor=""/&gt;&lt;/Insert&gt;
    ///     &lt;Table Block="" DataLink=""&gt;&lt;Row&gt;&lt;Cell&gt;text&lt;/Cell&gt;&lt;/Row&gt;&lt;/Table&gt;   &lt;Ole Path="" Link="true"/&gt;
    ///   &lt;/Layout&gt;
    ///   XData: &lt;XData App=""&gt;&lt;Value Code="1000"&gt;text&lt;/Value&gt;&lt;/XData&gt;
    /// &lt;/Drawing&gt;
    /// </summary>
    public static class DrawingFile
    {
        private static string A(XElement e, string name, string dflt = "") => (string)e.Attribute(name) ?? dflt;
        private static double D(XElement e, string name, double dflt) => double.TryParse(A(e, name), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double v) ? v : dflt;
        private static bool B(XElement e, string name) => string.Equals(A(e, name), "true", StringComparison.OrdinalIgnoreCase);
        private static string S(double v) => v.ToString(System.Globalization.CultureInfo.InvariantCulture);

        internal static void Load(Database db, XElement root)
        {
            XElement s = root.Element("Summary");
            if (s != null)
            {
                var b = new DatabaseSummaryInfoBuilder { Author = A(s, "Author"), Comments = A(s, "Comments"), HyperlinkBase = A(s, "HyperlinkBase"), Keywords = A(s, "Keywords"),
                    LastSavedBy = A(s, "LastSavedBy"), RevisionNumber = A(s, "RevisionNumber"), Subject = A(s, "Subject"), Title = A(s, "Title") };
                foreach (XElement c in s.Elements("Custom")) b.CustomPropertyTable[A(c, "Name")] = A(c, "Value");
                db.SummaryInfo = b.ToDatabaseSummaryInfo();
            }
            if (Enum.TryParse(A(root, "Version"), out DwgVersion ver)) db.OriginalFileVersion = ver;
            var rt = (RegAppTable)db.RegAppTableId.GetObject(OpenMode.ForWrite);
            foreach (XElement r in root.Elements("RegApp")) if (!rt.Has(A(r, "Name"))) rt.Add(new RegAppTableRecord { Name = A(r, "Name") });
            var blocks = new List<KeyValuePair<BlockTableRecord, XElement>>();
            foreach (XElement b in root.Elements("Block"))
            {
                var btr = new BlockTableRecord { Name = A(b, "Name"), IsDynamicBlock = B(b, "Dynamic") };
                db.Blocks.Add(btr);
                blocks.Add(new KeyValuePair<BlockTableRecord, XElement>(btr, b));
            }
            foreach (XElement x in root.Elements("Xref"))
            {
                var btr = new BlockTableRecord { Name = A(x, "Name"), IsFromExternalReference = true, XrefState = XrefStatus.Unresolved };
                btr.PathName = A(x, "Path");
                db.Blocks.Add(btr);
            }
            foreach (XElement i in root.Elements("Image"))
                db.NamedDictionary("ACAD_IMAGE_DICT").SetAt(A(i, "Name"), new RasterImageDef { Name = A(i, "Name"), SourceFileName = A(i, "Path"), Unloaded = B(i, "Unloaded") });
            foreach (XElement u in root.Elements("Underlay"))
            {
                string kind = A(u, "Kind", "Pdf");
                UnderlayDefinition def = kind == "Dgn" ? new DgnDefinition() : kind == "Dwf" ? (UnderlayDefinition)new DwfDefinition() : new PdfDefinition();
                def.Name = A(u, "Name"); def.SourceFileName = A(u, "Path"); def.Unloaded = B(u, "Unloaded");
                db.NamedDictionary(UnderlayDefinition.GetDictionaryKey(def.GetType())).SetAt(def.Name, def);
            }
            foreach (XElement d in root.Elements("DataLink"))
                db.NamedDictionary("ACAD_DATALINK").SetAt(A(d, "Name"), new DataLink { Name = A(d, "Name"), Source = A(d, "Source") });
            foreach (XElement l in root.Elements("Layout"))
            {
                string name = A(l, "Name", "Model");
                Layout layout = db.Layouts().FirstOrDefault(x => x.LayoutName == name) ?? db.AddLayout(name, (int)D(l, "TabOrder", db.Layouts().Count()));
                layout.XDataFromXml(l);
                var space = (BlockTableRecord)db.Lookup(layout.BlockTableRecordId.Handle);
                foreach (XElement e in l.Elements()) AddEntity(db, space, e);
            }
            foreach (var b in blocks) foreach (XElement e in b.Value.Elements()) AddEntity(db, b.Key, e);
            string current = A(root, "CurrentLayout", "Model");
            db.CurrentLayoutName = db.Layouts().Any(l => l.LayoutName == current) ? current : "Model";
        }

        internal static void AddEntity(Database db, BlockTableRecord space, XElement e)
        {
            ObjectId Block(string name) => db.Blocks.Has(name) ? db.Blocks[name] : ObjectId.Null;
            Entity ent = null;
            switch (e.Name.LocalName)
            {
                case "AttributeDefinition":
                    ent = new AttributeDefinition { Tag = A(e, "Tag"), TextString = A(e, "Text"), Prompt = A(e, "Prompt"), Height = D(e, "Height", 2.5), Constant = B(e, "Constant") };
                    break;
                case "Ole":
                    ent = new Ole2Frame { LinkPath = A(e, "Path"), Type = B(e, "Link") ? Ole2Frame.ItemType.Link : Ole2Frame.ItemType.Embedded };
                    break;
                case "Table":
                    var t = new Table(Block(A(e, "Block"))) { DataLinkName = (string)e.Attribute("DataLink") };
                    t.data = e.Elements("Row").Select(r => r.Elements("Cell").Select(c => c.Value).ToArray()).ToList();
                    int n = t.Columns.Count;
                    t.data = t.data.Select(r => r.Concat(Enumerable.Repeat("", n - r.Length)).ToArray()).ToList();
                    ent = t;
                    break;
                case "Insert":
                    ent = new BlockReference(new Point3d(D(e, "X", 0), D(e, "Y", 0), 0), Block(A(e, "Block")));
                    break;
            }
            if (ent == null || (ent is BlockReference br0 && br0.BlockTableRecord.IsNull)) return;
            ent.XDataFromXml(e);
            space.AppendEntity(ent);
            if (ent is BlockReference br && !(ent is Table))
                foreach (XElement a in e.Elements("Attribute"))
                    br.AttributeCollection.AppendAttribute(new AttributeReference { Tag = A(a, "Tag"), TextString = A(a, "Text"), Height = D(a, "Height", 2.5),
                        WidthFactor = D(a, "WidthFactor", 1.0), Position = br.Position });
        }

        internal static XElement EntityToXml(Entity ent)
        {
            XElement e = null;
            switch (ent)
            {
                case AttributeDefinition d:
                    e = new XElement("AttributeDefinition", new XAttribute("Tag", d.Tag), new XAttribute("Text", d.TextString), new XAttribute("Height", S(d.Height)));
                    if (d.Prompt.Length > 0) e.Add(new XAttribute("Prompt", d.Prompt));
                    if (d.Constant) e.Add(new XAttribute("Constant", "true"));
                    break;
                case Ole2Frame o:
                    e = new XElement("Ole", new XAttribute("Path", o.LinkPath), new XAttribute("Link", o.Type == Ole2Frame.ItemType.Link ? "true" : "false"));
                    break;
                case Table t:
                    e = new XElement("Table", new XAttribute("Block", t.Name), t.data.Select(r => new XElement("Row", r.Select(c => new XElement("Cell", c)))));
                    if (t.DataLinkName != null) e.Add(new XAttribute("DataLink", t.DataLinkName));
                    break;
                case BlockReference r:
                    e = new XElement("Insert", new XAttribute("Block", r.Name), new XAttribute("X", S(r.Position.X)), new XAttribute("Y", S(r.Position.Y)),
                        r.AttributeCollection.ids.Select(i => (AttributeReference)r.db.Lookup(i.Handle)).Where(a => !a.IsErased).Select(a =>
                            new XElement("Attribute", new XAttribute("Tag", a.Tag), new XAttribute("Text", a.TextString), new XAttribute("Height", S(a.Height)), new XAttribute("WidthFactor", S(a.WidthFactor)))));
                    break;
            }
            e?.Add(ent.XDataToXml());
            return e;
        }

        internal static XElement Save(Database db, DwgVersion version, bool dxf)
        {
            var s = db.SummaryInfo;
            var root = new XElement("Drawing", new XAttribute("Version", version.ToString()), new XAttribute("CurrentLayout", db.CurrentLayoutName));
            if (dxf) root.Add(new XAttribute("Format", "DXF"));
            var summary = new XElement("Summary", new XAttribute("Author", s.Author), new XAttribute("Comments", s.Comments), new XAttribute("HyperlinkBase", s.HyperlinkBase),
                new XAttribute("Keywords", s.Keywords), new XAttribute("LastSavedBy", s.LastSavedBy), new XAttribute("RevisionNumber", s.RevisionNumber),
                new XAttribute("Subject", s.Subject), new XAttribute("Title", s.Title));
            foreach (DictionaryEntry c in s.custom) summary.Add(new XElement("Custom", new XAttribute("Name", c.Key), new XAttribute("Value", Convert.ToString(c.Value))));
            root.Add(summary);
            foreach (SymbolTableRecord r in ((RegAppTable)db.RegAppTableId.GetObject(OpenMode.ForRead)).Live.Where(r => r.Name != "ACAD"))
                root.Add(new XElement("RegApp", new XAttribute("Name", r.Name)));
            foreach (BlockTableRecord b in db.Records().Where(b => !b.IsLayout))
            {
                if (b.IsFromExternalReference) root.Add(new XElement("Xref", new XAttribute("Name", b.Name), new XAttribute("Path", b.PathName)));
                else
                {
                    var be = new XElement("Block", new XAttribute("Name", b.Name), b.Entities.Select(EntityToXml));
                    if (b.IsDynamicBlock) be.Add(new XAttribute("Dynamic", "true"));
                    root.Add(be);
                }
            }
            if (!RasterImageDef.GetImageDictionary(db).IsNull)
                foreach (var e in db.NamedDictionary("ACAD_IMAGE_DICT").GetEnumeratorList())
                {
                    var i = (RasterImageDef)db.Lookup(e.Value.Handle);
                    root.Add(new XElement("Image", new XAttribute("Name", e.Key), new XAttribute("Path", i.SourceFileName), i.Unloaded ? new XAttribute("Unloaded", "true") : null));
                }
            foreach (Type t in new[] { typeof(PdfDefinition), typeof(DgnDefinition), typeof(DwfDefinition) })
                if (!db.NamedDictionaryId(UnderlayDefinition.GetDictionaryKey(t)).IsNull)
                    foreach (var e in db.NamedDictionary(UnderlayDefinition.GetDictionaryKey(t)).GetEnumeratorList())
                    {
                        var u = (UnderlayDefinition)db.Lookup(e.Value.Handle);
                        root.Add(new XElement("Underlay", new XAttribute("Kind", u.Kind), new XAttribute("Name", e.Key), new XAttribute("Path", u.SourceFileName), u.Unloaded ? new XAttribute("Unloaded", "true") : null));
                    }
            foreach (DataLink d in db.DataLinks()) root.Add(new XElement("DataLink", new XAttribute("Name", d.Name), new XAttribute("Source", d.Source)));
            foreach (Layout l in db.Layouts())
            {
                var space = (BlockTableRecord)db.Lookup(l.BlockTableRecordId.Handle);
                root.Add(new XElement("Layout", new XAttribute("Name", l.LayoutName), new XAttribute("TabOrder", l.TabOrder), l.XDataToXml(), space.Entities.Select(EntityToXml)));
            }
            return root;
        }

        internal static void CopyModelSpace(Database source, Database target, BlockTableRecord block)
        {
            var ms = (BlockTableRecord)SymbolUtilityServices.GetBlockModelSpaceId(source).GetObject(OpenMode.ForRead);
            foreach (Entity e in ms.Entities) { XElement x = EntityToXml(e); if (x != null) AddEntity(target, block, x); }
        }
    }
}
