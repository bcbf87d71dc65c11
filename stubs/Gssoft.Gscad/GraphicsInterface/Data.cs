// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: the data passed along with the
// primitives: text style (with the measured box of a string), clip boundary of a clipped block reference,
// polylines, and the opaque argument types of the primitives the project accepts and drops.
using System.Text;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.GraphicsInterface
{
    /// <summary>
    /// Text style of a Text primitive. The stand-in has no fonts: ExtentsBox measures with the fixed advances the
    /// database's text uses too (DatabaseServices.TextMetrics), so a text's box and its GeometricExtents agree.
    /// </summary>
    public class TextStyle : DisposableWrapper
    {
        public TextStyle()
        {
            TextSize = 1.0;
            XScale = 1.0;
        }

        /// <summary>Text height.</summary>
        public double TextSize { get; set; }

        /// <summary>Width factor.</summary>
        public double XScale { get; set; }

        /// <summary>
        /// Box of text at the origin, unrotated: from (0, 0) to (measured width, TextSize). Unless raw, the %%
        /// control codes are read first (%%c %%d %%p and %%nnn give one character, %%% gives %, %%o %%u none).
        /// With excludeSpaces, leading and trailing spaces are not measured. ctx may be null.
        /// </summary>
        public Extents2d ExtentsBox(string text, bool raw, bool excludeSpaces, WorldDraw ctx)
        {
            string shown = raw ? (text ?? "") : ResolveControlCodes(text ?? "");
            if (excludeSpaces)
            {
                shown = shown.Trim(' ');
            }
            return new Extents2d(0, 0, TextMetrics.Width(shown, TextSize, XScale), TextSize);
        }

        private static string ResolveControlCodes(string text)
        {
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] == '%' && i + 2 < text.Length && text[i + 1] == '%')
                {
                    char code = char.ToLowerInvariant(text[i + 2]);
                    if (code == 'c' || code == 'd' || code == 'p')
                    {
                        sb.Append(code == 'c' ? '\u2300' : code == 'd' ? '\u00B0' : '\u00B1');
                        i += 2;
                        continue;
                    }
                    if (code == '%')
                    {
                        sb.Append('%');
                        i += 2;
                        continue;
                    }
                    if (code == 'o' || code == 'u')
                    {
                        i += 2;
                        continue;
                    }
                    if (char.IsDigit(code) && i + 4 < text.Length && char.IsDigit(text[i + 3]) && char.IsDigit(text[i + 4]))
                    {
                        sb.Append((char)int.Parse(text.Substring(i + 2, 3)));
                        i += 4;
                        continue;
                    }
                }
                sb.Append(text[i]);
            }
            return sb.ToString();
        }
    }

    /// <summary>
    /// Clip boundary of a clipped block reference: the boundary points in clip space, the transform from the
    /// block's definition space into clip space, and the inverse of the reference's block transform.
    /// </summary>
    public class ClipBoundary
    {
        private Point2dCollection mAptPoints;

        public ClipBoundary(Point2dCollection aptPoints, Matrix3d transformToClipSpace, Matrix3d transformInverseBlockRefXForm)
        {
            mAptPoints = aptPoints ?? new Point2dCollection();
            TransformToClipSpace = transformToClipSpace;
            TransformInverseBlockRefXForm = transformInverseBlockRefXForm;
        }

        /// <summary>Boundary vertices; two points are the opposite corners of a rectangle.</summary>
        public Point2dCollection GetAptPoints()
        {
            return new Point2dCollection(mAptPoints.ToArray());
        }

        public Matrix3d TransformToClipSpace { get; set; }
        public Matrix3d TransformInverseBlockRefXForm { get; set; }
    }

    /// <summary>A polyline primitive (points with a normal).</summary>
    public class Polyline : DisposableWrapper
    {
        public Point3dCollection Points { get; }
    }

    public class PolylineCollection : ItemCollection<Polyline>
    {
    }

    public class UInt32Collection : ItemCollection<uint>
    {
    }

    public class LinetypeCollection : ItemCollection<Linetype>
    {
    }

    /// <summary>A raster image in 32-bit BGRA pixels.</summary>
    public class ImageBGRA32
    {
    }

    /// <summary>Per-edge data of a shell or mesh (colours, layers, visibility).</summary>
    public class EdgeData
    {
    }

    /// <summary>Per-face data of a shell or mesh (colours, layers, normals).</summary>
    public class FaceData
    {
    }

    /// <summary>Per-vertex data of a shell or mesh (normals, colours).</summary>
    public class VertexData
    {
    }

    /// <summary>An object that paints itself on a device context.</summary>
    public class GdiDrawObject
    {
    }

    /// <summary>Material mapping of a sub-entity.</summary>
    public class Mapper
    {
    }

    public struct PlotStyleDescriptor
    {
    }

    /// <summary>Front and back clipping planes of a view.</summary>
    public struct FrontAndBackClipping
    {
    }
}
