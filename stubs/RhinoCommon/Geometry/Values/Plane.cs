// Stand-in for the CAD host's Plane value type (the host can't be had here). Exact geometry.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
    public struct Plane : IEquatable<Plane>
    {
        public Point3d Origin;
        public Vector3d XAxis, YAxis, ZAxis;

        public Plane(Point3d origin, Vector3d xDirection, Vector3d yDirection)
        {
            Origin = origin;
            XAxis = xDirection; XAxis.Unitize();
            YAxis = yDirection - (yDirection * XAxis) * XAxis; YAxis.Unitize();
            ZAxis = Vector3d.CrossProduct(XAxis, YAxis); ZAxis.Unitize();
        }
        public Plane(Point3d origin, Vector3d normal)
        {
            Origin = origin;
            ZAxis = normal; ZAxis.Unitize();
            // The x axis comes from this stub's PerpendicularTo, which always gives a horizontal
            // vector, or the x direction for a vertical normal. So for a tilted normal, the axes
            // here can differ from those the host builds.
            XAxis = new Vector3d(); XAxis.PerpendicularTo(ZAxis); XAxis.Unitize();
            YAxis = Vector3d.CrossProduct(ZAxis, XAxis); YAxis.Unitize();
        }
        public Plane(Point3d origin, Point3d xPoint, Point3d yPoint) : this(origin, xPoint - origin, yPoint - origin) { }

        public static Plane WorldXY => new Plane { Origin = Point3d.Origin, XAxis = Vector3d.XAxis, YAxis = Vector3d.YAxis, ZAxis = Vector3d.ZAxis };
        public static Plane Unset => new Plane { Origin = Point3d.Unset, XAxis = Vector3d.Unset, YAxis = Vector3d.Unset, ZAxis = Vector3d.Unset };

        public Vector3d Normal => ZAxis;
        public bool IsValid => Origin.IsValid && ZAxis.IsValid && Math.Abs(XAxis.Length - 1) < 1e-6 && Math.Abs(YAxis.Length - 1) < 1e-6
            && Math.Abs(XAxis * YAxis) < 1e-6 && Math.Abs(ZAxis * XAxis) < 1e-6 && Math.Abs(ZAxis * YAxis) < 1e-6;

        public Point3d PointAt(double u, double v) => Origin + u * XAxis + v * YAxis;
        public Point3d PointAt(double u, double v, double w) => Origin + u * XAxis + v * YAxis + w * ZAxis;
        public bool ClosestParameter(Point3d p, out double s, out double t)
        {
            Vector3d d = p - Origin;
            s = d * XAxis; t = d * YAxis;
            return true;
        }
        public Point3d ClosestPoint(Point3d p) { ClosestParameter(p, out double s, out double t); return PointAt(s, t); }
        public double DistanceTo(Point3d p) => (p - Origin) * ZAxis;
        public double ValueAt(Point3d p) => (p - Origin) * ZAxis;
        public void Flip() { Vector3d t = XAxis; XAxis = YAxis; YAxis = t; ZAxis = -ZAxis; }
        public bool Transform(Transform xf)
        {
            Point3d o = xf * Origin, px = xf * (Origin + XAxis), py = xf * (Origin + YAxis);
            Plane p = new Plane(o, px - o, py - o);
            if (!p.IsValid) return false;
            this = p;
            return true;
        }
        public bool Rotate(double angle, Vector3d axis) => Rotate(angle, axis, Origin);
        public bool Rotate(double angle, Vector3d axis, Point3d center) => Transform(Geometry.Transform.Rotation(angle, axis, center));
        /// <summary>
        /// This stub returns a bool, while the host's FitPlaneToPoints returns a PlaneFitResult
        /// value. Here fewer than three points give false with Plane.Unset, and every other input
        /// gives true.
        /// </summary>
        public static bool FitPlaneToPoints(IEnumerable<Point3d> points, out Plane plane)
        {
            plane = Unset;
            var pts = new List<Point3d>(points);
            if (pts.Count < 3) return false;
            Point3d c = Point3d.Origin;
            foreach (var p in pts) c += p;
            c /= pts.Count;
            // covariance matrix; the normal is its eigenvector of smallest eigenvalue (Jacobi sweeps)
            var m = new double[3, 3];
            foreach (var p in pts) { var d = p - c; for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) m[i, j] += d[i] * d[j]; }
            var v = new double[3, 3] { { 1, 0, 0 }, { 0, 1, 0 }, { 0, 0, 1 } };
            for (int sweep = 0; sweep < 50; sweep++)
                for (int p = 0; p < 2; p++)
                    for (int q = p + 1; q < 3; q++)
                    {
                        if (Math.Abs(m[p, q]) < 1e-300) continue;
                        double th = 0.5 * Math.Atan2(2 * m[p, q], m[q, q] - m[p, p]), cs = Math.Cos(th), sn = Math.Sin(th);
                        for (int k = 0; k < 3; k++) { double a = m[k, p], b = m[k, q]; m[k, p] = cs * a - sn * b; m[k, q] = sn * a + cs * b; }
                        for (int k = 0; k < 3; k++) { double a = m[p, k], b = m[q, k]; m[p, k] = cs * a - sn * b; m[q, k] = sn * a + cs * b; }
                        for (int k = 0; k < 3; k++) { double a = v[k, p], b = v[k, q]; v[k, p] = cs * a - sn * b; v[k, q] = sn * a + cs * b; }
                    }
            int lo = 0, hi = 0;
            for (int i = 1; i < 3; i++) { if (m[i, i] < m[lo, lo]) lo = i; if (m[i, i] > m[hi, hi]) hi = i; }
            if (lo == hi) hi = (lo + 1) % 3;
            var x = new Vector3d(v[0, hi], v[1, hi], v[2, hi]);
            var n = new Vector3d(v[0, lo], v[1, lo], v[2, lo]);
            if (n.Z < 0) n = -n;
            // a plane parallel to world XY keeps the world axes
            if (Math.Abs(n.X) < 1e-12 && Math.Abs(n.Y) < 1e-12) x = Vector3d.XAxis;
            plane = new Plane(c, x, Vector3d.CrossProduct(n, x));
            return true;
        }
        public static bool operator ==(Plane a, Plane b) => a.Origin == b.Origin && a.XAxis == b.XAxis && a.YAxis == b.YAxis && a.ZAxis == b.ZAxis;
        public static bool operator !=(Plane a, Plane b) => !(a == b);
        public bool Equals(Plane o) => this == o;
        public override bool Equals(object obj) => obj is Plane p && this == p;
        public override int GetHashCode() => Origin.GetHashCode() ^ XAxis.GetHashCode() ^ ZAxis.GetHashCode();
        public override string ToString() => "Origin=" + Origin + " XAxis=" + XAxis + ", YAxis=" + YAxis + ", ZAxis=" + ZAxis;
    }
}
