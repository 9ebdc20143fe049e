// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.DatabaseServices, the drawing's
// in-memory database: objects with handles and ObjectIds, transactions that open them, the text
// styles, model space, text entities, the view record, the layouts' events and the host's paths.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>A database object's handle: a number unique in the drawing, never reused.</summary>
    public struct Handle
    {
        readonly long value;

        public Handle(long value)
        {
            this.value = value;
        }

        public long Value { get { return value; } }

        public static bool operator ==(Handle a, Handle b) { return a.value == b.value; }
        public static bool operator !=(Handle a, Handle b) { return a.value != b.value; }
        public override bool Equals(object obj) { return obj is Handle && ((Handle)obj).value == value; }
        public override int GetHashCode() { return value.GetHashCode(); }
        public override string ToString() { return value.ToString("X"); }
    }

    /// <summary>
    /// Names an object of the open drawing for this session; its number is the object's handle, so
    /// an id rebuilt from OldIdPtr finds the same object.
    /// </summary>
    public struct ObjectId
    {
        readonly long id;

        public ObjectId(IntPtr oldId)
        {
            id = oldId.ToInt64();
        }

        internal ObjectId(long id)
        {
            this.id = id;
        }

        public static ObjectId Null { get { return new ObjectId(0L); } }

        public bool IsNull { get { return id == 0; } }

        /// <summary>True while the object exists in the drawing (erased or not).</summary>
        public bool IsValid { get { return Database.Find(id) != null; } }

        public bool IsErased
        {
            get
            {
                DBObject o = Database.Find(id);
                return o != null && o.IsErased;
            }
        }

        public Handle Handle { get { return new Handle(id); } }

        public IntPtr OldIdPtr { get { return new IntPtr(id); } }

        public static bool operator ==(ObjectId a, ObjectId b) { return a.id == b.id; }
        public static bool operator !=(ObjectId a, ObjectId b) { return a.id != b.id; }
        public override bool Equals(object obj) { return obj is ObjectId && ((ObjectId)obj).id == id; }
        public override int GetHashCode() { return id.GetHashCode(); }
        public override string ToString() { return "(" + id + ")"; }
    }

    public class ObjectIdCollection : CollectionBase
    {
        public ObjectIdCollection() { }

        public ObjectIdCollection(ObjectId[] ids)
        {
            foreach (ObjectId id in ids)
                Add(id);
        }

        public ObjectId this[int index]
        {
            get { return (ObjectId)List[index]; }
            set { List[index] = value; }
        }

        public int Add(ObjectId id) { return List.Add(id); }

        public void CopyTo(ObjectId[] array, int index) { List.CopyTo(array, index); }
    }

    public enum OpenMode
    {
        ForRead = 0,
        ForWrite = 1,
    }

    /// <summary>An object of the database (or, before it is added, of no database).</summary>
    public abstract class DBObject : IDisposable
    {
        internal long id;
        internal Database database;
        internal bool writeEnabled = true;

        public ObjectId ObjectId { get { return new ObjectId(id); } }
        public Handle Handle { get { return new Handle(id); } }
        public Database Database { get { return database; } }
        public bool IsErased { get; private set; }

        /// <summary>True when opened for write, or while the object is not in a database.</summary>
        public bool IsWriteEnabled { get { return writeEnabled || database == null; } }

        public void Erase() { Erase(true); }

        public void Erase(bool erasing) { IsErased = erasing; }

        /// <summary>Objects live in memory: closing one keeps it.</summary>
        public void Dispose() { }
    }

    public abstract class Entity : DBObject
    {
        /// <summary>The class's id: a GUID made from the class name, the same in every session.</summary>
        public Guid ClassID
        {
            get
            {
                using (MD5 md5 = MD5.Create())
                    return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(GetType().FullName)));
            }
        }

        /// <summary>Whether a pick at the point finds this entity; text is found at its insertion point.</summary>
        internal virtual bool IsHitBy(Point3d point, double aperture) { return false; }

        /// <summary>The lowest and highest corners of the entity (for Window and Crossing); false when it has none.</summary>
        internal virtual bool GetExtents(out Point3d min, out Point3d max)
        {
            min = max = new Point3d();
            return false;
        }
    }

    public enum AttachmentPoint
    {
        TopLeft = 1,
        BaseLeft = 10,
    }

    public enum LineSpacingStyle
    {
        AtLeast = 1,
    }

    public enum FlowDirection
    {
        LeftToRight = 1,
    }

    public enum AnnotativeStates
    {
        NotApplicable = 0,
    }

    public enum ColumnType
    {
        NoColumns = 0,
    }

    /// <summary>Multi-line text: its contents, place, size, style, columns and background.</summary>
    public class MText : Entity
    {
        public MText()
        {
            TextHeight = 2.5;
            Attachment = AttachmentPoint.TopLeft;
            LineSpacingFactor = 1.0;
            LineSpacingStyle = LineSpacingStyle.AtLeast;
            FlowDirection = FlowDirection.LeftToRight;
            ColumnCount = 1;
            BackgroundScaleFactor = 1.5;
            Contents = "";
        }

        public string Contents { get; set; }
        public Point3d Location { get; set; }
        public double TextHeight { get; set; }
        public double Rotation { get; set; }
        public ObjectId TextStyleId { get; set; }
        public string TextStyleName { get { return TextStyleTable.NameOf(TextStyleId); } }
        public double Width { get; set; }
        public double Height { get; set; }
        public AttachmentPoint Attachment { get; set; }
        public double LineSpaceDistance { get; set; }
        public double LineSpacingFactor { get; set; }
        public LineSpacingStyle LineSpacingStyle { get; set; }
        public FlowDirection FlowDirection { get; set; }
        public AnnotativeStates Annotative { get; set; }
        public ColumnType ColumnType { get; set; }
        public int ColumnCount { get; set; }
        public bool ColumnFlowReversed { get; set; }
        public double ColumnGutterWidth { get; set; }
        public double ColumnWidth { get; set; }
        public bool BackgroundFill { get; set; }
        public bool UseBackgroundColor { get; set; }
        public double BackgroundScaleFactor { get; set; }
        public Color BackgroundFillColor { get; set; }

        /// <summary>The contents; the stand-in keeps no fields apart from the text.</summary>
        public string getMTextWithFieldCodes() { return Contents; }

        internal override bool IsHitBy(Point3d point, double aperture) { return Location.DistanceTo(point) <= aperture; }
    }

    /// <summary>Single-line text.</summary>
    public class DBText : Entity
    {
        public DBText()
        {
            Height = 2.5;
            Justify = AttachmentPoint.BaseLeft;
            TextString = "";
        }

        public string TextString { get; set; }
        public Point3d Position { get; set; }
        public Point3d AlignmentPoint { get; set; }
        public double Height { get; set; }
        public double Rotation { get; set; }
        public ObjectId TextStyleId { get; set; }
        public string TextStyleName { get { return TextStyleTable.NameOf(TextStyleId); } }
        public AttachmentPoint Justify { get; set; }

        public string getTextWithFieldCodes() { return TextString; }

        internal override bool IsHitBy(Point3d point, double aperture) { return Position.DistanceTo(point) <= aperture; }
    }

    /// <summary>A named record of a table (text style, block).</summary>
    public abstract class SymbolTableRecord : DBObject
    {
        public string Name { get; set; }
    }

    /// <summary>A table of named records, found by name in any case.</summary>
    public abstract class SymbolTable : DBObject
    {
        internal readonly Dictionary<string, ObjectId> records = new Dictionary<string, ObjectId>(StringComparer.OrdinalIgnoreCase);

        public bool Has(string name) { return name != null && records.ContainsKey(name); }

        /// <summary>The record's id; a name the table lacks throws.</summary>
        public ObjectId this[string name]
        {
            get
            {
                ObjectId id;
                if (name == null || !records.TryGetValue(name, out id))
                    throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput);
                return id;
            }
        }

        /// <summary>Adds the record to the table and to the table's database.</summary>
        public ObjectId Add(SymbolTableRecord record)
        {
            database.Add(record);
            records[record.Name] = record.ObjectId;
            return record.ObjectId;
        }
    }

    public class TextStyleTable : SymbolTable
    {
        internal static string NameOf(ObjectId id)
        {
            var record = Database.Find(id.OldIdPtr.ToInt64()) as SymbolTableRecord;
            return record == null ? null : record.Name;
        }
    }

    public class TextStyleTableRecord : SymbolTableRecord
    {
    }

    public class BlockTable : SymbolTable
    {
        public const string ModelSpace = "*Model_Space";
    }

    /// <summary>A block: model space, the one block of the drawing.</summary>
    public class BlockTableRecord : SymbolTableRecord
    {
        /// <summary>Adds the entity to the database (model space), giving it its handle.</summary>
        public ObjectId AppendEntity(Entity entity)
        {
            return database.Add(entity);
        }
    }

    public enum ViewTableRecordRenderMode
    {
        Optimized2D = 0,
    }

    /// <summary>A view: its centre and size on screen, its direction, lens, clipping and render mode.</summary>
    public class ViewTableRecord : SymbolTableRecord
    {
        public ViewTableRecord()
        {
            Height = 10.0;
            Width = 10.0;
            CenterPoint = new Point2d(5.0, 5.0);
            ViewDirection = new Vector3d(0, 0, 1);
            LensLength = 50.0;
        }

        public double Height { get; set; }
        public double Width { get; set; }
        public Point2d CenterPoint { get; set; }
        public Point3d Target { get; set; }
        public Vector3d ViewDirection { get; set; }
        public double ViewTwist { get; set; }
        public double LensLength { get; set; }
        public double FrontClipDistance { get; set; }
        public double BackClipDistance { get; set; }
        public bool PerspectiveEnabled { get; set; }
        public bool FrontClipEnabled { get; set; }
        public bool BackClipEnabled { get; set; }
        public bool FrontClipAtEye { get; set; }
        public ViewTableRecordRenderMode RenderMode { get; set; }
        public bool IsPaperspaceView { get; set; }

        internal void CopyFrom(ViewTableRecord view)
        {
            Height = view.Height;
            Width = view.Width;
            CenterPoint = view.CenterPoint;
            Target = view.Target;
            ViewDirection = view.ViewDirection;
            ViewTwist = view.ViewTwist;
            LensLength = view.LensLength;
            FrontClipDistance = view.FrontClipDistance;
            BackClipDistance = view.BackClipDistance;
            PerspectiveEnabled = view.PerspectiveEnabled;
            FrontClipEnabled = view.FrontClipEnabled;
            BackClipEnabled = view.BackClipEnabled;
            FrontClipAtEye = view.FrontClipAtEye;
            RenderMode = view.RenderMode;
            IsPaperspaceView = view.IsPaperspaceView;
        }
    }

    public enum SubentityType
    {
        Null = 0,
    }

    public struct SubentityId
    {
        readonly SubentityType type;
        readonly IntPtr index;

        public SubentityId(SubentityType type, IntPtr index)
        {
            this.type = type;
            this.index = index;
        }

        public SubentityType Type { get { return type; } }
        public IntPtr IndexPtr { get { return index; } }
    }

    /// <summary>A subentity: the path of objects down to it and its id.</summary>
    public struct FullSubentityPath
    {
        readonly ObjectId[] ids;
        readonly SubentityId subentId;

        public FullSubentityPath(ObjectId[] objectIds, SubentityId subentId)
        {
            ids = objectIds == null ? new ObjectId[0] : (ObjectId[])objectIds.Clone();
            this.subentId = subentId;
        }

        public ObjectId[] GetObjectIds() { return ids == null ? new ObjectId[0] : (ObjectId[])ids.Clone(); }

        public SubentityId SubentId { get { return subentId; } }
    }

    /// <summary>
    /// A drawing's objects by handle, its text styles and its model space. Handles count up from 1
    /// in the order objects are added.
    /// </summary>
    public class Database : IDisposable
    {
        /// <summary>Every object of every database, by handle (there is one open drawing).</summary>
        static readonly SortedDictionary<long, DBObject> objects = new SortedDictionary<long, DBObject>();
        static long lastHandle;

        readonly TransactionManager transactionManager;
        readonly ObjectId textStyleTableId, modelSpaceId;

        public Database()
        {
            transactionManager = new TransactionManager(this);
            var styles = new TextStyleTable();
            textStyleTableId = Add(styles);
            Textstyle = styles.Add(new TextStyleTableRecord { Name = "Standard" });
            var blocks = new BlockTable();
            Add(blocks);
            modelSpaceId = blocks.Add(new BlockTableRecord { Name = BlockTable.ModelSpace });
        }

        public TransactionManager TransactionManager { get { return transactionManager; } }
        public ObjectId TextStyleTableId { get { return textStyleTableId; } }

        /// <summary>The block entities are added to: model space.</summary>
        public ObjectId CurrentSpaceId { get { return modelSpaceId; } }

        /// <summary>The current text style.</summary>
        public ObjectId Textstyle { get; set; }

        /// <summary>The id of the object with this handle, or ObjectId.Null when there is none.</summary>
        public ObjectId GetObjectId(bool createIfNotFound, Handle objHandle, int identifier)
        {
            DBObject o = Find(objHandle.Value);
            return o != null && o.database == this ? o.ObjectId : ObjectId.Null;
        }

        /// <summary>The entities of model space, oldest first.</summary>
        internal IEnumerable<Entity> Entities
        {
            get
            {
                foreach (DBObject o in objects.Values)
                {
                    var entity = o as Entity;
                    if (entity != null && entity.database == this)
                        yield return entity;
                }
            }
        }

        internal ObjectId Add(DBObject o)
        {
            if (o.database != null)
                throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput);
            o.id = ++lastHandle;
            o.database = this;
            objects[o.id] = o;
            return o.ObjectId;
        }

        internal static DBObject Find(long id)
        {
            DBObject o;
            return id != 0 && objects.TryGetValue(id, out o) ? o : null;
        }

        public void Dispose() { }
    }

    public class TransactionManager
    {
        readonly Database database;

        internal TransactionManager(Database database)
        {
            this.database = database;
        }

        public Transaction StartTransaction() { return new Transaction(database); }
    }

    /// <summary>
    /// Opens objects of the database. The objects live in memory, so a change shows at once;
    /// Commit and Dispose end the transaction.
    /// </summary>
    public class Transaction : IDisposable
    {
        readonly Database database;

        internal Transaction(Database database)
        {
            this.database = database;
        }

        public DBObject GetObject(ObjectId id, OpenMode mode) { return GetObject(id, mode, false, false); }

        /// <summary>The object; a null, unknown or (unless openErased) erased id throws.</summary>
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer)
        {
            DBObject o = Database.Find(id.OldIdPtr.ToInt64());
            if (o == null || (o.IsErased && !openErased))
                throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput);
            o.writeEnabled = mode == OpenMode.ForWrite;
            return o;
        }

        /// <summary>Nothing to do: the object was added to the database when it was appended.</summary>
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) { }

        public void Commit() { }

        public void Dispose() { }
    }

    public delegate void LayoutEventHandler(object sender, LayoutEventArgs e);
    public delegate void LayoutCopiedEventHandler(object sender, LayoutCopiedEventArgs e);
    public delegate void LayoutRenamedEventHandler(object sender, LayoutRenamedEventArgs e);
    public delegate void PlotStyleTableChangedEventHandler(object sender, PlotStyleTableChangedEventArgs e);

    public class LayoutEventArgs : EventArgs
    {
        public LayoutEventArgs(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    public class LayoutCopiedEventArgs : LayoutEventArgs
    {
        public LayoutCopiedEventArgs(string name, string newName) : base(name)
        {
            NewName = newName;
        }

        public string NewName { get; private set; }
    }

    public class LayoutRenamedEventArgs : LayoutEventArgs
    {
        public LayoutRenamedEventArgs(string name, string newName) : base(name)
        {
            NewName = newName;
        }

        public string NewName { get; private set; }
    }

    public class PlotStyleTableChangedEventArgs : EventArgs
    {
        public PlotStyleTableChangedEventArgs(string newName)
        {
            NewName = newName;
        }

        public string NewName { get; private set; }
    }

    /// <summary>
    /// The layouts' events. The host's layout commands raise them through the Raise... helpers, in
    /// the order "to be" event, change, event.
    /// </summary>
    public class LayoutManager
    {
        static readonly LayoutManager current = new LayoutManager();

        public static LayoutManager Current { get { return current; } }

        public event LayoutEventHandler LayoutCreated;
        public event LayoutEventHandler LayoutSwitched;
        public event LayoutEventHandler LayoutToBeRemoved;
        public event LayoutEventHandler LayoutRemoved;
        public event LayoutEventHandler LayoutToBeCopied;
        public event LayoutCopiedEventHandler LayoutCopied;
        public event LayoutRenamedEventHandler LayoutToBeRenamed;
        public event LayoutRenamedEventHandler LayoutRenamed;
#pragma warning disable 67 // no command of the host aborts a change, reorders layouts or changes plot styles
        public event LayoutEventHandler AbortLayoutRemoved;
        public event LayoutEventHandler AbortLayoutCopied;
        public event LayoutRenamedEventHandler AbortLayoutRename;
        public event EventHandler LayoutsReordered;
        public event PlotStyleTableChangedEventHandler PlotStyleTableChanged;
#pragma warning restore 67

        internal void RaiseLayoutCreated(string name) { Raise(LayoutCreated, name); }
        internal void RaiseLayoutSwitched(string name) { Raise(LayoutSwitched, name); }
        internal void RaiseLayoutToBeRemoved(string name) { Raise(LayoutToBeRemoved, name); }
        internal void RaiseLayoutRemoved(string name) { Raise(LayoutRemoved, name); }
        internal void RaiseLayoutToBeCopied(string name) { Raise(LayoutToBeCopied, name); }

        internal void RaiseLayoutCopied(string name, string newName)
        {
            var handler = LayoutCopied;
            if (handler != null)
                handler(this, new LayoutCopiedEventArgs(name, newName));
        }

        internal void RaiseLayoutToBeRenamed(string name, string newName) { Raise(LayoutToBeRenamed, name, newName); }
        internal void RaiseLayoutRenamed(string name, string newName) { Raise(LayoutRenamed, name, newName); }

        void Raise(LayoutEventHandler handler, string name)
        {
            if (handler != null)
                handler(this, new LayoutEventArgs(name));
        }

        void Raise(LayoutRenamedEventHandler handler, string name, string newName)
        {
            if (handler != null)
                handler(this, new LayoutRenamedEventArgs(name, newName));
        }
    }

    /// <summary>The host's product, its registry key (HKCU) and its folder for user files.</summary>
    public class HostApplicationServices
    {
        static readonly HostApplicationServices current = new HostApplicationServices();

        public static HostApplicationServices Current { get { return current; } }

        public string Product { get { return "AutoCAD"; } }

        /// <summary>Under HKEY_CURRENT_USER (Mono keeps it in the user's folder).</summary>
        public string UserRegistryProductRootKey { get { return @"Software\Autodesk\AutoCAD\StandIn"; } }

        /// <summary>The user's folder for the host's files: Autodesk/AutoCAD under the application data.</summary>
        public string RoamableRootFolder
        {
            get
            {
                return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Autodesk"), "AutoCAD");
            }
        }
    }
}
