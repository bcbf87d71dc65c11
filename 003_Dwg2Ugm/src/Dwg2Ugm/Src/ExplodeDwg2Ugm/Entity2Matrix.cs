/*
 * Holds small data carriers for exploding drawing entities: an entity paired with the matrix that
 * places it, a clip boundary with its 2D polygon and an inversion flag, and two hashable keys for
 * dictionaries and sets. FaceEdge keys an undirected edge by its two vertex indices; HashablePoint
 * keys a point snapped to an epsilon grid.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.GraphicsInterface;
using Gssoft.Gscad.BoundaryRepresentation;
using Gssoft.Gscad.DatabaseServices;

namespace Dwg2Ugm.Src.ExplodeDwg2Ugm
{
    public class Entity2Matrix
    {
        public Entity mEntity;  // 实体对象
        public Matrix3d mMatrix; // 转换矩阵
        public Entity2Matrix(Entity _entity, Matrix3d _matrix)
        {
            mEntity = _entity;
            mMatrix = _matrix;
        }
    }


    public class ClipBdInfo
    {
        public string mHandle = "";
        public ClipBoundary mClipBd = null;
        public List<Point2d> mPoly = new List<Point2d>();
        public bool mInvertedFlag = false;
        public ClipBdInfo(string _handle, ClipBoundary _clipBd, List<Point2d> _poly, bool _invertedFlag)
        {
            mHandle = _handle;
            mClipBd = _clipBd;
            mPoly = _poly;
            mInvertedFlag = _invertedFlag;
        }
    }

    /// <summary>
    /// from and to share their eight bytes with code, so the pair is compared and hashed as one
    /// 64-bit value.
    /// </summary>
    [StructLayout(LayoutKind.Explicit)]
    struct FaceEdge
    {
        [FieldOffset(0)]
        public int from;
        [FieldOffset(4)]
        public int to;

        [FieldOffset(0)]
        public long code;

        public FaceEdge(int _from, int _to)
        {
            // code is set first so every field is assigned; from and to then overwrite its bytes.
            // Sorting the indices makes FaceEdge(3, 1) and FaceEdge(1, 3) both store from 1, to 3,
            // and so the same code.
            code = 0;
            if (_from < _to)
            {
                from = _from;
                to = _to;
            }
            else
            {
                from = _to;
                to = _from;
            }
        }
        public override int GetHashCode()
        {
            return code.GetHashCode();
        }
        public override bool Equals(object obj)
        {
            if (typeof(FaceEdge) == obj.GetType())
            {
                return code.Equals(((FaceEdge)obj).code);
            }
            else
                return false;
        }

    }

    [StructLayout(LayoutKind.Explicit)]
    struct HashablePoint
    {

        [FieldOffset(0)]
        public int x;

        [FieldOffset(4)]
        public int y;

        [FieldOffset(8)]
        public int z;

        /// <summary>
        /// xy overlaps only x and y, so the hash ignores z; points differing only in z collide but
        /// Equals still separates them.
        /// </summary>
        [FieldOffset(0)]
        public long xy;

        public HashablePoint(Point3d pt, double epsilon = 1.0)
        {
            xy = 0;
            // Casting truncates toward zero: with epsilon 1.0, (2.7, -0.5, 3) becomes (2, 0, 3),
            // so -0.5 and 0.5 share a cell.
            x = (int)(pt.X / epsilon);
            y = (int)(pt.Y / epsilon);
            z = (int)(pt.Z / epsilon);
        }
        public override int GetHashCode()
        {
            return xy.GetHashCode();
        }
        public override bool Equals(object obj)
        {
            if (typeof(HashablePoint) == obj.GetType())
            {
                HashablePoint o = (HashablePoint)obj;
                return (x == o.x) && (y == o.y) && (z == o.z);
            }
            else
                return false;
        }
        /// <summary>
        /// Returns grid units, not multiplied back by epsilon; only with epsilon 1.0 do they match
        /// drawing units.
        /// </summary>
        public Point3d GetPoint()
        {
            return new Point3d(x, y, z);
        }
    }
}
