// Stand-in of the GstarCAD managed API, written for this project: namespaces the 003_Dwg2Ugm plug-in names in
// using directives (Gssoft.Gscad, .Constants, .BoundaryRepresentation, .Windows) but takes nothing from. A namespace
// exists in C# only if it holds a type, so each gets one small type.
namespace Gssoft.Gscad
{
    public enum ErrorStatus
    {
    }
}

namespace Gssoft.Gscad.Constants
{
    public static class Version
    {
    }
}

namespace Gssoft.Gscad.BoundaryRepresentation
{
    public enum BrepEntityType
    {
    }
}

namespace Gssoft.Gscad.Windows
{
    public static class Visuals
    {
    }
}
