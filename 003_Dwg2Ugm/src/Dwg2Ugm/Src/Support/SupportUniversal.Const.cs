using System;

namespace Dwg2Ugm.Src.Support
{
    public static partial class SupportUniversal
    {
        /// <summary>
        /// Angles in radians: pi, pi/2 and 2*pi.
        /// </summary>
        public const double mPI = Math.PI;
        public const double mPI_Half = Math.PI / 2;
        public const double mPI_Double = Math.PI * 2;
    }
}
