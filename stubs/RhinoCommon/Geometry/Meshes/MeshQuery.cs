// Stand-in for RhinoCommon's mesh queries and constructors (closest point, inside test, colour and
// normal at a mesh point, meshes from a closed polyline or from lines): the CAD host can't be had
// here. Closest point and inside test are brute force over the faces' triangles; polygons are
// triangulated by ear clipping in their best-fit plane (a convex quadrangle stays one quad).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Rhino.Geometry
{
    public partial class Mesh
    {
        // Closest point on triangle abc with its barycentric weights (Ericson's region test).
        internal static Point3d ClosestOnTriangle(Point3d p, Point3d a, Point3d b, Point3d c, out double wa, out double wb, out double wc)
        {
            Vector3d ab = b - a, ac = c - a, ap = p - a;
            double d1 = ab * ap, d2 = ac * ap;
            wa = 1; wb = 0; wc = 0;
            if (d1 <= 0 && d2 <= 0) return a;
            Vector3d bp = p - b; double d3 = ab * bp, d4 = ac * bp;
            if (d3 >= 0 && d4 <= d3) { wa = 0; wb = 1; return b; }
            double vc = d1 * d4 - d3 * d2;
            if (vc <= 0 && d1 >= 0 && d3 <= 0) { double v = d1 / (d1 - d3); wa = 1 - v; wb = v; return a + v * ab; }
            Vector3d cp = p - c; double d5 = ab * cp, d6 = ac * cp;
            if (d6 >= 0 && d5 <= d6) { wa = 0; wc = 1; return c; }
            double vb = d5 * d2 - d1 * d6;
            if (vb <= 0 && d2 >= 0 && d6 <= 0) { double w = d2 / (d2 - d6); wa = 1 - w; wc = w; return a + w * ac; }
            double va = d3 * d6 - d5 * d4;
            if (va <= 0 && d4 - d3 >= 0 && d5 - d6 >= 0)
            {
                double w = (d4 - d3) / ((d4 - d3) + (d5 - d6));
                wa = 0; wb = 1 - w; wc = w; return b + w * (c - b);
            }
            double den = 1 / (va + vb + vc);
            wb = vb * den; wc = vc * den; wa = 1 - wb - wc;
            return a + ab * wb + ac * wc;
        }

        public MeshPoint ClosestMeshPoint(Point3d testPoint, double maximumDistance)
        {
            MeshPoint best = null;
            double bd = double.MaxValue;
            for (int f = 0; f < F.Count; f++)
                foreach (var t in Triangles(f))
                {
                    Point3d q = ClosestOnTriangle(testPoint, t.a, t.b, t.c, out double wa, out double wb, out double wc);
                    double d = q.DistanceTo(testPoint);
                    if (d >= bd) continue;
                    bd = d;
                    var w = new double[4]; w[t.ia] += wa; w[t.ib] += wb; w[t.ic] += wc;
                    best = new MeshPoint { Mesh = this, FaceIndex = f, Point = q, T = w };
                }
            if (best == null || (maximumDistance > 0 && bd > maximumDistance)) return null;
            return best;
        }

        public Point3d ClosestPoint(Point3d testPoint)
        {
            var mp = ClosestMeshPoint(testPoint, 0);
            return mp == null ? Point3d.Unset : mp.Point;
        }

        public Vector3d NormalAt(MeshPoint meshPoint)
        {
            if (meshPoint == null) return Vector3d.Unset;
            if (!HasNormals) return FaceNormal(meshPoint.FaceIndex);
            int[] c = F[meshPoint.FaceIndex].Corners;
            var n = new Vector3d();
            for (int k = 0; k < c.Length; k++) n += meshPoint.T[k] * (Vector3d)N[c[k]];
            n.Unitize();
            return n;
        }

        public Color ColorAt(MeshPoint meshPoint)
        {
            // A null mesh point or a mesh without vertex colours gives Color.Black in this stub,
            // unlike RhinoCommon, which returns Color.Transparent in those cases.
            if (meshPoint == null || !HasColors) return Color.Black;
            int[] c = F[meshPoint.FaceIndex].Corners;
            double r = 0, g = 0, b = 0, a = 0;
            for (int k = 0; k < c.Length; k++)
            {
                double w = meshPoint.T[k]; Color x = Col[c[k]];
                r += w * x.R; g += w * x.G; b += w * x.B; a += w * x.A;
            }
            int B(double v) => Math.Max(0, Math.Min(255, (int)Math.Round(v)));
            return Color.FromArgb(B(a), B(r), B(g), B(b));
        }

        // Ray parity test along a skew direction; points within tolerance count as inside
        // unless strictlyIn. Open meshes have no inside.
        public bool IsPointInside(Point3d point, double tolerance, bool strictlyIn)
        {
            if (!IsClosed) return false;
            var mp = ClosestMeshPoint(point, 0);
            if (mp != null && mp.Point.DistanceTo(point) <= tolerance) return !strictlyIn;
            var dir = new Vector3d(0.3141, 0.5926, 0.7418); // skew, so rays from points at round offsets miss edges and corners
            int hits = 0;
            for (int f = 0; f < F.Count; f++)
                foreach (var t in Triangles(f))
                    if (RayHit(point, dir, t.a, t.b, t.c, out double s) && s > 0) hits++;
            return hits % 2 == 1;
        }

        // Möller-Trumbore ray/triangle test; s is the ray parameter of the hit.
        internal static bool RayHit(Point3d o, Vector3d d, Point3d a, Point3d b, Point3d c, out double s)
        {
            s = 0;
            Vector3d e1 = b - a, e2 = c - a, p = Vector3d.CrossProduct(d, e2);
            double det = e1 * p;
            if (Math.Abs(det) < 1e-14) return false;
            Vector3d tv = o - a;
            double u = (tv * p) / det;
            if (u < 0 || u > 1) return false;
            Vector3d q = Vector3d.CrossProduct(tv, e1);
            double v = (d * q) / det;
            if (v < 0 || u + v > 1) return false;
            s = (e2 * q) / det;
            return true;
        }

        // Corner index lists (triangles, or one quad for a convex quadrangle) covering a simple
        // polygon, by ear clipping in the polygon's best-fit plane.
        internal static List<int[]> Triangulate(List<Point3d> poly)
        {
            var res = new List<int[]>();
            int n = poly.Count;
            if (n < 3) return res;
            var nrm = new Vector3d();
            for (int k = 0; k < n; k++)
            {
                Point3d p = poly[k], q = poly[(k + 1) % n];
                nrm += new Vector3d((p.Y - q.Y) * (p.Z + q.Z), (p.Z - q.Z) * (p.X + q.X), (p.X - q.X) * (p.Y + q.Y));
            }
            if (!nrm.Unitize()) nrm = Vector3d.ZAxis;
            var pl = new Plane(poly[0], nrm);
            var uv = poly.Select(p => { pl.ClosestParameter(p, out double s, out double t); return (s, t); }).ToList();
            double Cross((double s, double t) a, (double s, double t) b, (double s, double t) c) => (b.s - a.s) * (c.t - a.t) - (b.t - a.t) * (c.s - a.s);
            if (n == 3) { res.Add(new[] { 0, 1, 2 }); return res; }
            if (n == 4 && Enumerable.Range(0, 4).All(k => Cross(uv[k], uv[(k + 1) % 4], uv[(k + 2) % 4]) > 0))
            {
                res.Add(new[] { 0, 1, 2, 3 }); return res;
            }
            var idx = Enumerable.Range(0, n).ToList();
            int guard = 0;
            while (idx.Count > 3 && guard++ < 10 * n)
            {
                bool cut = false;
                for (int k = 0; k < idx.Count; k++)
                {
                    int a = idx[(k + idx.Count - 1) % idx.Count], b = idx[k], c = idx[(k + 1) % idx.Count];
                    if (Cross(uv[a], uv[b], uv[c]) <= 1e-12) continue;
                    bool inside = idx.Any(o => o != a && o != b && o != c &&
                        Cross(uv[a], uv[b], uv[o]) >= 0 && Cross(uv[b], uv[c], uv[o]) >= 0 && Cross(uv[c], uv[a], uv[o]) >= 0);
                    if (inside) continue;
                    res.Add(new[] { a, b, c }); idx.RemoveAt(k); cut = true; break;
                }
                if (!cut) { res.Add(new[] { idx[0], idx[1], idx[2] }); idx.RemoveAt(1); }
            }
            if (idx.Count == 3) res.Add(new[] { idx[0], idx[1], idx[2] });
            return res;
        }

        public static Mesh CreateFromClosedPolyline(Polyline polyline)
        {
            if (polyline == null) return null;
            var pts = polyline.ToList();
            if (pts.Count > 1 && pts[0].DistanceTo(pts[pts.Count - 1]) < 1e-12) pts.RemoveAt(pts.Count - 1);
            if (pts.Count < 3) return null;
            var m = new Mesh();
            m.V.AddRange(pts);
            foreach (var c in Triangulate(pts)) m.F.Add(c.Length == 4 ? new MeshFace(c[0], c[1], c[2], c[3]) : new MeshFace(c[0], c[1], c[2]));
            m.Normals.ComputeNormals();
            return m;
        }

        // Faces of the planar graph the lines make (ends merged within tolerance, dangling
        // lines dropped); faces with more than maxFaceValence sides are left out.
        public static Mesh CreateFromLines(Curve[] lines, int maxFaceValence, double tolerance)
        {
            var pts = new List<Point3d>();
            int Id(Point3d p)
            {
                for (int i = 0; i < pts.Count; i++) if (pts[i].DistanceTo(p) <= tolerance) return i;
                pts.Add(p); return pts.Count - 1;
            }
            var nb = new List<HashSet<int>>();
            foreach (var c in lines)
            {
                if (c == null) continue;
                int a = Id(c.PointAtStart), b = Id(c.PointAtEnd);
                while (nb.Count < pts.Count) nb.Add(new HashSet<int>());
                if (a != b) { nb[a].Add(b); nb[b].Add(a); }
            }
            var m = new Mesh();
            if (pts.Count < 3 || !Plane.FitPlaneToPoints(pts, out Plane pl)) return m;
            bool pruned = true;
            while (pruned)
            {
                pruned = false;
                for (int i = 0; i < nb.Count; i++)
                    if (nb[i].Count == 1) { int j = nb[i].First(); nb[j].Remove(i); nb[i].Clear(); pruned = true; }
            }
            var uv = pts.Select(p => { pl.ClosestParameter(p, out double s, out double t); return (s, t); }).ToList();
            double Ang(int a, int b) => Math.Atan2(uv[b].t - uv[a].t, uv[b].s - uv[a].s);
            var sorted = nb.Select((s, i) => s.OrderBy(j => Ang(i, j)).ToList()).ToList();
            var used = new HashSet<(int, int)>();
            m.V.AddRange(pts);
            for (int a0 = 0; a0 < pts.Count; a0++)
                foreach (int b0 in sorted[a0])
                {
                    if (used.Contains((a0, b0))) continue;
                    var face = new List<int>();
                    int a = a0, b = b0;
                    while (used.Add((a, b)) && face.Count <= pts.Count)
                    {
                        face.Add(a);
                        var around = sorted[b];
                        int k = around.IndexOf(a);
                        int c = around[(k + around.Count - 1) % around.Count];
                        a = b; b = c;
                    }
                    double area = 0;
                    for (int k = 0; k < face.Count; k++) { var p = uv[face[k]]; var q = uv[face[(k + 1) % face.Count]]; area += p.s * q.t - q.s * p.t; }
                    if (area <= 0 || face.Count < 3 || face.Count > maxFaceValence) continue;
                    foreach (var c in Triangulate(face.Select(i => pts[i]).ToList()))
                        m.F.Add(c.Length == 4 ? new MeshFace(face[c[0]], face[c[1]], face[c[2]], face[c[3]]) : new MeshFace(face[c[0]], face[c[1]], face[c[2]]));
                }
            m.Compact();
            m.Normals.ComputeNormals();
            return m;
        }
    }
}
