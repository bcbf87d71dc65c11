// Stands for Emgu.CV.CvEnum.ImreadModes: how a file is read (same values as OpenCV's imread flags).
namespace Emgu.CV.CvEnum
{
    public enum ImreadModes
    {
        Unchanged = -1,
        Color = 1
    }
}
