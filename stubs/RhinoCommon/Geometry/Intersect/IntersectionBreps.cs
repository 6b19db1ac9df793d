// Stand-in for the CAD host's brep intersections; the host can't be had here.
// BrepBrep intersects the faces' tessellations triangle by triangle and chains the segments into polylines
// (so curved results are fine polylines); no separate intersection points are reported.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Intersect
{
    public static partial class Intersection
    {
        public static bool BrepBrep(Brep brepA, Brep brepB, double tolerance, out Curve[] intersectionCurves, out Point3d[] intersectionPoints)
        {
            intersectionCurves = new Curve[0]; intersectionPoints = new Point3d[0];
            if (brepA == null || brepB == null) return false;
            var ta = brepA.F.SelectMany(Brep.Triangles).ToList();
            var tb = brepB.F.SelectMany(Brep.Triangles).ToList();
            var bb = tb.Select(t => new BoundingBox(t)).ToList();
            var segs = new List<Point3d[]>();
            foreach (var a in ta)
            {
                var ba = new BoundingBox(a);
                for (int j = 0; j < tb.Count; j++)
                {
                    var b = bb[j];
                    if (b.Min.X > ba.Max.X || b.Max.X < ba.Min.X || b.Min.Y > ba.Max.Y || b.Max.Y < ba.Min.Y || b.Min.Z > ba.Max.Z || b.Max.Z < ba.Min.Z) continue;
                    var s = TriTri(a, tb[j]);
                    if (s == null || s[0].DistanceTo(s[1]) <= 1e-12) continue;
                    // an edge lying in the other surface comes from both of its triangles: keep it once
                    if (!segs.Any(q => (q[0].DistanceTo(s[0]) <= 1e-9 && q[1].DistanceTo(s[1]) <= 1e-9) || (q[0].DistanceTo(s[1]) <= 1e-9 && q[1].DistanceTo(s[0]) <= 1e-9))) segs.Add(s);
                }
            }
            intersectionCurves = Chain(segs, Math.Max(tolerance, 1e-9)).Select(p => p.Count == 2 ? new LineCurve(p[0], p[1]) : (Curve)new PolylineCurve(p)).ToArray();
            return true;
        }

        // the piece of triangle t on the plane of u, as parameters along the line dir through o
        static bool Cut(Point3d[] t, Point3d o, Vector3d n, Point3d lo, Vector3d dir, out double t0, out double t1)
        {
            t0 = double.MaxValue; t1 = double.MinValue;
            var d = t.Select(p => (p - o) * n).ToArray();
            if (d.All(x => x > 0) || d.All(x => x < 0) || d.All(x => x == 0)) return false;
            for (int i = 0; i < 3; i++)
            {
                int j = (i + 1) % 3;
                var pts = new List<Point3d>();
                if (d[i] == 0) pts.Add(t[i]);
                if (d[i] * d[j] < 0) pts.Add(t[i] + (t[j] - t[i]) * (d[i] / (d[i] - d[j])));
                foreach (var p in pts) { double s = (p - lo) * dir; t0 = Math.Min(t0, s); t1 = Math.Max(t1, s); }
            }
            return t0 <= t1;
        }

        static Point3d[] TriTri(Point3d[] a, Point3d[] b)
        {
            var na = Vector3d.CrossProduct(a[1] - a[0], a[2] - a[0]); var nb = Vector3d.CrossProduct(b[1] - b[0], b[2] - b[0]);
            var dir = Vector3d.CrossProduct(na, nb);
            if (!dir.Unitize()) return null;
            var lo = a[0];
            if (!Cut(a, b[0], nb, lo, dir, out double a0, out double a1) || !Cut(b, a[0], na, lo, dir, out double b0, out double b1)) return null;
            double s0 = Math.Max(a0, b0), s1 = Math.Min(a1, b1);
            if (s0 > s1) return null;
            // points on the common line: project the cut of a onto it
            var p = PointOnBoth(a, b[0], nb, lo, dir);
            return new[] { p + dir * (s0 - (p - lo) * dir), p + dir * (s1 - (p - lo) * dir) };
        }

        static Point3d PointOnBoth(Point3d[] a, Point3d o, Vector3d n, Point3d lo, Vector3d dir)
        {
            var d = a.Select(p => (p - o) * n).ToArray();
            for (int i = 0; i < 3; i++)
            {
                int j = (i + 1) % 3;
                if (d[i] == 0) return a[i];
                if (d[i] * d[j] < 0) return a[i] + (a[j] - a[i]) * (d[i] / (d[i] - d[j]));
            }
            return lo;
        }

        static List<List<Point3d>> Chain(List<Point3d[]> segs, double tol)
        {
            var res = new List<List<Point3d>>();
            var used = new bool[segs.Count];
            for (int s = 0; s < segs.Count; s++)
            {
                if (used[s]) continue;
                used[s] = true;
                var pl = new List<Point3d> { segs[s][0], segs[s][1] };
                for (int side = 0; side < 2; side++)
                {
                    for (bool grown = true; grown;)
                    {
                        grown = false;
                        var end = pl[pl.Count - 1];
                        for (int k = 0; k < segs.Count; k++)
                        {
                            if (used[k]) continue;
                            int m = segs[k][0].DistanceTo(end) <= tol ? 1 : segs[k][1].DistanceTo(end) <= tol ? 0 : -1;
                            if (m < 0) continue;
                            used[k] = true; grown = true;
                            if (segs[k][m].DistanceTo(end) > tol) pl.Add(segs[k][m]);
                            break;
                        }
                    }
                    pl.Reverse();
                }
                if (pl.Count > 2 && pl[0].DistanceTo(pl[pl.Count - 1]) <= tol) pl[pl.Count - 1] = pl[0];
                res.Add(pl);
            }
            return res;
        }
    }
}
