// Stand-in of the GstarCAD managed API (namespace Gssoft.Gscad.Colors), written for this project: colours by
// AutoCAD Color Index (ACI; 256 = ByLayer, 0 = ByBlock) or by RGB, and transparency.
using System.Collections.Generic;

namespace Gssoft.Gscad.Colors
{
    public enum ColorMethod : byte
    {
        ByLayer = 0xC0,
        ByBlock = 0xC1,
        ByColor = 0xC2,
        ByAci = 0xC3,
        None = 0xC8,
    }

    public sealed class Color
    {
        public ColorMethod ColorMethod { get; }
        public short ColorIndex { get; }
        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }

        private Color(ColorMethod method, short index, byte r, byte g, byte b)
        {
            ColorMethod = method;
            ColorIndex = index;
            Red = r;
            Green = g;
            Blue = b;
        }

        public static Color FromColorIndex(ColorMethod colorMethod, short colorIndex)
        {
            if (colorMethod == ColorMethod.ByLayer) colorIndex = 256;
            else if (colorMethod == ColorMethod.ByBlock) colorIndex = 0;
            return new Color(colorMethod, colorIndex, 0, 0, 0);
        }

        public static Color FromRgb(byte red, byte green, byte blue)
        {
            return new Color(ColorMethod.ByColor, -1, red, green, blue);
        }

        public EntityColor EntityColor
        {
            get
            {
                return ColorMethod == ColorMethod.ByColor ? new EntityColor(Red, Green, Blue) : new EntityColor(ColorMethod, ColorIndex);
            }
        }

        public override string ToString()
        {
            return ColorMethod == ColorMethod.ByColor ? $"{Red},{Green},{Blue}" : ColorIndex.ToString();
        }
    }

    public struct EntityColor
    {
        public ColorMethod ColorMethod { get; }
        private readonly short mIndex;
        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }

        public EntityColor(ColorMethod colorMethod, int colorIndex)
        {
            ColorMethod = colorMethod;
            mIndex = (short)(colorMethod == ColorMethod.ByLayer ? 256 : colorMethod == ColorMethod.ByBlock ? 0 : colorIndex);
            Red = Green = Blue = 0;
        }

        public EntityColor(byte red, byte green, byte blue)
        {
            ColorMethod = ColorMethod.ByColor;
            mIndex = -1;
            Red = red;
            Green = green;
            Blue = blue;
        }

        // A true colour has no index (-1), as in the CAD.
        public short ColorIndex
        {
            get { return ColorMethod == ColorMethod.ByColor ? (short)-1 : mIndex; }
        }

        public bool IsByColor { get { return ColorMethod == ColorMethod.ByColor; } }

        public override string ToString()
        {
            return ColorMethod == ColorMethod.ByColor ? $"{Red},{Green},{Blue}" : ColorIndex.ToString();
        }
    }

    public class EntityColorCollection : List<EntityColor>
    {
    }

    public struct Transparency
    {
        /// <summary>
        /// The alpha argument is ignored and nothing of it is kept, whereas the CAD's Transparency
        /// stores the alpha value it is built with.
        /// </summary>
        public Transparency(byte alpha)
        {
        }
    }

    public class TransparencyCollection : List<Transparency>
    {
    }
}
