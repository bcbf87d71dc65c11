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
        HideOrShadeCommand = 1,
        RenderCommand = 2,
        ForExplode = 3,
        SaveWorldDrawForProxy = 4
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
        Bitonal = 1,
        Palette = 2,
        Gray = 3,
        Rgba = 4,
        Bgra = 5
    }

    public enum ImageSource
    {
        FromDwg = 0,
        FromOleObject = 1,
        FromRender = 2
    }

    public enum LayerFlags
    {
        None = 0,
        Off = 1,
        Plottable = 2,
        Locked = 4
    }

    public enum Linetype
    {
        Solid = 0,
        Dashed = 1,
        Dotted = 2,
        DashDot = 3
    }

    public enum OrientationBehavior
    {
        FixedOrientation = 0,
        ScreenOrientation = 1
    }

    public enum PositionBehavior
    {
        FixedPosition = 0,
        ScreenPosition = 1
    }

    public enum ScaleBehavior
    {
        FixedScale = 0,
        ScreenScale = 1
    }

    public enum SelectionFlags
    {
        Normal = 0,
        SelectionIgnore = 1
    }

    public enum ShadowFlags
    {
        ShadowsCastAndReceive = 0,
        ShadowsDoesNotCast = 1,
        ShadowsDoesNotReceive = 2,
        ShadowsIgnore = 3
    }

    public enum TransparencyMode
    {
        Transparency1Bit = 0,
        Transparency8Bit = 1
    }
}
