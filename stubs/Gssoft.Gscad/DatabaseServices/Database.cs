// Stand-in of the GstarCAD managed API (namespace Gssoft.Gscad.DatabaseServices), written for this project: the
// drawing database with handles and ObjectIds, transactions, the default drawing (layer "0", *Model_Space,
// *Paper_Space, layouts) and the drawing file. No DWG reader can be had, so ReadDwgFile/SaveAs read and write the
// stand-in's plain text drawing format (DrawingFile.cs, described in the README).
using System;
using System.Collections.Generic;
using System.IO;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.DatabaseServices
{
    /// <summary>
    /// The CAD's OpenMode also has ForNotify, which this stub lacks.
    /// </summary>
    public enum OpenMode
    {
        ForRead = 0,
        ForWrite = 1,
    }

    public enum DwgVersion
    {
        Current = 29,
        AC1032 = 33,
        Newest = 33,
    }

    public enum PlotType
    {
        Display = 0,
        Extents = 1,
        View = 3,
        Window = 4,
        Layout = 5,
    }

    // A database handle: the object's number in its drawing, printed in hexadecimal as in the CAD.
    public struct Handle
    {
        public long Value { get; }

        public Handle(long value)
        {
            Value = value;
        }

        public override string ToString()
        {
            return Value.ToString("X");
        }
    }

    // An ObjectId names one object of one open database for the session (the CAD's in-memory id).
    public struct ObjectId : IComparable<ObjectId>
    {
        private static readonly Dictionary<long, DBObject> mRegistry = new Dictionary<long, DBObject>();
        private static long mLastId = 0x10000;

        private readonly long mId;

        public ObjectId(IntPtr value)
        {
            mId = value.ToInt64();
        }

        private ObjectId(long id)
        {
            mId = id;
        }

        internal static ObjectId Register(DBObject obj)
        {
            lock (mRegistry)
            {
                mLastId += 8;
                mRegistry[mLastId] = obj;
                return new ObjectId(mLastId);
            }
        }

        internal static void Unregister(ObjectId id)
        {
            lock (mRegistry)
            {
                mRegistry.Remove(id.mId);
            }
        }

        internal DBObject Target
        {
            get
            {
                if (mId == 0) return null;
                lock (mRegistry)
                {
                    mRegistry.TryGetValue(mId, out DBObject obj);
                    return obj;
                }
            }
        }

        public static ObjectId Null { get { return new ObjectId(0L); } }

        public bool IsNull { get { return mId == 0; } }

        public bool IsValid { get { return Target != null; } }

        public bool IsErased { get { DBObject o = Target; return o != null && o.IsErased; } }

        public Database Database { get { return Target?.Database; } }

        public DBObject GetObject(OpenMode mode)
        {
            return GetObject(mode, false);
        }

        /// <summary>
        /// The mode is ignored here. Opening for write takes no lock and does no locked-layer
        /// check, whereas the CAD throws eOnLockedLayer when an entity on a locked layer is opened
        /// for write.
        /// </summary>
        public DBObject GetObject(OpenMode mode, bool openErased)
        {
            DBObject obj = Target;
            if (obj == null) throw new Exception(mId == 0 ? "eNullObjectId" : "eInvalidInput");
            if (obj.IsErased && !openErased) throw new Exception("eWasErased");
            return obj;
        }

        public int CompareTo(ObjectId other)
        {
            return mId.CompareTo(other.mId);
        }

        public override bool Equals(object obj)
        {
            return obj is ObjectId other && other.mId == mId;
        }

        public override int GetHashCode()
        {
            return mId.GetHashCode();
        }

        public static bool operator ==(ObjectId a, ObjectId b)
        {
            return a.mId == b.mId;
        }

        public static bool operator !=(ObjectId a, ObjectId b)
        {
            return a.mId != b.mId;
        }

        public override string ToString()
        {
            return "(" + mId + ")";
        }
    }

    public sealed class Database : DisposableWrapper
    {
        private readonly Dictionary<long, DBObject> mByHandle = new Dictionary<long, DBObject>();
        private long mNextHandle = 1;
        private Point3d? mExtmin;
        private Point3d? mExtmax;

        /// <summary>
        /// noDocument is ignored. With buildDefaultDrawing false, every table id stays
        /// ObjectId.Null until ReadDwgFile, which here builds the default drawing itself before
        /// reading the file.
        /// </summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            TransactionManager = new TransactionManager(this);
            Ucsorg = Point3d.Origin;
            Ucsxdir = new Vector3d(1, 0, 0);
            Ucsydir = new Vector3d(0, 1, 0);
            Filename = "";
            if (buildDefaultDrawing) BuildDefaultDrawing();
        }

        public TransactionManager TransactionManager { get; }
        public ObjectId BlockTableId { get; private set; }
        public ObjectId LayerTableId { get; private set; }
        public ObjectId LinetypeTableId { get; private set; }
        public ObjectId TextStyleTableId { get; private set; }
        public ObjectId ViewportTableId { get; private set; }
        public ObjectId NamedObjectsDictionaryId { get; private set; }
        public ObjectId LayoutDictionaryId { get; private set; }
        public ObjectId LayerZero { get; private set; }
        public ObjectId Clayer { get; set; }
        public string Filename { get; internal set; }
        public Point3d Ucsorg { get; set; }
        public Vector3d Ucsxdir { get; set; }
        public Vector3d Ucsydir { get; set; }

        // The drawing extents: as stored in the file, else computed from the model space entities; an empty drawing
        // reports the CAD's inverted extents (1e20, -1e20).
        public Point3d Extmin
        {
            get { return mExtmin ?? ComputeExtents(true); }
            set { mExtmin = value; }
        }

        public Point3d Extmax
        {
            get { return mExtmax ?? ComputeExtents(false); }
            set { mExtmax = value; }
        }

        internal ObjectId ModelSpaceId { get { return BlockTable?.GetRecordId(BlockTableRecord.ModelSpace) ?? ObjectId.Null; } }

        internal BlockTable BlockTable { get { return BlockTableId.Target as BlockTable; } }
        internal LayerTable LayerTable { get { return LayerTableId.Target as LayerTable; } }
        internal LinetypeTable LinetypeTable { get { return LinetypeTableId.Target as LinetypeTable; } }
        internal TextStyleTable TextStyleTable { get { return TextStyleTableId.Target as TextStyleTable; } }

        private Point3d ComputeExtents(bool min)
        {
            BlockTableRecord ms = ModelSpaceId.Target as BlockTableRecord;
            Extents3d? ext = ms?.ComputeExtents(Matrix3d.Identity);
            if (ext == null) return min ? new Point3d(1e20, 1e20, 1e20) : new Point3d(-1e20, -1e20, -1e20);
            return min ? ext.Value.MinPoint : ext.Value.MaxPoint;
        }

        // Gives the object a handle and an ObjectId in this database.
        internal ObjectId AddObject(DBObject obj, ObjectId owner)
        {
            if (obj.Database != null && !obj.ObjectId.IsNull) throw new Exception("eAlreadyInDb");
            long handle = obj.PresetHandle != 0 && !mByHandle.ContainsKey(obj.PresetHandle) ? obj.PresetHandle : mNextHandle;
            if (handle >= mNextHandle) mNextHandle = handle + 1;
            obj.PresetHandle = 0;
            mByHandle[handle] = obj;
            obj.Attach(this, new Handle(handle), ObjectId.Register(obj), owner);
            return obj.ObjectId;
        }

        /// <summary>
        /// createIfNotFound and identifier are ignored, and an unknown handle gives ObjectId.Null.
        /// The CAD creates an id for an unknown handle when createIfNotFound is true.
        /// </summary>
        public ObjectId GetObjectId(bool createIfNotFound, Handle objHandle, int identifier)
        {
            return mByHandle.TryGetValue(objHandle.Value, out DBObject obj) ? obj.ObjectId : ObjectId.Null;
        }

        private void Clear()
        {
            foreach (DBObject obj in mByHandle.Values) ObjectId.Unregister(obj.ObjectId);
            mByHandle.Clear();
            mNextHandle = 1;
            mExtmin = mExtmax = null;
        }

        // The CAD's new empty drawing: symbol tables, layer "0", linetypes, *Model_Space and *Paper_Space with their
        // layouts "Model" and "Layout1", the *Active viewport.
        internal void BuildDefaultDrawing()
        {
            BlockTableId = AddObject(new BlockTable(), ObjectId.Null);
            LayerTableId = AddObject(new LayerTable(), ObjectId.Null);
            TextStyleTableId = AddObject(new TextStyleTable(), ObjectId.Null);
            LinetypeTableId = AddObject(new LinetypeTable(), ObjectId.Null);
            ViewportTableId = AddObject(new ViewportTable(), ObjectId.Null);
            NamedObjectsDictionaryId = AddObject(new DBDictionary(), ObjectId.Null);
            LayoutDictionaryId = AddObject(new DBDictionary(), NamedObjectsDictionaryId);
            ((DBDictionary)NamedObjectsDictionaryId.Target).SetAt("ACAD_LAYOUT", LayoutDictionaryId);
            LayerZero = LayerTable.Add(new LayerTableRecord { Name = "0" });
            Clayer = LayerZero;
            LinetypeTable.Add(new LinetypeTableRecord { Name = "ByBlock" });
            LinetypeTable.Add(new LinetypeTableRecord { Name = "ByLayer" });
            LinetypeTable.Add(new LinetypeTableRecord { Name = "Continuous" });
            TextStyleTable.Add(new TextStyleTableRecord { Name = "Standard" });
            ViewportTable.Add(new ViewportTableRecord { Name = "*Active" });
            ObjectId ms = BlockTable.Add(new BlockTableRecord { Name = BlockTableRecord.ModelSpace });
            ObjectId ps = BlockTable.Add(new BlockTableRecord { Name = BlockTableRecord.PaperSpace });
            AddLayout("Model", ms, 0);
            AddLayout("Layout1", ps, 1);
        }

        internal ViewportTable ViewportTable { get { return ViewportTableId.Target as ViewportTable; } }

        internal ObjectId AddLayout(string name, ObjectId btrId, int tabOrder)
        {
            Layout layout = new Layout { LayoutName = name, BlockTableRecordId = btrId, TabOrder = tabOrder };
            DBDictionary dict = (DBDictionary)LayoutDictionaryId.Target;
            ObjectId id = dict.SetAt(name, layout);
            ((BlockTableRecord)btrId.Target).LayoutId = id;
            return id;
        }

        public void ReadDwgFile(string fileName, FileShare mode, bool allowCPConversion, string password)
        {
            if (!File.Exists(fileName)) throw new Exception("eFileNotFound: " + fileName);
            Clear();
            BuildDefaultDrawing();
            DrawingFile.Read(this, fileName);
            Filename = Path.GetFullPath(fileName);
        }

        /// <summary>
        /// The body is empty. In the CAD, this call loads the rest of the drawing into memory and,
        /// with closeFile true, releases the file. Here ReadDwgFile has already read the whole
        /// file.
        /// </summary>
        public void CloseInput(bool closeFile)
        {
        }

        /// <summary>
        /// version is ignored: the same text format is written whatever version is asked for.
        /// </summary>
        public void SaveAs(string fileName, DwgVersion version)
        {
            DrawingFile.Write(this, fileName);
            Filename = Path.GetFullPath(fileName);
        }

        protected override void DeleteUnmanagedObject()
        {
            if (HostApplicationServices.WorkingDatabase == this) HostApplicationServices.WorkingDatabase = null;
            // The objects of a closed drawing are gone: their ObjectIds stop being valid.
            Clear();
        }
    }

    public abstract class HostApplicationServices
    {
        private static Database mWorking;

        // The database commands work on; when none was set it is the active document's.
        public static Database WorkingDatabase
        {
            get
            {
                if (mWorking != null && mWorking.IsDisposed) mWorking = null;
                return mWorking ?? ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument?.Database;
            }
            set
            {
                mWorking = value;
            }
        }
    }

    public class TransactionManager : RXObject
    {
        private readonly Database mDatabase;
        private readonly List<Transaction> mOpen = new List<Transaction>();

        internal TransactionManager(Database db)
        {
            mDatabase = db;
        }

        public Transaction StartTransaction()
        {
            Transaction tr = new Transaction(this);
            mOpen.Add(tr);
            return tr;
        }

        internal void Ended(Transaction tr)
        {
            mOpen.Remove(tr);
        }
    }

    // Objects are changed in place; Abort (or Dispose without Commit) erases the objects added to the
    // database through this transaction.
    public class Transaction : DisposableWrapper
    {
        private readonly TransactionManager mManager;
        private readonly List<DBObject> mNew = new List<DBObject>();
        private bool mEnded;

        internal Transaction(TransactionManager manager)
        {
            mManager = manager;
        }

        public DBObject GetObject(ObjectId id, OpenMode mode)
        {
            return GetObject(id, mode, false);
        }

        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased)
        {
            if (mEnded) throw new Exception("eNoActiveTransactions");
            return id.GetObject(mode, openErased);
        }

        public void AddNewlyCreatedDBObject(DBObject obj, bool add)
        {
            if (obj.Database == null) throw new Exception("eNoDatabase");
            if (add) mNew.Add(obj);
            else obj.Erase();
        }

        public void Commit()
        {
            mNew.Clear();
            End();
        }

        /// <summary>
        /// Only objects added through this transaction are erased, and changes made to objects that
        /// already existed stay in place. A CAD transaction's Abort also rolls those changes back.
        /// </summary>
        public void Abort()
        {
            foreach (DBObject obj in mNew)
            {
                if (!obj.IsErased) obj.Erase();
            }
            mNew.Clear();
            End();
        }

        private void End()
        {
            if (mEnded) return;
            mEnded = true;
            mManager.Ended(this);
        }

        protected override void DeleteUnmanagedObject()
        {
            if (!mEnded) Abort();
        }
    }
}
