// Stand-in of the GstarCAD managed API, written for this project: namespaces the 003_Dwg2Ugm plug-in names in
// using directives (Gssoft.Gscad, .Constants, .BoundaryRepresentation, .Windows) but takes nothing from. A namespace
// exists in C# only if it holds a type, so each gets one small type.
namespace Gssoft.Gscad
{
    public enum ErrorStatus
    {
        OK = 0,
        InvalidInput = 5,
        NotApplicable = 3,
        KeyNotFound = 105,
        FileNotFound = 82,
    }
}

namespace Gssoft.Gscad.Constants
{
    public static class Version
    {
        public const string Name = "Gssoft.Gscad stand-in";
    }
}

namespace Gssoft.Gscad.BoundaryRepresentation
{
    public enum BrepEntityType
    {
        Face = 0,
        Edge = 1,
        Vertex = 2,
    }
}

namespace Gssoft.Gscad.Windows
{
    public static class Visuals
    {
    }
}
