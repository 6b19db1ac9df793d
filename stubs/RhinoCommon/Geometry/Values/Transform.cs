// Stand-in for the CAD host's 4x4 Transform value type (the host can't be had here). Exact matrices.
using System;

namespace Rhino.Geometry
{
    /// <summary>
    /// Holds a 4x4 matrix in sixteen fields, reached by name or through the row-column indexer.
    /// Each named transform is built by composing matrices with the * operator, which applies its
    /// right-hand matrix first, so rotation, scaling and plane mapping move to the origin, work
    /// there and move back. A point is multiplied as a column with a homogeneous divide by the
    /// bottom row. A vector uses only the upper 3x3 block, so translations leave it unchanged.
    /// Equality and hashing compare all sixteen entries exactly.
    /// </summary>
    public struct Transform : IEquatable<Transform>
    {
        public double M00, M01, M02, M03, M10, M11, M12, M13, M20, M21, M22, M23, M30, M31, M32, M33;

        public Transform(double diagonal) : this() { M00 = M11 = M22 = diagonal; M33 = 1; }
        public double this[int row, int col]
        {
            get
            {
                switch (row * 4 + col)
                {
                    case 0: return M00; case 1: return M01; case 2: return M02; case 3: return M03;
                    case 4: return M10; case 5: return M11; case 6: return M12; case 7: return M13;
                    case 8: return M20; case 9: return M21; case 10: return M22; case 11: return M23;
                    case 12: return M30; case 13: return M31; case 14: return M32; default: return M33;
                }
            }
            set
            {
                switch (row * 4 + col)
                {
                    case 0: M00 = value; break; case 1: M01 = value; break; case 2: M02 = value; break; case 3: M03 = value; break;
                    case 4: M10 = value; break; case 5: M11 = value; break; case 6: M12 = value; break; case 7: M13 = value; break;
                    case 8: M20 = value; break; case 9: M21 = value; break; case 10: M22 = value; break; case 11: M23 = value; break;
                    case 12: M30 = value; break; case 13: M31 = value; break; case 14: M32 = value; break; default: M33 = value; break;
                }
            }
        }
        public static Transform Identity => new Transform(1);
        public static Transform Translation(Vector3d m) { var t = Identity; t.M03 = m.X; t.M13 = m.Y; t.M23 = m.Z; return t; }

        public static Transform Rotation(double angle, Vector3d axis, Point3d center) => Rotation(Math.Sin(angle), Math.Cos(angle), axis, center);
        public static Transform Rotation(double sinAngle, double cosAngle, Vector3d axis, Point3d center)
        {
            var a = axis; a.Unitize();
            // quarter turns come out exact
            if (Math.Abs(sinAngle) < 1e-15) sinAngle = 0;
            if (Math.Abs(cosAngle) < 1e-15) cosAngle = 0;
            double s = sinAngle, c = cosAngle, t = 1 - c, x = a.X, y = a.Y, z = a.Z;
            var r = Identity;
            r.M00 = t * x * x + c; r.M01 = t * x * y - s * z; r.M02 = t * x * z + s * y;
            r.M10 = t * x * y + s * z; r.M11 = t * y * y + c; r.M12 = t * y * z - s * x;
            r.M20 = t * x * z - s * y; r.M21 = t * y * z + s * x; r.M22 = t * z * z + c;
            var o = (Vector3d)center;
            return Translation(o) * r * Translation(-o);
        }
        public static Transform Scale(Point3d anchor, double scaleFactor) => Scale(new Plane(anchor, Vector3d.XAxis, Vector3d.YAxis), scaleFactor, scaleFactor, scaleFactor);
        public static Transform Scale(Plane plane, double xScale, double yScale, double zScale)
        {
            var s = Identity; s.M00 = xScale; s.M11 = yScale; s.M22 = zScale;
            return PlaneToPlane(Plane.WorldXY, plane) * s * PlaneToPlane(plane, Plane.WorldXY);
        }
        public static Transform Mirror(Point3d pointOnMirrorPlane, Vector3d normalToMirrorPlane)
        {
            var n = normalToMirrorPlane; n.Unitize();
            var m = Identity;
            for (int i = 0; i < 3; i++)
                for (int j = 0; j < 3; j++)
                    m[i, j] = (i == j ? 1 : 0) - 2 * n[i] * n[j];
            double d = 2 * (n * (Vector3d)pointOnMirrorPlane);
            m.M03 = d * n.X; m.M13 = d * n.Y; m.M23 = d * n.Z;
            return m;
        }
        public static Transform Mirror(Plane mirrorPlane) => Mirror(mirrorPlane.Origin, mirrorPlane.ZAxis);
        public static Transform PlaneToPlane(Plane plane0, Plane plane1)
        {
            // world coords of p -> plane0 coords -> same coords in plane1
            var a = Identity; // plane0 frame -> world, inverted = transpose
            a.M00 = plane0.XAxis.X; a.M01 = plane0.XAxis.Y; a.M02 = plane0.XAxis.Z;
            a.M10 = plane0.YAxis.X; a.M11 = plane0.YAxis.Y; a.M12 = plane0.YAxis.Z;
            a.M20 = plane0.ZAxis.X; a.M21 = plane0.ZAxis.Y; a.M22 = plane0.ZAxis.Z;
            var b = Identity;
            b.M00 = plane1.XAxis.X; b.M10 = plane1.XAxis.Y; b.M20 = plane1.XAxis.Z;
            b.M01 = plane1.YAxis.X; b.M11 = plane1.YAxis.Y; b.M21 = plane1.YAxis.Z;
            b.M02 = plane1.ZAxis.X; b.M12 = plane1.ZAxis.Y; b.M22 = plane1.ZAxis.Z;
            return Translation((Vector3d)plane1.Origin) * b * a * Translation(-(Vector3d)plane0.Origin);
        }
        // maps coordinates in plane0's frame to coordinates in plane1's frame
        public static Transform PlanarProjection(Plane plane)
        {
            var n = plane.ZAxis; n.Unitize();
            var m = Identity;
            for (int i = 0; i < 3; i++)
                for (int j = 0; j < 3; j++)
                    m[i, j] = (i == j ? 1 : 0) - n[i] * n[j];
            double d = n * (Vector3d)plane.Origin;
            m.M03 = d * n.X; m.M13 = d * n.Y; m.M23 = d * n.Z;
            return m;
        }

        public static Transform operator *(Transform a, Transform b)
        {
            var r = new Transform();
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                {
                    double s = 0;
                    for (int k = 0; k < 4; k++) s += a[i, k] * b[k, j];
                    r[i, j] = s;
                }
            return r;
        }
        public static Point3d operator *(Transform m, Point3d p)
        {
            double w = m.M30 * p.X + m.M31 * p.Y + m.M32 * p.Z + m.M33;
            if (w == 0) w = 1;
            return new Point3d((m.M00 * p.X + m.M01 * p.Y + m.M02 * p.Z + m.M03) / w,
                (m.M10 * p.X + m.M11 * p.Y + m.M12 * p.Z + m.M13) / w,
                (m.M20 * p.X + m.M21 * p.Y + m.M22 * p.Z + m.M23) / w);
        }
        public static Vector3d operator *(Transform m, Vector3d v) =>
            new Vector3d(m.M00 * v.X + m.M01 * v.Y + m.M02 * v.Z, m.M10 * v.X + m.M11 * v.Y + m.M12 * v.Z, m.M20 * v.X + m.M21 * v.Y + m.M22 * v.Z);
        public static bool operator ==(Transform a, Transform b) { for (int i = 0; i < 16; i++) if (a[i / 4, i % 4] != b[i / 4, i % 4]) return false; return true; }
        public static bool operator !=(Transform a, Transform b) => !(a == b);

        public bool Equals(Transform o) => this == o;
        public override bool Equals(object obj) => obj is Transform t && this == t;
        public override int GetHashCode() { int h = 0; for (int i = 0; i < 16; i++) h = h * 31 + this[i / 4, i % 4].GetHashCode(); return h; }
        public override string ToString()
        {
            var s = "";
            for (int i = 0; i < 4; i++) s += (i > 0 ? "," : "") + "R" + i + "=(" + RhinoMath.Fmt(this[i, 0]) + "," + RhinoMath.Fmt(this[i, 1]) + "," + RhinoMath.Fmt(this[i, 2]) + "," + RhinoMath.Fmt(this[i, 3]) + ")";
            return s;
        }
    }
}
