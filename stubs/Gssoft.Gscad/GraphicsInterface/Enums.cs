// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: the enumerations of the graphics
// interface. The project names only a few values; the others give each enum a meaningful range.
namespace Gssoft.Gscad.GraphicsInterface
{
    /// <summary>How an arc primitive is closed.</summary>
    public enum ArcType
    {
        ArcSimple = 0,
        ArcSector = 1,
        ArcChord = 2
    }

    /// <summary>Which tessellation deviation is asked for.</summary>
    public enum DeviationType
    {
        MaxDevForCircle = 0,
        MaxDevForCurve = 1,
        MaxDevForBoundary = 2,
        MaxDevForIsoline = 3,
        MaxDevForFacet = 4
    }

    /// <summary>Why the graphics are generated.</summary>
    public enum RegenType
    {
        StandardDisplay = 0,
        ForExplode = 3
    }

    public enum DrawableFlags
    {
        None = 0
    }

    public enum MetafileType
    {
        None = 0
    }

    public enum Fill
    {
        FillAlways = 1,
        FillNever = 2
    }

    public enum FillType
    {
        FillAlways = 1,
        FillNever = 2
    }

    public enum ImageOrg
    {
        Gray = 3
    }

    public enum ImageSource
    {
    }

    public enum LayerFlags
    {
        None = 0,
        Off = 1,
        Locked = 4
    }

    public enum Linetype
    {
        Solid = 0
    }

    public enum OrientationBehavior
    {
    }

    public enum PositionBehavior
    {
    }

    public enum ScaleBehavior
    {
    }

    public enum SelectionFlags
    {
        Normal = 0
    }

    public enum ShadowFlags
    {
    }

    public enum TransparencyMode
    {
    }
}
