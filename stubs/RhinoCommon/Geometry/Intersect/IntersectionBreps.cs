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
        /// <summary>
        /// The tolerance here only widens the bounding-box test and sets the gap bridged when
        /// segments are chained. Each triangle cut uses its own rounding threshold, and the
        /// result's deviation from the true intersection is not held to the tolerance as it is in
        /// RhinoCommon.
        /// </summary>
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
                    var b = bb[j]; double g = Math.Max(tolerance, 1e-9); // boxes apart by rounding may still touch
                    if (b.Min.X > ba.Max.X + g || b.Max.X < ba.Min.X - g || b.Min.Y > ba.Max.Y + g || b.Max.Y < ba.Min.Y - g || b.Min.Z > ba.Max.Z + g || b.Max.Z < ba.Min.Z - g) continue;
                    var s = TriTri(a, tb[j]);
                    if (s == null || s[0].DistanceTo(s[1]) <= 1e-12) continue;
                    // an edge lying in the other surface comes from both of its triangles: keep it once
                    if (!segs.Any(q => (q[0].DistanceTo(s[0]) <= 1e-9 && q[1].DistanceTo(s[1]) <= 1e-9) || (q[0].DistanceTo(s[1]) <= 1e-9 && q[1].DistanceTo(s[0]) <= 1e-9))) segs.Add(s);
                }
            }
            intersectionCurves = Chain(segs, Math.Max(tolerance, 1e-9)).Select(p => p.Count == 2 ? new LineCurve(p[0], p[1]) : (Curve)new PolylineCurve(p)).ToArray();
            return true;
        }

        // the smaller triangle cut by the plane of the larger, clipped to the larger in its plane; distances within
        // rounding of the coordinates count as 0 (so an edge lying in the other face comes out whole)
        static Point3d[] TriTri(Point3d[] a, Point3d[] b)
        {
            var na = Vector3d.CrossProduct(a[1] - a[0], a[2] - a[0]); var nb = Vector3d.CrossProduct(b[1] - b[0], b[2] - b[0]);
            if (na.Length > nb.Length) { var t = a; a = b; b = t; na = nb; nb = Vector3d.CrossProduct(b[1] - b[0], b[2] - b[0]); }
            if (na.Length == 0 || !nb.Unitize()) return null;
            double e = 1e-9 * Math.Max(1, a.Concat(b).Max(p => Math.Max(Math.Abs(p.X), Math.Max(Math.Abs(p.Y), Math.Abs(p.Z)))));
            var d = a.Select(p => (p - b[0]) * nb).Select(x => Math.Abs(x) <= e ? 0 : x).ToArray();
            if (d.All(x => x == 0)) return null;
            var pts = new List<Point3d>();
            for (int i = 0; i < 3; i++)
            {
                int j = (i + 1) % 3;
                if (d[i] == 0) pts.Add(a[i]);
                if (d[i] * d[j] < 0) pts.Add(a[i] + (a[j] - a[i]) * (d[i] / (d[i] - d[j])));
            }
            if (pts.Count < 2) return null;
            Point3d p0 = pts[0], p1 = pts[pts.Count - 1];
            double t0 = 0, t1 = 1;
            for (int i = 0; i < 3; i++)
            {
                var ed = b[(i + 1) % 3] - b[i];
                double g0 = Vector3d.CrossProduct(ed, p0 - b[i]) * nb / ed.Length, g1 = Vector3d.CrossProduct(ed, p1 - b[i]) * nb / ed.Length;
                if (Math.Abs(g0) <= e) g0 = 0;
                if (Math.Abs(g1) <= e) g1 = 0;
                if (g0 < 0 && g1 < 0) return null;
                if (g0 < 0) t0 = Math.Max(t0, g0 / (g0 - g1));
                else if (g1 < 0) t1 = Math.Min(t1, g0 / (g0 - g1));
            }
            if ((t1 - t0) * p0.DistanceTo(p1) <= e) return null;
            return new[] { p0 + (p1 - p0) * t0, p0 + (p1 - p0) * t1 };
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
