// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: the traits (layer, colour, linetype ...)
// a drawable sets before it emits primitives. Drawable.SetAttributes writes them; the project's traits classes
// store them.
using System;
using Gssoft.Gscad.Colors;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.GraphicsInterface
{
    public abstract class SubEntityTraits : RXObject
    {
        protected SubEntityTraits()
        {
        }

        /// <summary>Layer record id. Set it before Color: a ByLayer colour (256) is looked up on this layer.</summary>
        public abstract ObjectId Layer { get; set; }

        /// <summary>Colour index (0 ByBlock, 1..255, 256 ByLayer).</summary>
        public abstract short Color { get; set; }

        public abstract EntityColor TrueColor { get; set; }
        public abstract ObjectId LineType { get; set; }
        public abstract double LineTypeScale { get; set; }
        public abstract LineWeight LineWeight { get; set; }
        public abstract Transparency Transparency { get; set; }
        public abstract double Thickness { get; set; }
        public abstract Fill Fill { get; set; }
        public abstract FillType FillType { get; set; }
        public abstract int DrawFlags { get; set; }
        public abstract ObjectId Material { get; set; }
        public abstract Mapper Mapper { get; set; }
        public abstract ObjectId VisualStyle { get; set; }
        public abstract PlotStyleDescriptor PlotStyleDescriptor { get; set; }
        public abstract ShadowFlags ShadowFlags { get; set; }
        public abstract bool Sectionable { get; set; }
        public abstract bool SelectionOnlyGeometry { get; set; }
        public abstract void SetSelectionMarker(IntPtr markerId);
    }

    public abstract class DrawableTraits : SubEntityTraits
    {
        public enum HighlightProperty
        {
            Color = 0,
            Linetype = 1,
            LinetypeScale = 2,
            Transparency = 4
        }

        protected DrawableTraits()
        {
        }

        public abstract Linetype LinePattern { get; set; }
        public abstract SelectionFlags SelectionFlags { get; set; }

        /// <summary>Lets the entity push its traits (the project's traits call entity.SetAttributes(this)).</summary>
        public abstract void SetupForEntity(Entity entity);

        public abstract void AddLight(ObjectId lightId);
        public abstract void SetHighlightProperty(HighlightProperty property, object value);
        public abstract object GetHighlightProperty(HighlightProperty property);
        protected abstract void SetLayerFlags(LayerFlags flags);
    }
}
