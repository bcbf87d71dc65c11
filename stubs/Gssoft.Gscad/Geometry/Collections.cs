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

        public Point3dCollection(Point3d[] items)
        {
            mItems.AddRange(items);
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

        public void AddRange(Point3dCollection values)
        {
            mItems.AddRange(values.mItems);
        }

        public void Insert(int index, Point3d value)
        {
            mItems.Insert(index, value);
        }

        public void RemoveAt(int index)
        {
            mItems.RemoveAt(index);
        }

        public void Clear()
        {
            mItems.Clear();
        }

        public bool Contains(Point3d value)
        {
            return mItems.Contains(value);
        }

        public int IndexOf(Point3d value)
        {
            return mItems.IndexOf(value);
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

        public void AddRange(Point2dCollection values)
        {
            mItems.AddRange(values.mItems);
        }

        public void Insert(int index, Point2d value)
        {
            mItems.Insert(index, value);
        }

        public void RemoveAt(int index)
        {
            mItems.RemoveAt(index);
        }

        public void Clear()
        {
            mItems.Clear();
        }

        public bool Contains(Point2d value)
        {
            return mItems.Contains(value);
        }

        public int IndexOf(Point2d value)
        {
            return mItems.IndexOf(value);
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

        public Vector3dCollection()
        {
        }

        public Vector3dCollection(Vector3d[] items)
        {
            mItems.AddRange(items);
        }

        public int Count
        {
            get { return mItems.Count; }
        }

        public Vector3d this[int index]
        {
            get { return mItems[index]; }
            set { mItems[index] = value; }
        }

        public int Add(Vector3d value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public void AddRange(Vector3dCollection values)
        {
            mItems.AddRange(values.mItems);
        }

        public void Insert(int index, Vector3d value)
        {
            mItems.Insert(index, value);
        }

        public void RemoveAt(int index)
        {
            mItems.RemoveAt(index);
        }

        public void Clear()
        {
            mItems.Clear();
        }

        public bool Contains(Vector3d value)
        {
            return mItems.Contains(value);
        }

        public int IndexOf(Vector3d value)
        {
            return mItems.IndexOf(value);
        }

        public Vector3d[] ToArray()
        {
            return mItems.ToArray();
        }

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

        public DoubleCollection(double[] items)
        {
            mItems.AddRange(items);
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

        public void AddRange(DoubleCollection values)
        {
            mItems.AddRange(values.mItems);
        }

        public void Insert(int index, double value)
        {
            mItems.Insert(index, value);
        }

        public void RemoveAt(int index)
        {
            mItems.RemoveAt(index);
        }

        public void Clear()
        {
            mItems.Clear();
        }

        public bool Contains(double value)
        {
            return mItems.Contains(value);
        }

        public int IndexOf(double value)
        {
            return mItems.IndexOf(value);
        }

        public double[] ToArray()
        {
            return mItems.ToArray();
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

        public IntegerCollection()
        {
        }

        public IntegerCollection(int[] items)
        {
            mItems.AddRange(items);
        }

        public int Count
        {
            get { return mItems.Count; }
        }

        public int this[int index]
        {
            get { return mItems[index]; }
            set { mItems[index] = value; }
        }

        public int Add(int value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public void AddRange(IntegerCollection values)
        {
            mItems.AddRange(values.mItems);
        }

        public void Insert(int index, int value)
        {
            mItems.Insert(index, value);
        }

        public void RemoveAt(int index)
        {
            mItems.RemoveAt(index);
        }

        public void Clear()
        {
            mItems.Clear();
        }

        public bool Contains(int value)
        {
            return mItems.Contains(value);
        }

        public int IndexOf(int value)
        {
            return mItems.IndexOf(value);
        }

        public int[] ToArray()
        {
            return mItems.ToArray();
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

        public IntPtrCollection()
        {
        }

        public IntPtrCollection(System.IntPtr[] items)
        {
            mItems.AddRange(items);
        }

        public int Count
        {
            get { return mItems.Count; }
        }

        public System.IntPtr this[int index]
        {
            get { return mItems[index]; }
            set { mItems[index] = value; }
        }

        public int Add(System.IntPtr value)
        {
            mItems.Add(value);
            return mItems.Count - 1;
        }

        public void AddRange(IntPtrCollection values)
        {
            mItems.AddRange(values.mItems);
        }

        public void Insert(int index, System.IntPtr value)
        {
            mItems.Insert(index, value);
        }

        public void RemoveAt(int index)
        {
            mItems.RemoveAt(index);
        }

        public void Clear()
        {
            mItems.Clear();
        }

        public bool Contains(System.IntPtr value)
        {
            return mItems.Contains(value);
        }

        public int IndexOf(System.IntPtr value)
        {
            return mItems.IndexOf(value);
        }

        public System.IntPtr[] ToArray()
        {
            return mItems.ToArray();
        }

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

        public Curve2dCollection(Curve2d[] items)
        {
            mItems.AddRange(items);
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

        public void AddRange(Curve2dCollection values)
        {
            mItems.AddRange(values.mItems);
        }

        public void Insert(int index, Curve2d value)
        {
            mItems.Insert(index, value);
        }

        public void RemoveAt(int index)
        {
            mItems.RemoveAt(index);
        }

        public void Clear()
        {
            mItems.Clear();
        }

        public bool Contains(Curve2d value)
        {
            return mItems.Contains(value);
        }

        public int IndexOf(Curve2d value)
        {
            return mItems.IndexOf(value);
        }

        public Curve2d[] ToArray()
        {
            return mItems.ToArray();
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

        public Line2dCollection(Line2d[] items)
        {
            mItems.AddRange(items);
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

        public void AddRange(Line2dCollection values)
        {
            mItems.AddRange(values.mItems);
        }

        public void Insert(int index, Line2d value)
        {
            mItems.Insert(index, value);
        }

        public void RemoveAt(int index)
        {
            mItems.RemoveAt(index);
        }

        public void Clear()
        {
            mItems.Clear();
        }

        public bool Contains(Line2d value)
        {
            return mItems.Contains(value);
        }

        public int IndexOf(Line2d value)
        {
            return mItems.IndexOf(value);
        }

        public Line2d[] ToArray()
        {
            return mItems.ToArray();
        }

        public IEnumerator GetEnumerator()
        {
            return mItems.GetEnumerator();
        }
    }
}
