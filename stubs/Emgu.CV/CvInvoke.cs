// Stands for Emgu.CV.CvInvoke: the perspective transform calls GartaNex makes, done by OpenCvSharp.
using System.Drawing;
using System.Linq;

namespace Emgu.CV
{
    public static class CvInvoke
    {
        /// <summary>The 3x3 matrix that maps the four src points onto the four dest points.</summary>
        public static Mat GetPerspectiveTransform(PointF[] src, PointF[] dest)
        {
            var s = src.Select(p => new OpenCvSharp.Point2f(p.X, p.Y));
            var d = dest.Select(p => new OpenCvSharp.Point2f(p.X, p.Y));
            return new Mat(OpenCvSharp.Cv2.GetPerspectiveTransform(s, d));
        }

        /// <summary>Warps src by the matrix into dst of size dsize, with linear interpolation and a
        /// zero (transparent, for 4 channels) border.</summary>
        public static void WarpPerspective(Mat src, Mat dst, Mat mapMatrix, Size dsize)
        {
            OpenCvSharp.Cv2.WarpPerspective(src.Inner, dst.Inner, mapMatrix.Inner,
                new OpenCvSharp.Size(dsize.Width, dsize.Height), OpenCvSharp.InterpolationFlags.Linear,
                OpenCvSharp.BorderTypes.Constant, new OpenCvSharp.Scalar(0, 0, 0, 0));
        }
    }
}
