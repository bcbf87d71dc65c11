// Stand-in of the GstarCAD managed API (namespace Gssoft.Gscad.DatabaseServices), written for this project: the
// entity base class with layer, colour, linetype and line weight, and the CAD's part in drawing an entity
// (SetAttributes sets the traits, Layer before Color).
using System;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.GraphicsInterface;

namespace Gssoft.Gscad.DatabaseServices
{
    public enum LineWeight
    {
        ByLineWeightDefault = -3,
        ByBlock = -2,
        ByLayer = -1,
        LineWeight020 = 20,
    }

    public abstract class Entity : DBObject
    {
        private string mLayerName = "0";
        private ObjectId mLayerId;
        private EntityColor mColor = new EntityColor(ColorMethod.ByLayer, 256);

        internal string LinetypeName = "ByLayer";

        public string Layer
        {
            get { return mLayerName; }
            set
            {
                mLayerName = value;
                mLayerId = Database?.LayerTable?.GetRecordId(value) ?? ObjectId.Null;
                if (Database != null && mLayerId.IsNull) throw new Exception("eKeyNotFound: layer " + value);
            }
        }

        public ObjectId LayerId
        {
            get
            {
                if (!mLayerId.IsNull && mLayerId.IsValid) return mLayerId;
                return Database?.LayerTable?.GetRecordId(mLayerName) ?? ObjectId.Null;
            }
            set
            {
                LayerTableRecord ltr = value.Target as LayerTableRecord;
                if (ltr == null) throw new Exception("eInvalidInput: not a layer");
                mLayerId = value;
                mLayerName = ltr.Name;
            }
        }

        public void SetLayerId(ObjectId newValue, bool allowHidden)
        {
            // The allowHidden argument is ignored in this stub, so this is the same as setting
            // LayerId; in the CAD the argument controls whether a hidden layer may be assigned.
            LayerId = newValue;
        }

        public EntityColor EntityColor { get { return mColor; } }

        public Color Color
        {
            get { return mColor.IsByColor ? Color.FromRgb(mColor.Red, mColor.Green, mColor.Blue) : Color.FromColorIndex(mColor.ColorMethod, mColor.ColorIndex); }
            set { mColor = value.EntityColor; }
        }

        // ACI colour: 256 = ByLayer, 0 = ByBlock.
        public int ColorIndex
        {
            get { return mColor.IsByColor ? 256 : mColor.ColorIndex; }
            set
            {
                mColor = value == 256 ? new EntityColor(ColorMethod.ByLayer, 256) : value == 0 ? new EntityColor(ColorMethod.ByBlock, 0) : new EntityColor(ColorMethod.ByAci, value);
            }
        }

        public string Linetype
        {
            get { return LinetypeName; }
            set { LinetypeName = value; }
        }

        public ObjectId LinetypeId
        {
            get { return Database?.LinetypeTable?.GetRecordId(LinetypeName) ?? ObjectId.Null; }
            set { LinetypeName = (value.Target as LinetypeTableRecord)?.Name ?? "ByLayer"; }
        }

        public double LinetypeScale { get; set; } = 1.0;

        public LineWeight LineWeight { get; set; } = LineWeight.ByLayer;

        public bool Visible { get; set; } = true;

        public string BlockName { get { return (OwnerId.Target as BlockTableRecord)?.Name ?? ""; } }

        internal override void OnAttached()
        {
            // An entity added to another drawing takes the layer of the same name there (layer "0" if absent).
            if (!mLayerId.IsNull && mLayerId.Database != Database) mLayerId = ObjectId.Null;
            if (Database.LayerTable != null && Database.LayerTable.GetRecordId(mLayerName).IsNull) mLayerName = "0";
        }

        public void SetPropertiesFrom(Entity entity)
        {
            mLayerName = entity.mLayerName;
            mLayerId = entity.mLayerId;
            mColor = entity.mColor;
            LinetypeName = entity.LinetypeName;
            LineWeight = entity.LineWeight;
            LinetypeScale = entity.LinetypeScale;
            Visible = entity.Visible;
        }

        public virtual Extents3d GeometricExtents
        {
            get { throw new Exception("eInvalidExtents"); }
        }

        public Extents3d GeometryExtentsBestFit()
        {
            return GeometricExtents;
        }

        public virtual void TransformBy(Matrix3d transform)
        {
            // This stub's base class throws for every transform, so each entity type that must
            // move, rotate or scale needs its own override; in the CAD, TransformBy works on
            // ordinary entities.
            throw new Exception("eNotApplicable");
        }

        // Entities that cannot be exploded throw, as in the CAD (eNotApplicable).
        public virtual void Explode(DBObjectCollection entitySet)
        {
            throw new Exception("eNotApplicable");
        }

        // The traits the CAD sets before drawing an entity: the layer first, because the ByLayer colour is read
        // from the layer.
        public override int SetAttributes(DrawableTraits traits)
        {
            traits.Layer = LayerId;
            traits.Color = (short)ColorIndex;
            if (mColor.IsByColor) traits.TrueColor = mColor;
            traits.LineType = LinetypeId;
            traits.LineWeight = LineWeight;
            return 0;
        }

        internal T CopyProps<T>(T target) where T : Entity
        {
            target.SetPropertiesFrom(this);
            return target;
        }
    }

    public abstract class Curve : Entity
    {
        public virtual Point3d StartPoint { get { throw new Exception("eNotApplicable"); } set { throw new Exception("eNotApplicable"); } }
        public virtual Point3d EndPoint { get { throw new Exception("eNotApplicable"); } set { throw new Exception("eNotApplicable"); } }
        /// <summary>
        /// Fixed values in this stub, 0 here and 1 for EndParam, unless a subclass overrides them;
        /// in the CAD each curve has its own parameter range, for example 0 to 2π for a circle.
        /// </summary>
        public virtual double StartParam { get { return 0; } }
        public virtual double EndParam { get { return 1; } }
        public virtual bool Closed { get { return false; } set { } }
    }
}
