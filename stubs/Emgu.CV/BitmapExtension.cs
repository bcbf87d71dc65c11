// Stands for Emgu.CV.BitmapExtension (Emgu.CV.Bitmap): conversions between System.Drawing bitmaps and
// Mat / Image<Bgr, byte>. 4-channel mats become 32bpp ARGB bitmaps, so a PNG's alpha survives.
using System.Drawing;
using System.Drawing.Imaging;

namespace Emgu.CV
{
    /// <summary>
    /// Locks the bitmap's bits and copies row by row in each direction, because a bitmap's stride
    /// and a mat's step may pad rows differently.
    /// </summary>
    public static class BitmapExtension
    {
        public static Bitmap ToBitmap(this Mat mat)
        {
            return MatToBitmap(mat.Inner);
        }

        public static Bitmap ToBitmap<TColor, TDepth>(this Image<TColor, TDepth> image) where TColor : struct
        {
            return MatToBitmap(image.Inner);
        }

        public static Mat ToMat(this Bitmap bitmap)
        {
            return new Mat(BitmapToMat(bitmap));
        }

        /// <summary>
        /// Any TColor other than Bgr with byte depth throws NotSupportedException in this stub,
        /// unlike Emgu CV, which also builds Gray and other images from a bitmap.
        /// </summary>
        public static Image<TColor, TDepth> ToImage<TColor, TDepth>(this Bitmap bitmap) where TColor : struct
        {
            using (var m = BitmapToMat(bitmap))
                return new Image<TColor, TDepth>(m);
        }

        private static OpenCvSharp.Mat BitmapToMat(Bitmap bitmap)
        {
            bool alpha = Image.IsAlphaPixelFormat(bitmap.PixelFormat);
            var format = alpha ? PixelFormat.Format32bppArgb : PixelFormat.Format24bppRgb;
            var mat = new OpenCvSharp.Mat(bitmap.Height, bitmap.Width, alpha ? OpenCvSharp.MatType.CV_8UC4 : OpenCvSharp.MatType.CV_8UC3);
            var data = bitmap.LockBits(new Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.ReadOnly, format);
            try
            {
                CopyRows(data.Scan0, data.Stride, mat.Data, (int)mat.Step(), bitmap.Width * (alpha ? 4 : 3), bitmap.Height);
            }
            finally
            {
                bitmap.UnlockBits(data);
            }
            return mat;
        }

        private static Bitmap MatToBitmap(OpenCvSharp.Mat source)
        {
            var mat = source;
            if (mat.Depth() != OpenCvSharp.MatType.CV_8U)
            {
                mat = new OpenCvSharp.Mat();
                source.ConvertTo(mat, OpenCvSharp.MatType.MakeType(OpenCvSharp.MatType.CV_8U, source.Channels()));
            }
            if (mat.Channels() == 1)
            {
                var bgr = new OpenCvSharp.Mat();
                OpenCvSharp.Cv2.CvtColor(mat, bgr, OpenCvSharp.ColorConversionCodes.GRAY2BGR);
                mat = bgr;
            }
            bool alpha = mat.Channels() == 4;
            var bitmap = new Bitmap(mat.Cols, mat.Rows, alpha ? PixelFormat.Format32bppArgb : PixelFormat.Format24bppRgb);
            var data = bitmap.LockBits(new Rectangle(0, 0, mat.Cols, mat.Rows), ImageLockMode.WriteOnly, bitmap.PixelFormat);
            try
            {
                CopyRows(mat.Data, (int)mat.Step(), data.Scan0, data.Stride, mat.Cols * (alpha ? 4 : 3), mat.Rows);
            }
            finally
            {
                bitmap.UnlockBits(data);
            }
            return bitmap;
        }

        private static unsafe void CopyRows(System.IntPtr src, int srcStride, System.IntPtr dst, int dstStride, int rowBytes, int rows)
        {
            for (int y = 0; y < rows; y++)
                System.Buffer.MemoryCopy((byte*)src + (long)y * srcStride, (byte*)dst + (long)y * dstStride, rowBytes, rowBytes);
        }
    }
}
