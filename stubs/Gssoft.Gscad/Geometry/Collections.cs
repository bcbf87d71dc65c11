// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: the list collections of the geometry
// library. Each is a growable list; foreach yields its elements (as object, so callers cast).
using System.Collections;
using System.Collections.Generic;

namespace Gssoft.Gscad.Geometry
{
    /// <summary>The growable list behind every collection of the stand-in.</summary>
    public class ItemCollection<T> : IEnumerable
    {
        internal readonly List<T> mItems = new List<T>();

        public int Count
        {
            get { return mItems.Count; }
        }

        public T this[int index]
        {
            get { return mItems[index]; }
        }

        public int Add(T value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    /// <summary>List of points of 3D space.</summary>
    public class Point3dCollection : ItemCollection<Point3d>
    {
        public Point3d[] ToArray()
        {
            return mItems.ToArray();
        }
    }

    /// <summary>List of points of the plane.</summary>
    public class Point2dCollection : ItemCollection<Point2d>
    {
        public Point2dCollection()
        {
        }

        public Point2dCollection(Point2d[] items)
        {
            mItems.AddRange(items);
        }

        public Point2d[] ToArray()
        {
            return mItems.ToArray();
        }
    }

    /// <summary>List of 3D vectors.</summary>
    public class Vector3dCollection : ItemCollection<Vector3d>
    {
    }

    /// <summary>List of numbers (e.g. polyline bulges).</summary>
    public class DoubleCollection : ItemCollection<double>
    {
    }

    /// <summary>List of integers (e.g. shell face lists).</summary>
    public class IntegerCollection : ItemCollection<int>
    {
    }

    /// <summary>List of native handles (sub-entity markers).</summary>
    public class IntPtrCollection : ItemCollection<System.IntPtr>
    {
    }

    /// <summary>List of 2D curves (e.g. hatch loop edges).</summary>
    public class Curve2dCollection : ItemCollection<Curve2d>
    {
    }

    /// <summary>List of 2D lines (e.g. hatch pattern lines).</summary>
    public class Line2dCollection : ItemCollection<Line2d>
    {
    }
}
