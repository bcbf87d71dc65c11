using Gssoft.Gscad.Geometry;

namespace Dwg2Ugm.Src.Support
{
    public class TextInfo
    {
        public TextInfo(Point3d _ld, Point3d _ru, string _content, double _rotAngle)
        {
            mLd = _ld;
            mRu = _ru;
            mContent = _content;
            mRotAngle = _rotAngle;
            // The text direction is the X axis turned by mRotAngle around Z.
            mDir = Vector3d.XAxis.RotateBy(mRotAngle, Vector3d.ZAxis);
            Vector3d rItoLd = mRu - mLd;
            double rItoLdAngle = rItoLd.GetAngleTo(mDir);
            // The sign of the dot product with the direction's right-hand normal tells which side
            // of the direction the diagonal lies on, setting the angle's quadrant.
            if (rItoLd.DotProduct(mDir.CrossProduct(Vector3d.ZAxis)) > 0)
            {

            }
            else
            {
                rItoLdAngle = 2 * System.Math.PI - rItoLdAngle;
            }
            // Width and height are the diagonal's parts along and across the direction. A diagonal
            // of length 10 at 30 degrees gives about 8.66 and 5.
            mWidth = rItoLd.Length * System.Math.Abs(System.Math.Cos(rItoLdAngle));
            mHeight = rItoLd.Length * System.Math.Abs(System.Math.Sin(rItoLdAngle));
        }

        public TextInfo(Point3d _ld, Vector3d _dir, double _width, double _height, string _content)
        {
            mLd = _ld;
            mDir = _dir;
            mWidth = _width;
            mHeight = _height;
            mContent = _content;
            // The upper-right corner is found by going width along the direction and height along
            // its normal turned a quarter turn counterclockwise about Z from mLd.
            mRu = mLd + mDir.GetNormal()*mWidth + Vector3d.ZAxis.CrossProduct(mDir).GetNormal() * mHeight;
            mRotAngle = mDir.GetAngleTo(Vector3d.XAxis);
            // A non-negative Y of the direction keeps the unsigned angle; a negative Y gives
            // 2π minus it, so the angle is measured counterclockwise from the X axis.
            if (mDir.Y >= 0)
            {

            }
            else
            {
                mRotAngle = 2 * System.Math.PI - mRotAngle;
            }
        }

        #region Public Param

        public Point3d mLd;
        public Point3d mRu;
        public string mContent;
        public double mRotAngle;
        public Vector3d mDir;
        public double mWidth;
        public double mHeight;

        #endregion Public Param
    }
}
