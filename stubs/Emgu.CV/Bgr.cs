// Stands for Emgu.CV.Structure.Bgr: the 3-channel blue-green-red colour type of Image(Of Bgr, Byte).
namespace Emgu.CV.Structure
{
    public struct Bgr
    {
    }
}
