// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: anything that can draw itself through
// the graphics interface. DBObject derives from it and the database's objects override the drawing members.
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.GraphicsInterface
{
    public abstract class Drawable : RXObject
    {
        protected Drawable()
        {
        }

        /// <summary>
        /// Emits the view-independent graphics into wd.Geometry. Returns true when everything was drawn, false when
        /// the caller should also call ViewportDraw. A bare drawable has nothing to draw.
        /// </summary>
        public virtual bool WorldDraw(WorldDraw wd)
        {
            return true;
        }

        /// <summary>Emits the view-dependent graphics; a bare drawable has none.</summary>
        public virtual void ViewportDraw(ViewportDraw vd)
        {
        }

        /// <summary>Pushes the drawable's own traits (layer first, then colour, ...) into traits; returns flags (0).</summary>
        public virtual int SetAttributes(DrawableTraits traits)
        {
            return 0;
        }

        /// <summary>The database id of a persistent drawable; ObjectId.Null for a transient one.</summary>
        public virtual ObjectId Id
        {
            get { return ObjectId.Null; }
        }
    }
}
