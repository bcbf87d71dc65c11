// Stands for Emgu.CV.Mat (Emgu CV is not served): an image matrix read from a file or made empty,
// with its size; the pixels live in an OpenCvSharp Mat.
using Emgu.CV.CvEnum;

namespace Emgu.CV
{
    public class Mat : System.IDisposable
    {
        internal OpenCvSharp.Mat Inner;

        public Mat()
        {
            Inner = new OpenCvSharp.Mat();
        }

        public Mat(string fileName, ImreadModes loadType)
        {
            Inner = OpenCvSharp.Cv2.ImRead(fileName, (OpenCvSharp.ImreadModes)(int)loadType);
            if (Inner.Empty())
                throw new System.ArgumentException("Unable to read image " + fileName, nameof(fileName));
        }

        internal Mat(OpenCvSharp.Mat inner)
        {
            Inner = inner;
        }

        public int Width => Inner.Cols;

        public int Height => Inner.Rows;

        public System.Drawing.Size Size => new System.Drawing.Size(Inner.Cols, Inner.Rows);

        public void Dispose()
        {
            Inner.Dispose();
        }
    }
}
