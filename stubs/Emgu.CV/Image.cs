// Stands for Emgu.CV.Image<TColor, TDepth>: a typed image; here only Bgr with Byte depth
// (8-bit, 3 channels), the one GartaNex uses.
using Emgu.CV.Structure;

namespace Emgu.CV
{
    public class Image<TColor, TDepth> : System.IDisposable where TColor : struct
    {
        internal OpenCvSharp.Mat Inner;

        internal Image(OpenCvSharp.Mat source)
        {
            if (typeof(TColor) != typeof(Bgr) || typeof(TDepth) != typeof(byte))
                throw new System.NotSupportedException("Only Image<Bgr, byte> is supported");
            Inner = new OpenCvSharp.Mat();
            switch (source.Channels())
            {
                case 1: OpenCvSharp.Cv2.CvtColor(source, Inner, OpenCvSharp.ColorConversionCodes.GRAY2BGR); break;
                case 4: OpenCvSharp.Cv2.CvtColor(source, Inner, OpenCvSharp.ColorConversionCodes.BGRA2BGR); break;
                default: source.CopyTo(Inner); break;
            }
        }

        public void Dispose()
        {
            Inner.Dispose();
        }
    }
}
