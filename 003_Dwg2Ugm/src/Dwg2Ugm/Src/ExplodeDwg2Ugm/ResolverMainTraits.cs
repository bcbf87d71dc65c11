using System;

using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.GraphicsInterface;
using Gssoft.Gscad.Colors;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    /// <summary>
    /// TraitsCs：Implements a concrete traits object
    /// </summary>
    public class ResolverMainTraits : DrawableTraits
    {
        /// <summary>
        /// 空构造
        /// </summary>
        public ResolverMainTraits()
        {
        }

        /// <summary>
        /// mEntityColor：TrueColor 的属性类型的成员，同时，成员对象
        /// </summary>
        private EntityColor mEntityColor = new EntityColor(0, 0, 0);

        /// <summary>
        /// Sets / gets the Transparency attribute for the
        /// current stream
        /// </summary>
        public override Transparency Transparency
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the VisualStyle attribute for the
        /// current stream
        /// </summary>
        public override ObjectId VisualStyle
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the TrueColor attribute for the
        /// current stream
        /// </summary>
        public override EntityColor TrueColor
        {
            get
            {
                return mEntityColor;
            }
            set
            {
                mEntityColor = value;
            }
        }

        /// <summary>
        /// Sets / gets the Thickness attribute for the
        /// current stream
        /// </summary>
        public override double Thickness
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the ShadowFlags attribute for the
        /// current stream
        /// </summary>
        public override ShadowFlags ShadowFlags
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the SelectionOnlyGeometry attribute for the
        /// current stream
        /// </summary>
        public override bool SelectionOnlyGeometry
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the Sectionable attribute for the
        /// current stream
        /// </summary>
        public override bool Sectionable
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the PlotStyleDescriptor attribute for the
        /// current stream
        /// </summary>
        public override PlotStyleDescriptor PlotStyleDescriptor
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the Material attribute for the
        /// current stream
        /// </summary>
        public override ObjectId Material
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the Mapper attribute for the
        /// current stream
        /// </summary>
        public override Mapper Mapper
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the LineWeight attribute for the
        /// current stream
        /// </summary>
        public override LineWeight LineWeight
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the LineTypeScale attribute for the
        /// current stream
        /// </summary>
        public override double LineTypeScale
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the LineType attribute for the
        /// current stream
        /// </summary>
        public override ObjectId LineType
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the Layer attribute for the
        /// current stream
        /// </summary>
        public override ObjectId Layer
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the FillType attribute for the
        /// current stream
        /// </summary>
        public override FillType FillType
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the DrawFlags attribute for the
        /// current stream
        /// </summary>
        public override int DrawFlags
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the Color attribute for the
        /// current stream
        /// </summary>
        public override short Color
        {
            get
            {
                return mEntityColor.ColorIndex;
            }
            set
            {
                // In ACI terms, 256 means ByLayer. The layer's colour is read, which needs an open
                // transaction or database context. If the id does not point to a layer record, the
                // cast gives null and the next line throws.
                if (value == 256)
                {
                    ///随层：取图层颜色
                    if (Layer != ObjectId.Null)
                    {
                        LayerTableRecord lyrTableRecord = this.Layer.GetObject(OpenMode.ForRead) as LayerTableRecord;
                        this.mEntityColor = lyrTableRecord.EntityColor;
                    }
                    else
                    {
                        // If no layer is set, ByLayer falls back to ACI 1.
                        mEntityColor = new EntityColor(ColorMethod.ByAci, 1);
                    }
                }
                else
                {
                    // Any value other than 256, including 0 (ByBlock), is stored directly as an
                    // ACI index.
                    mEntityColor = new EntityColor(ColorMethod.ByAci, (int)value);
                }
            }
        }

        /// <summary>
        /// Other methods overriden here
        /// </summary>
        public override void SetSelectionMarker(IntPtr markerId)
        {
        }

        /// <summary>
        /// SetLayerFlags
        /// </summary>
        protected override void SetLayerFlags(LayerFlags flags)
        {
        }

        /// <summary>
        /// AddLight
        /// </summary>
        public override void AddLight(ObjectId lightId)
        {
        }

        /// <summary>
        /// SetupForEntity
        /// </summary>
        public override void SetupForEntity(Entity entity)
        {
            // The entity pushes its own colour, layer and other properties into this traits object
            // through the setters above.
            entity.SetAttributes(this);
        }

        /// <summary>
        /// Sets / gets the Fill attribute for the
        /// current stream
        /// </summary>
        public override Fill Fill
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the SelectionFlags attribute for the
        /// current stream
        /// </summary>
        public override SelectionFlags SelectionFlags
        {
            get;
            set;
        }

        /// <summary>
        /// Sets / gets the LinePattern attribute for the
        /// current stream
        /// </summary>
        public override Linetype LinePattern
        {
            get;
            set;
        }

        /// <summary>
        /// SetHighlightProperty
        /// </summary>
        public override void SetHighlightProperty(DrawableTraits.HighlightProperty propertyType, object value)
        {
        }

        /// <summary>
        /// GetHighlightProperty
        /// </summary>
        public override object GetHighlightProperty(DrawableTraits.HighlightProperty propertyType)
        {
            return null;
        }


    }
}
