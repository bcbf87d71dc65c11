// Stand-in of the GstarCAD managed API (namespace Gssoft.Gscad.DatabaseServices), written for this project:
// database objects, symbol tables and their records, dictionaries, layouts, XData and the object collections.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.GraphicsInterface;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.DatabaseServices
{
    public abstract class DBObject : Drawable
    {
        private ResultBuffer mXData;

        // Handle asked for by the drawing file, used when the object is added to a database.
        internal long PresetHandle;

        public Database Database { get; private set; }
        public ObjectId ObjectId { get; private set; }
        public Handle Handle { get; private set; }
        public ObjectId OwnerId { get; internal set; }
        public bool IsErased { get; private set; }
        public ObjectId ExtensionDictionary { get; internal set; }

        public override ObjectId Id { get { return ObjectId; } }

        // The CAD class name; custom objects read from a drawing carry their own.
        internal string ClassNameOverride;

        protected virtual string DxfClassName { get { return "AcDb" + GetType().Name; } }

        public override RXClass GetRXClass()
        {
            return RXClass.GetClass(ClassNameOverride ?? DxfClassName);
        }

        internal void Attach(Database db, Handle handle, ObjectId id, ObjectId owner)
        {
            Database = db;
            Handle = handle;
            ObjectId = id;
            OwnerId = owner;
            OnAttached();
        }

        internal virtual void OnAttached()
        {
        }

        public void Erase()
        {
            Erase(true);
        }

        public void Erase(bool erasing)
        {
            IsErased = erasing;
        }

        public ResultBuffer XData
        {
            get
            {
                return mXData == null ? null : new ResultBuffer(mXData.AsArray());
            }
            set
            {
                if (value == null) { mXData = null; return; }
                // As in the CAD, XData is kept per application: a buffer that starts with a 1001 (application
                // name) replaces that application's part only.
                List<TypedValue> all = mXData == null ? new List<TypedValue>() : mXData.AsArray().ToList();
                // Nothing here checks that the application name is registered in the drawing's
                // application table, whereas the CAD refuses XData under an unregistered name.
                foreach (List<TypedValue> group in SplitByApp(value.AsArray()))
                {
                    string app = group[0].TypeCode == (short)DxfCode.ExtendedDataRegAppName ? group[0].Value as string : null;
                    List<List<TypedValue>> kept = SplitByApp(all.ToArray()).Where(g => app == null || !(g[0].Value as string == app)).ToList();
                    all = kept.SelectMany(g => g).ToList();
                    all.AddRange(group);
                }
                mXData = new ResultBuffer(all.ToArray());
            }
        }

        private static List<List<TypedValue>> SplitByApp(TypedValue[] values)
        {
            List<List<TypedValue>> groups = new List<List<TypedValue>>();
            foreach (TypedValue tv in values)
            {
                if (groups.Count == 0 || tv.TypeCode == (short)DxfCode.ExtendedDataRegAppName) groups.Add(new List<TypedValue>());
                groups[groups.Count - 1].Add(tv);
            }
            return groups;
        }

        public void CreateExtensionDictionary()
        {
            if (!ExtensionDictionary.IsNull) return;
            if (Database == null) throw new Exception("eNoDatabase");
            ExtensionDictionary = Database.AddObject(new DBDictionary(), ObjectId);
        }

        // A copy that is not in any database (the CAD's Clone): same properties, no id or handle.
        public virtual object Clone()
        {
            DBObject copy = (DBObject)MemberwiseClone();
            copy.Database = null;
            copy.ObjectId = ObjectId.Null;
            copy.Handle = new Handle(0);
            copy.OwnerId = ObjectId.Null;
            copy.ExtensionDictionary = ObjectId.Null;
            copy.IsErased = false;
            copy.PresetHandle = 0;
            copy.CopyOwnData();
            return copy;
        }

        // Deep-copies the lists a clone must not share.
        internal virtual void CopyOwnData()
        {
        }

        public override int SetAttributes(DrawableTraits traits)
        {
            return 0;
        }

        public override bool WorldDraw(WorldDraw wd)
        {
            return true;
        }

        public override void ViewportDraw(ViewportDraw vd)
        {
        }

        public override string ToString()
        {
            return GetType().FullName;
        }
    }

    public enum DxfCode : short
    {
        /// <summary>
        /// Only the application-name code is defined in this stub, whereas the CAD's DxfCode names
        /// the full set of group codes.
        /// </summary>
        ExtendedDataRegAppName = 1001,
    }

    public struct TypedValue
    {
        public short TypeCode { get; }
        public object Value { get; }

        public TypedValue(int typeCode, object value)
        {
            TypeCode = (short)typeCode;
            Value = value;
        }

        public override string ToString()
        {
            return "(" + TypeCode + "," + Value + ")";
        }
    }

    public sealed class ResultBuffer : DisposableWrapper, IEnumerable
    {
        private readonly List<TypedValue> mValues = new List<TypedValue>();
        private GCHandle mSelf;

        public ResultBuffer()
        {
        }

        public ResultBuffer(params TypedValue[] values)
        {
            mValues.AddRange(values);
        }

        public void Add(TypedValue value)
        {
            mValues.Add(value);
        }

        public TypedValue[] AsArray()
        {
            return mValues.ToArray();
        }

        /// <summary>
        /// The pointer must be a GCHandle to a ResultBuffer, and autoDelete is ignored, whereas the
        /// CAD's Create wraps the native result-buffer chain at that address.
        /// </summary>
        public static ResultBuffer Create(IntPtr buffer, bool autoDelete)
        {
            if (buffer == IntPtr.Zero) return null;
            ResultBuffer rb = GCHandle.FromIntPtr(buffer).Target as ResultBuffer;
            if (rb == null) throw new Exception("eInvalidInput");
            return rb;
        }

        public IEnumerator GetEnumerator()
        {
            return mValues.GetEnumerator();
        }

        protected override void DeleteUnmanagedObject()
        {
            if (mSelf.IsAllocated) mSelf.Free();
        }
    }

    public sealed class DBObjectCollection : DisposableWrapper, IEnumerable
    {
        private readonly List<DBObject> mItems = new List<DBObject>();

        public DBObjectCollection()
        {
        }

        public int Count { get { return mItems.Count; } }

        public DBObject this[int index] { get { return mItems[index]; } }

        public int Add(DBObject value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    /// <summary>
    /// This stub offers no way to add or remove ids, so every instance stays empty, whereas the
    /// CAD's collection has Add and Remove.
    /// </summary>
    public sealed class ObjectIdCollection : DisposableWrapper, IEnumerable
    {
        private readonly List<ObjectId> mItems = new List<ObjectId>();

        public ObjectIdCollection()
        {
        }

        public int Count { get { return mItems.Count; } }

        public ObjectId this[int index] { get { return mItems[index]; } }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    public struct DBDictionaryEntry
    {
        public string Key { get; }
        public ObjectId Value { get; }

        public DBDictionaryEntry(string key, ObjectId value)
        {
            Key = key;
            Value = value;
        }
    }

    public sealed class DBDictionary : DBObject, IEnumerable<DBDictionaryEntry>
    {
        private readonly List<DBDictionaryEntry> mEntries = new List<DBDictionaryEntry>();

        protected override string DxfClassName { get { return "AcDbDictionary"; } }

        public int Count { get { return mEntries.Count; } }

        public bool Contains(string key)
        {
            return mEntries.Any(e => string.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase));
        }

        public ObjectId GetAt(string key)
        {
            foreach (DBDictionaryEntry e in mEntries)
            {
                if (string.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase)) return e.Value;
            }
            throw new Exception("eKeyNotFound: " + key);
        }

        // Adds the object to the dictionary's database (when it is not in one yet) under the key.
        public ObjectId SetAt(string key, DBObject value)
        {
            if (Database == null) throw new Exception("eNoDatabase");
            ObjectId id = value.Database == null ? Database.AddObject(value, ObjectId) : value.ObjectId;
            value.OwnerId = ObjectId;
            SetAt(key, id);
            return id;
        }

        internal void SetAt(string key, ObjectId id)
        {
            Remove(key);
            mEntries.Add(new DBDictionaryEntry(key, id));
        }

        public void Remove(string key)
        {
            mEntries.RemoveAll(e => string.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase));
        }

        public IEnumerator<DBDictionaryEntry> GetEnumerator()
        {
            return mEntries.Where(e => !e.Value.IsErased).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public abstract class SymbolTable : DBObject, IEnumerable<ObjectId>
    {
        private readonly List<ObjectId> mRecords = new List<ObjectId>();

        protected override string DxfClassName { get { return "AcDb" + GetType().Name; } }

        internal ObjectId GetRecordId(string name)
        {
            foreach (ObjectId id in mRecords)
            {
                SymbolTableRecord r = id.Target as SymbolTableRecord;
                if (r != null && !r.IsErased && string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase)) return id;
            }
            return ObjectId.Null;
        }

        internal IEnumerable<SymbolTableRecord> Records
        {
            get { return mRecords.Select(id => id.Target as SymbolTableRecord).Where(r => r != null && !r.IsErased); }
        }

        public ObjectId this[string key]
        {
            get
            {
                ObjectId id = GetRecordId(key);
                if (id.IsNull) throw new Exception("eKeyNotFound: " + key);
                return id;
            }
        }

        public bool Has(string key)
        {
            return !GetRecordId(key).IsNull;
        }

        public ObjectId Add(SymbolTableRecord value)
        {
            if (Database == null) throw new Exception("eNoDatabase");
            if (string.IsNullOrEmpty(value.Name)) throw new Exception("eInvalidInput: no name");
            if (Has(value.Name)) throw new Exception("eDuplicateRecordName: " + value.Name);
            ObjectId id = Database.AddObject(value, ObjectId);
            mRecords.Add(id);
            return id;
        }

        public IEnumerator<ObjectId> GetEnumerator()
        {
            return mRecords.Where(id => !id.IsErased).ToList().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public sealed class BlockTable : SymbolTable
    {
    }

    public sealed class LayerTable : SymbolTable
    {
    }

    public sealed class LinetypeTable : SymbolTable
    {
    }

    public sealed class TextStyleTable : SymbolTable
    {
    }

    public sealed class ViewportTable : SymbolTable
    {
    }

    public abstract class SymbolTableRecord : DBObject
    {
        public string Name { get; set; }
    }

    public sealed class LayerTableRecord : SymbolTableRecord
    {
        private Color mColor = Color.FromColorIndex(ColorMethod.ByAci, 7);

        public Color Color
        {
            get { return mColor; }
            set { mColor = value; }
        }

        public EntityColor EntityColor { get { return mColor.EntityColor; } }

        public bool IsOff { get; set; }
        public bool IsFrozen { get; set; }
        public bool IsLocked { get; set; }

        // Hidden layers are the anonymous ones whose name starts with '*', as in the CAD.
        public bool IsHidden { get { return Name != null && Name.StartsWith("*"); } }

        public LineWeight LineWeight { get; set; } = LineWeight.ByLineWeightDefault;

        internal string LinetypeName = "Continuous";

        public ObjectId LinetypeObjectId
        {
            get { return Database?.LinetypeTable?.GetRecordId(LinetypeName) ?? ObjectId.Null; }
            set { LinetypeName = (value.Target as LinetypeTableRecord)?.Name ?? "Continuous"; }
        }
    }

    public sealed class LinetypeTableRecord : SymbolTableRecord
    {
    }

    public sealed class TextStyleTableRecord : SymbolTableRecord
    {
        public string FileName { get; set; } = "txt";
        public double TextSize { get; set; }
        public double XScale { get; set; } = 1.0;
    }

    public sealed class ViewportTableRecord : SymbolTableRecord
    {
    }

    public partial class PlotSettings : DBObject
    {
        public string PlotSettingsName { get; set; } = "";
        public bool ModelType { get; internal set; }
    }

    public class Layout : PlotSettings
    {
        private string mName;

        public string LayoutName
        {
            get { return mName; }
            set { mName = value; ModelType = value == "Model"; }
        }

        public ObjectId BlockTableRecordId { get; internal set; }
        public int TabOrder { get; set; }
    }

    public sealed class LayoutManager : RXObject
    {
        private static readonly LayoutManager mCurrent = new LayoutManager();

        private LayoutManager()
        {
        }

        public static LayoutManager Current { get { return mCurrent; } }
    }

    namespace Filters
    {
        public abstract class Filter : DBObject
        {
        }

        // An XCLIP boundary (ACAD_FILTER/SPATIAL in a block reference's extension dictionary): the clip polygon in
        // the block's coordinates, kept also as XData the way the CAD lays out its DXF codes (10 points, 280 flags).
        public sealed class SpatialFilter : Filter
        {
            internal List<Point2d> Points = new List<Point2d>();
            internal bool Inverted;

            public void SetPoints(IEnumerable<Point2d> points, bool inverted)
            {
                Points = points.ToList();
                Inverted = inverted;
            }
        }
    }
}
