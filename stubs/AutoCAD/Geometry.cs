// Stand-in for AutoCAD (the host program): Autodesk.AutoCAD.Geometry, points, vectors and 4x4
// matrices with the arithmetic the plug-ins call (transforms, sums and differences, lengths,
// comparisons within a tolerance), and the small collections of points and integers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

namespace Autodesk.AutoCAD.Geometry
{
    /// <summary>How close two points or vectors must be to count as equal.</summary>
    public class Tolerance
    {
        public Tolerance(double equalVector, double equalPoint)
        {
            EqualVector = equalVector;
            EqualPoint = equalPoint;
        }

        public double EqualVector { get; private set; }
        public double EqualPoint { get; private set; }

        public static Tolerance Global { get { return new Tolerance(1e-12, 1e-10); } }
    }

    public struct Point3d
    {
        readonly double x, y, z;

        public Point3d(double x, double y, double z)
        {
            this.x = x;
            this.y = y;
            this.z = z;
        }

        /// <summary>From x, y and z; missing coordinates are 0.</summary>
        public Point3d(double[] xyz) : this(At(xyz, 0), At(xyz, 1), At(xyz, 2)) { }

        internal static double At(double[] values, int i)
        {
            return values != null && i < values.Length ? values[i] : 0.0;
        }

        public double X { get { return x; } }
        public double Y { get { return y; } }
        public double Z { get { return z; } }

        public static Point3d Origin { get { return new Point3d(0, 0, 0); } }

        public Vector3d GetAsVector() { return new Vector3d(x, y, z); }

        public double[] ToArray() { return new[] { x, y, z }; }

        public double DistanceTo(Point3d point) { return (this - point).Length; }

        public Point3d TransformBy(Matrix3d m) { return m.Apply(x, y, z, 1.0).ToPoint(); }

        public bool IsEqualTo(Point3d point) { return IsEqualTo(point, Tolerance.Global); }

        public bool IsEqualTo(Point3d point, Tolerance tolerance) { return DistanceTo(point) <= tolerance.EqualPoint; }

        public static Vector3d operator -(Point3d a, Point3d b) { return new Vector3d(a.x - b.x, a.y - b.y, a.z - b.z); }
        public static Point3d operator +(Point3d p, Vector3d v) { return new Point3d(p.x + v.X, p.y + v.Y, p.z + v.Z); }
        public static Point3d operator -(Point3d p, Vector3d v) { return new Point3d(p.x - v.X, p.y - v.Y, p.z - v.Z); }
        /// <summary>
        /// Points compare exactly here, coordinate by coordinate, unlike AutoCAD, where == on
        /// Point3d is a test within the global tolerance, as IsEqualTo is; two points 1e-12 apart
        /// are unequal here but equal there.
        /// </summary>
        public static bool operator ==(Point3d a, Point3d b) { return a.x == b.x && a.y == b.y && a.z == b.z; }
        public static bool operator !=(Point3d a, Point3d b) { return !(a == b); }

        public override bool Equals(object obj) { return obj is Point3d && this == (Point3d)obj; }
        public override int GetHashCode() { return x.GetHashCode() ^ y.GetHashCode() ^ z.GetHashCode(); }

        public override string ToString() { return Coordinates.Format(x, y, z); }
    }

    public struct Point2d
    {
        readonly double x, y;

        public Point2d(double x, double y)
        {
            this.x = x;
            this.y = y;
        }

        public Point2d(double[] xy) : this(Point3d.At(xy, 0), Point3d.At(xy, 1)) { }

        public double X { get { return x; } }
        public double Y { get { return y; } }

        public Vector2d GetAsVector() { return new Vector2d(x, y); }

        public double[] ToArray() { return new[] { x, y }; }

        public double GetDistanceTo(Point2d point) { return (this - point).Length; }

        public bool IsEqualTo(Point2d point) { return IsEqualTo(point, Tolerance.Global); }

        public bool IsEqualTo(Point2d point, Tolerance tolerance) { return GetDistanceTo(point) <= tolerance.EqualPoint; }

        public static Vector2d operator -(Point2d a, Point2d b) { return new Vector2d(a.x - b.x, a.y - b.y); }
        public static Point2d operator +(Point2d p, Vector2d v) { return new Point2d(p.x + v.X, p.y + v.Y); }
        public static Point2d operator -(Point2d p, Vector2d v) { return new Point2d(p.x - v.X, p.y - v.Y); }
        /// <summary>
        /// Exact comparison in this stub, unlike AutoCAD, whose == on Point2d is a comparison
        /// within the global tolerance.
        /// </summary>
        public static bool operator ==(Point2d a, Point2d b) { return a.x == b.x && a.y == b.y; }
        public static bool operator !=(Point2d a, Point2d b) { return !(a == b); }

        public override bool Equals(object obj) { return obj is Point2d && this == (Point2d)obj; }
        public override int GetHashCode() { return x.GetHashCode() ^ y.GetHashCode(); }

        public override string ToString() { return Coordinates.Format(x, y); }
    }

    public struct Vector3d
    {
        readonly double x, y, z;

        public Vector3d(double x, double y, double z)
        {
            this.x = x;
            this.y = y;
            this.z = z;
        }

        public Vector3d(double[] xyz) : this(Point3d.At(xyz, 0), Point3d.At(xyz, 1), Point3d.At(xyz, 2)) { }

        public double X { get { return x; } }
        public double Y { get { return y; } }
        public double Z { get { return z; } }

        public double Length { get { return Math.Sqrt(x * x + y * y + z * z); } }

        public double[] ToArray() { return new[] { x, y, z }; }

        /// <summary>The matrix's rotation and scale; its translation does not move a vector.</summary>
        public Vector3d TransformBy(Matrix3d m) { return m.Apply(x, y, z, 0.0).ToVector(); }

        public bool IsZeroLength() { return IsZeroLength(Tolerance.Global); }

        public bool IsZeroLength(Tolerance tolerance) { return Length <= tolerance.EqualVector; }

        public bool IsEqualTo(Vector3d vector) { return IsEqualTo(vector, Tolerance.Global); }

        public bool IsEqualTo(Vector3d vector, Tolerance tolerance) { return (this - vector).Length <= tolerance.EqualVector; }

        public static Vector3d operator +(Vector3d a, Vector3d b) { return new Vector3d(a.x + b.x, a.y + b.y, a.z + b.z); }
        public static Vector3d operator -(Vector3d a, Vector3d b) { return new Vector3d(a.x - b.x, a.y - b.y, a.z - b.z); }
        /// <summary>
        /// Vectors compare exactly here, unlike AutoCAD, where == on Vector3d uses the global
        /// tolerance, as IsEqualTo does.
        /// </summary>
        public static bool operator ==(Vector3d a, Vector3d b) { return a.x == b.x && a.y == b.y && a.z == b.z; }
        public static bool operator !=(Vector3d a, Vector3d b) { return !(a == b); }

        public override bool Equals(object obj) { return obj is Vector3d && this == (Vector3d)obj; }
        public override int GetHashCode() { return x.GetHashCode() ^ y.GetHashCode() ^ z.GetHashCode(); }

        public override string ToString() { return Coordinates.Format(x, y, z); }
    }

    public struct Vector2d
    {
        readonly double x, y;

        public Vector2d(double x, double y)
        {
            this.x = x;
            this.y = y;
        }

        public Vector2d(double[] xy) : this(Point3d.At(xy, 0), Point3d.At(xy, 1)) { }

        public double X { get { return x; } }
        public double Y { get { return y; } }

        public double Length { get { return Math.Sqrt(x * x + y * y); } }

        public double[] ToArray() { return new[] { x, y }; }

        public bool IsZeroLength() { return IsZeroLength(Tolerance.Global); }

        public bool IsZeroLength(Tolerance tolerance) { return Length <= tolerance.EqualVector; }

        public bool IsEqualTo(Vector2d vector) { return (this - vector).Length <= Tolerance.Global.EqualVector; }

        public static Vector2d operator +(Vector2d a, Vector2d b) { return new Vector2d(a.x + b.x, a.y + b.y); }
        public static Vector2d operator -(Vector2d a, Vector2d b) { return new Vector2d(a.x - b.x, a.y - b.y); }
        /// <summary>
        /// Exact comparison in this stub, unlike AutoCAD, whose == on Vector2d is a comparison
        /// within the global tolerance.
        /// </summary>
        public static bool operator ==(Vector2d a, Vector2d b) { return a.x == b.x && a.y == b.y; }
        public static bool operator !=(Vector2d a, Vector2d b) { return !(a == b); }

        public override bool Equals(object obj) { return obj is Vector2d && this == (Vector2d)obj; }
        public override int GetHashCode() { return x.GetHashCode() ^ y.GetHashCode(); }

        public override string ToString() { return Coordinates.Format(x, y); }
    }

    /// <summary>A 4x4 matrix by rows, applied to column vectors (x, y, z, 1) for points.</summary>
    public struct Matrix3d
    {
        readonly double[] m; // 16 values, row by row; null means the identity

        public Matrix3d(double[] values)
        {
            if (values == null || values.Length != 16)
                throw new ArgumentException("A matrix takes 16 values.", "values");
            m = (double[])values.Clone();
        }

        public static Matrix3d Identity
        {
            get { return new Matrix3d(new double[] { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 }); }
        }

        double this[int row, int column]
        {
            get { return m == null ? (row == column ? 1.0 : 0.0) : m[row * 4 + column]; }
        }

        public double[] ToArray()
        {
            var values = new double[16];
            for (int i = 0; i < 16; i++)
                values[i] = this[i / 4, i % 4];
            return values;
        }

        /// <summary>Scales by factor about the base point.</summary>
        public static Matrix3d Scaling(double factor, Point3d basePoint)
        {
            double tx = basePoint.X * (1 - factor), ty = basePoint.Y * (1 - factor), tz = basePoint.Z * (1 - factor);
            return new Matrix3d(new double[] { factor, 0, 0, tx, 0, factor, 0, ty, 0, 0, factor, tz, 0, 0, 0, 1 });
        }

        /// <summary>The inverse by Gauss-Jordan elimination; a singular matrix throws.</summary>
        public Matrix3d Inverse()
        {
            double[,] a = new double[4, 8];
            for (int r = 0; r < 4; r++)
            {
                for (int c = 0; c < 4; c++)
                    a[r, c] = this[r, c];
                a[r, 4 + r] = 1.0;
            }
            for (int col = 0; col < 4; col++)
            {
                int pivot = col;
                for (int r = col + 1; r < 4; r++)
                    if (Math.Abs(a[r, col]) > Math.Abs(a[pivot, col]))
                        pivot = r;
                if (Math.Abs(a[pivot, col]) < 1e-300)
                    throw new InvalidOperationException("The matrix has no inverse.");
                for (int c = 0; c < 8; c++)
                {
                    double t = a[col, c]; a[col, c] = a[pivot, c]; a[pivot, c] = t;
                }
                double p = a[col, col];
                for (int c = 0; c < 8; c++)
                    a[col, c] /= p;
                for (int r = 0; r < 4; r++)
                {
                    if (r == col)
                        continue;
                    double f = a[r, col];
                    for (int c = 0; c < 8; c++)
                        a[r, c] -= f * a[col, c];
                }
            }
            var values = new double[16];
            for (int r = 0; r < 4; r++)
                for (int c = 0; c < 4; c++)
                    values[r * 4 + c] = a[r, 4 + c];
            return new Matrix3d(values);
        }

        public bool IsEqualTo(Matrix3d matrix) { return IsEqualTo(matrix, Tolerance.Global); }

        public bool IsEqualTo(Matrix3d matrix, Tolerance tolerance)
        {
            for (int r = 0; r < 4; r++)
                for (int c = 0; c < 4; c++)
                    if (Math.Abs(this[r, c] - matrix[r, c]) > tolerance.EqualPoint)
                        return false;
            return true;
        }

        internal Coordinates.Homogeneous Apply(double x, double y, double z, double w)
        {
            return new Coordinates.Homogeneous(
                this[0, 0] * x + this[0, 1] * y + this[0, 2] * z + this[0, 3] * w,
                this[1, 0] * x + this[1, 1] * y + this[1, 2] * z + this[1, 3] * w,
                this[2, 0] * x + this[2, 1] * y + this[2, 2] * z + this[2, 3] * w,
                this[3, 0] * x + this[3, 1] * y + this[3, 2] * z + this[3, 3] * w);
        }

        public override bool Equals(object obj) { return obj is Matrix3d && IsEqualTo((Matrix3d)obj, new Tolerance(0, 0)); }
        public override int GetHashCode() { return 0; }

        public override string ToString()
        {
            var rows = new List<string>();
            for (int r = 0; r < 4; r++)
                rows.Add(Coordinates.Format(this[r, 0], this[r, 1], this[r, 2], this[r, 3]));
            return "(" + string.Join(",", rows.ToArray()) + ")";
        }
    }

    /// <summary>Shared helpers: text of coordinates and homogeneous results.</summary>
    static class Coordinates
    {
        internal struct Homogeneous
        {
            readonly double x, y, z, w;

            internal Homogeneous(double x, double y, double z, double w)
            {
                this.x = x;
                this.y = y;
                this.z = z;
                this.w = w;
            }

            internal Point3d ToPoint()
            {
                return w == 0 || w == 1 ? new Point3d(x, y, z) : new Point3d(x / w, y / w, z / w);
            }

            internal Vector3d ToVector() { return new Vector3d(x, y, z); }
        }

        /// <summary>"(1,2,3)": the numbers in the invariant culture.</summary>
        internal static string Format(params double[] values)
        {
            var parts = new string[values.Length];
            for (int i = 0; i < values.Length; i++)
                parts[i] = values[i].ToString("R", CultureInfo.InvariantCulture);
            return "(" + string.Join(",", parts) + ")";
        }
    }

    public class Point3dCollection : CollectionBase
    {
        public Point3dCollection() { }

        public Point3dCollection(Point3d[] points)
        {
            foreach (Point3d point in points)
                Add(point);
        }

        public Point3d this[int index]
        {
            get { return (Point3d)List[index]; }
            set { List[index] = value; }
        }

        public int Add(Point3d point) { return List.Add(point); }
    }

    public class IntegerCollection : CollectionBase
    {
        public IntegerCollection() { }

        public int this[int index]
        {
            get { return (int)List[index]; }
            set { List[index] = value; }
        }

        public int Add(int value) { return List.Add(value); }

        public new IntegerCollectionEnumerator GetEnumerator() { return new IntegerCollectionEnumerator(this); }
    }

    public sealed class IntegerCollectionEnumerator : IEnumerator
    {
        readonly IntegerCollection collection;
        int index = -1;

        internal IntegerCollectionEnumerator(IntegerCollection collection)
        {
            this.collection = collection;
        }

        public int Current { get { return collection[index]; } }

        object IEnumerator.Current { get { return Current; } }

        public bool MoveNext() { return ++index < collection.Count; }

        public void Reset() { index = -1; }
    }
}
