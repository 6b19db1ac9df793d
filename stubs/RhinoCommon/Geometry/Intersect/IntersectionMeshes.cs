// Stand-in for RhinoCommon's mesh intersections (Intersection.MeshPlane, Intersection.MeshMeshFast):
// the CAD host can't be had here. Both work triangle by triangle (quads split along A-C); mesh-mesh
// tests every pair of triangles whose boxes overlap and skips coplanar pairs.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Intersect
{
    public static partial class Intersection
    {
        // Section polylines, chained through the mesh edges they cross. A vertex lying on the plane
        // counts as above it, so every crossing sits on one edge.
        public static Polyline[] MeshPlane(Mesh mesh, Plane plane)
        {
            if (mesh == null) return null;
            var t = mesh.Topo;
            var d = mesh.V.Select(p => plane.ValueAt(p)).ToArray();
            var segs = new List<(long ka, long kb, Point3d a, Point3d b)>();
            long Key(int u, int v) { u = t.VT[u]; v = t.VT[v]; return (long)Math.Min(u, v) * int.MaxValue + Math.Max(u, v); }
            for (int f = 0; f < mesh.F.Count; f++)
            {
                var c = mesh.F[f].Corners;
                var tris = c.Length == 4 ? new[] { new[] { c[0], c[1], c[2] }, new[] { c[0], c[2], c[3] } } : new[] { c };
                foreach (var tr in tris)
                {
                    var hits = new List<(long k, Point3d p)>();
                    for (int k = 0; k < 3; k++)
                    {
                        int u = tr[k], v = tr[(k + 1) % 3];
                        if ((d[u] >= 0) == (d[v] >= 0)) continue;
                        double s = d[u] / (d[u] - d[v]);
                        Point3d pu = mesh.V[u], pv = mesh.V[v];
                        hits.Add((Key(u, v), pu + s * (pv - pu)));
                    }
                    if (hits.Count == 2) segs.Add((hits[0].k, hits[1].k, hits[0].p, hits[1].p));
                }
            }
            var at = new Dictionary<long, List<int>>();
            for (int i = 0; i < segs.Count; i++)
                foreach (var k in new[] { segs[i].ka, segs[i].kb })
                {
                    if (!at.TryGetValue(k, out var l)) at[k] = l = new List<int>();
                    l.Add(i);
                }
            var done = new bool[segs.Count];
            var res = new List<Polyline>();
            var starts = Enumerable.Range(0, segs.Count).OrderBy(i => at[segs[i].ka].Count == 1 || at[segs[i].kb].Count == 1 ? 0 : 1).ToList();
            foreach (int s0 in starts)
            {
                if (done[s0]) continue;
                done[s0] = true;
                var s = segs[s0];
                bool flip = at[s.ka].Count != 1 && at[s.kb].Count == 1;
                long key = flip ? s.ka : s.kb;
                var pts = flip ? new List<Point3d> { s.b, s.a } : new List<Point3d> { s.a, s.b };
                while (true)
                {
                    int nx = at[key].FirstOrDefault(i => !done[i]);
                    if (at[key].All(i => done[i])) break;
                    done[nx] = true;
                    var n = segs[nx];
                    if (n.ka == key) { pts.Add(n.b); key = n.kb; } else { pts.Add(n.a); key = n.ka; }
                }
                var clean = new List<Point3d>();
                foreach (var p in pts) if (clean.Count == 0 || clean[clean.Count - 1].DistanceTo(p) > 1e-12) clean.Add(p);
                if (clean.Count >= 2) res.Add(new Polyline(clean));
            }
            // When the plane misses the mesh this stub returns an empty array, unlike RhinoCommon,
            // which gives null when no intersections are found.
            return res.ToArray();
        }

        public static Line[] MeshMeshFast(Mesh meshA, Mesh meshB)
        {
            var res = new List<Line>();
            var ta = Tris(meshA); var tb = Tris(meshB);
            foreach (var a in ta)
                foreach (var b in tb)
                {
                    if (!Overlap(a.box, b.box)) continue;
                    if (TriTri(a.p, b.p, out Line l)) res.Add(l);
                }
            return res.ToArray();
        }

        static List<(Point3d[] p, BoundingBox box)> Tris(Mesh m)
        {
            var l = new List<(Point3d[], BoundingBox)>();
            for (int f = 0; f < m.F.Count; f++)
                foreach (var t in m.Triangles(f)) l.Add((new[] { t.a, t.b, t.c }, new BoundingBox(new[] { t.a, t.b, t.c })));
            return l;
        }

        static bool Overlap(BoundingBox a, BoundingBox b) =>
            a.Min.X <= b.Max.X && b.Min.X <= a.Max.X && a.Min.Y <= b.Max.Y && b.Min.Y <= a.Max.Y && a.Min.Z <= b.Max.Z && b.Min.Z <= a.Max.Z;

        // Part of triangle t cut by the plane (n, o), as two points.
        static bool Cut(Point3d[] t, Vector3d n, Point3d o, out Point3d p, out Point3d q)
        {
            p = q = Point3d.Unset;
            var d = t.Select(x => (x - o) * n).ToArray();
            var pts = new List<Point3d>();
            for (int k = 0; k < 3; k++)
            {
                if (Math.Abs(d[k]) < 1e-12) pts.Add(t[k]);
                int j = (k + 1) % 3;
                if (d[k] * d[j] < 0 && Math.Abs(d[k]) >= 1e-12 && Math.Abs(d[j]) >= 1e-12)
                    pts.Add(t[k] + d[k] / (d[k] - d[j]) * (t[j] - t[k]));
            }
            if (pts.Count < 1) return false;
            p = pts[0]; q = pts[pts.Count - 1];
            return true;
        }

        static bool TriTri(Point3d[] a, Point3d[] b, out Line line)
        {
            line = Line.Unset;
            Vector3d na = Vector3d.CrossProduct(a[1] - a[0], a[2] - a[0]), nb = Vector3d.CrossProduct(b[1] - b[0], b[2] - b[0]);
            if (!na.Unitize() || !nb.Unitize()) return false;
            Vector3d dir = Vector3d.CrossProduct(na, nb);
            if (dir.Length < 1e-10) return false;
            if (!Cut(a, nb, b[0], out Point3d a0, out Point3d a1) || !Cut(b, na, a[0], out Point3d b0, out Point3d b1)) return false;
            double s0 = Math.Min((Vector3d)a0 * dir, (Vector3d)a1 * dir), s1 = Math.Max((Vector3d)a0 * dir, (Vector3d)a1 * dir);
            double r0 = Math.Min((Vector3d)b0 * dir, (Vector3d)b1 * dir), r1 = Math.Max((Vector3d)b0 * dir, (Vector3d)b1 * dir);
            double lo = Math.Max(s0, r0), hi = Math.Min(s1, r1);
            if (lo > hi) return false;
            Point3d At(double s) { Vector3d u = a1 - a0; double ua = (Vector3d)a0 * dir, ub = (Vector3d)a1 * dir; return Math.Abs(ub - ua) < 1e-14 ? a0 : a0 + (s - ua) / (ub - ua) * u; }
            line = new Line(At(lo), At(hi));
            return true;
        }
    }
}
