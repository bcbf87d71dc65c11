// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: the list collections of the geometry
// library. Each is a growable list; foreach yields its elements (as object, so callers cast).
using System.Collections;
using System.Collections.Generic;

namespace Gssoft.Gscad.Geometry
{
    /// <summary>List of points of 3D space.</summary>
    public class Point3dCollection : IEnumerable
    {
        private readonly List<Point3d> mItems = new List<Point3d>();

        public Point3dCollection()
        {
        }

        public int Count
        {
            get { return mItems.Count; }
        }

        public Point3d this[int index]
        {
            get { return mItems[index]; }
            set { mItems[index] = value; }
        }

        public int Add(Point3d value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public Point3d[] ToArray()
        {
            return mItems.ToArray();
        }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    /// <summary>List of points of the plane.</summary>
    public class Point2dCollection : IEnumerable
    {
        private readonly List<Point2d> mItems = new List<Point2d>();

        public Point2dCollection()
        {
        }

        public Point2dCollection(Point2d[] items)
        {
            mItems.AddRange(items);
        }

        public int Count
        {
            get { return mItems.Count; }
        }

        public Point2d this[int index]
        {
            get { return mItems[index]; }
            set { mItems[index] = value; }
        }

        public int Add(Point2d value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public Point2d[] ToArray()
        {
            return mItems.ToArray();
        }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    /// <summary>List of 3D vectors.</summary>
    public class Vector3dCollection : IEnumerable
    {
        private readonly List<Vector3d> mItems = new List<Vector3d>();

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    /// <summary>List of numbers (e.g. polyline bulges).</summary>
    public class DoubleCollection : IEnumerable
    {
        private readonly List<double> mItems = new List<double>();

        public DoubleCollection()
        {
        }

        public int Count
        {
            get { return mItems.Count; }
        }

        public double this[int index]
        {
            get { return mItems[index]; }
            set { mItems[index] = value; }
        }

        public int Add(double value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    /// <summary>List of integers (e.g. shell face lists).</summary>
    public class IntegerCollection : IEnumerable
    {
        private readonly List<int> mItems = new List<int>();

        public int Count
        {
            get { return mItems.Count; }
        }

        public int this[int index]
        {
            get { return mItems[index]; }
            set { mItems[index] = value; }
        }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    /// <summary>List of native handles (sub-entity markers).</summary>
    public class IntPtrCollection : IEnumerable
    {
        private readonly List<System.IntPtr> mItems = new List<System.IntPtr>();

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    /// <summary>List of 2D curves (e.g. hatch loop edges).</summary>
    public class Curve2dCollection : IEnumerable
    {
        private readonly List<Curve2d> mItems = new List<Curve2d>();

        public Curve2dCollection()
        {
        }

        public int Count
        {
            get { return mItems.Count; }
        }

        public Curve2d this[int index]
        {
            get { return mItems[index]; }
            set { mItems[index] = value; }
        }

        public int Add(Curve2d value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }

    /// <summary>List of 2D lines (e.g. hatch pattern lines).</summary>
    public class Line2dCollection : IEnumerable
    {
        private readonly List<Line2d> mItems = new List<Line2d>();

        public Line2dCollection()
        {
        }

        public int Count
        {
            get { return mItems.Count; }
        }

        public Line2d this[int index]
        {
            get { return mItems[index]; }
            set { mItems[index] = value; }
        }

        public int Add(Line2d value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }
}
