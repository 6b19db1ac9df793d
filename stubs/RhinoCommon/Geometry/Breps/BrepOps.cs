// Stand-in for the CAD host's brep creation and editing calls; the host can't be had here.
// Plain where the kernel work would outgrow every caller:
// - CreateBooleanDifference returns copies of the first set unchanged and CreateBooleanIntersection returns an
//   empty array: there are no solid booleans between breps.
// - CreateSolid joins the pieces and keeps the closed results; it does not intersect or trim surfaces.
// - CreateOffsetBrep moves flat faces so that shared corners stay shared (sharp corners; `extend` is ignored,
//   no blends) and offsets curved faces along their normals by a fitted surface.
// - BrepFace.Split and MergeCoplanarFaces work on flat faces (planar noding, polygonizing and unions by
//   NetTopologySuite, new edges are polylines); Split leaves a curved face whole.
// - CreateFromLoft rules or interpolates the sections' points: polyline sections with equal point counts are
//   exact, other sections are sampled at 65 points. Start and end points are ignored.
using System;
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.Geometries;
using NtsGeometry = NetTopologySuite.Geometries.Geometry;

namespace Rhino.Geometry
{
    public partial class Brep
    {
        internal const double DefaultTolerance = 1e-6;

        public static Brep CreateFromSurface(Surface surface)
        {
            if (surface == null) return null;
            if (surface is BrepFace bf) return bf.DuplicateFace(false);
            var b = new Brep();
            b.AddFace((Surface)surface.Duplicate(), null, null, false, DefaultTolerance);
            b.Orient();
            return b;
        }

        public static Brep CreateFromBox(Box box)
        {
            var c = box.GetCorners();
            var b = new Brep();
            int[][] quads = { new[] { 0, 3, 2, 1 }, new[] { 0, 1, 5, 4 }, new[] { 1, 2, 6, 5 }, new[] { 2, 3, 7, 6 }, new[] { 3, 0, 4, 7 }, new[] { 4, 5, 6, 7 } };
            foreach (var q in quads) b.AddFace(NurbsSurface.CreateFromCorners(c[q[0]], c[q[1]], c[q[2]], c[q[3]]), null, null, false, DefaultTolerance);
            b.Orient();
            return b;
        }

        public static Brep[] CreatePlanarBreps(Curve inputLoop) => CreatePlanarBreps(new[] { inputLoop }, DefaultTolerance);
        public static Brep[] CreatePlanarBreps(Curve inputLoop, double tolerance) => CreatePlanarBreps(new[] { inputLoop }, tolerance);

        // nested loops alternate outer boundary / hole
        public static Brep[] CreatePlanarBreps(IEnumerable<Curve> inputLoops, double tolerance)
        {
            var cs = new List<Curve>(); var polys = new List<List<Point3d>>(); var normals = new List<Vector3d>(); var areas = new List<double>();
            foreach (var c in inputLoops)
            {
                if (c == null || !(c.IsClosed || c.PointAtStart.DistanceTo(c.PointAtEnd) <= tolerance)) continue;
                var p = Sample(c);
                if (p.Count > 1 && p[0].DistanceTo(p[p.Count - 1]) <= tolerance) p.RemoveAt(p.Count - 1);
                var n = Newell(p);
                if (p.Count < 3 || n.Length <= 1e-12) continue;
                var pl = PlaneFor(p[0], n);
                if (p.Any(q => Math.Abs(pl.DistanceTo(q)) > Math.Max(tolerance, 1e-9))) continue;
                cs.Add(c); polys.Add(p); areas.Add(n.Length / 2); n.Unitize(); normals.Add(n);
            }
            int m = cs.Count;
            bool In(int j, int i)
            {
                if (i == j || areas[i] <= areas[j] || Math.Abs(normals[i] * normals[j]) < 1 - 1e-6) return false;
                var pl = PlaneFor(polys[i][0], normals[i]);
                if (Math.Abs(pl.DistanceTo(polys[j][0])) > Math.Max(tolerance, 1e-9)) return false;
                pl.ClosestParameter(polys[j][0], out double x, out double y);
                return Inside(To2d(pl, polys[i]), x, y);
            }
            var depth = Enumerable.Range(0, m).Select(j => Enumerable.Range(0, m).Count(i => In(j, i))).ToArray();
            var res = new List<Brep>();
            for (int i = 0; i < m; i++)
            {
                if (depth[i] % 2 != 0) continue;
                var loops = new List<List<Curve>> { Segments(cs[i]) };
                for (int j = 0; j < m; j++)
                    if (depth[j] == depth[i] + 1 && In(j, i)) loops.Add(Segments(cs[j]));
                var b = new Brep();
                b.AddPlanarFace(loops, tolerance, normals[i]);
                res.Add(b);
            }
            return res.Count == 0 ? null : res.ToArray();
        }

        /// <summary>
        /// The stub always returns true when otherBrep is not null and ignores compact, unlike
        /// RhinoCommon, which returns true only if edges were joined; the other brep's faces are
        /// copied in even where no edge meets this brep.
        /// </summary>
        public bool Join(Brep otherBrep, double tolerance, bool compact)
        {
            if (otherBrep == null) return false;
            foreach (var f in otherBrep.F.ToList()) CopyFace(otherBrep, f, tolerance);
            Orient();
            return true;
        }

        static bool Touches(Brep a, Brep b, double tol) =>
            a.E.Where(e => e.Valence == 1).Any(e => b.E.Where(x => x.Valence == 1).Any(x => SameCurve(e.poly, e.C, x.poly, x.C, tol, out _)));

        public static Brep[] JoinBreps(IEnumerable<Brep> brepsToJoin, double tolerance)
        {
            var pool = brepsToJoin.Where(b => b != null).Select(b => b.DuplicateBrep()).ToList();
            var res = new List<Brep>();
            while (pool.Count > 0)
            {
                var cur = pool[0]; pool.RemoveAt(0);
                for (bool grown = true; grown;)
                {
                    grown = false;
                    for (int i = 0; i < pool.Count; i++)
                        if (Touches(cur, pool[i], tolerance)) { foreach (var f in pool[i].F) cur.CopyFace(pool[i], f, tolerance); pool.RemoveAt(i--); grown = true; }
                }
                cur.Orient();
                res.Add(cur);
            }
            return res.ToArray();
        }

        public static Brep[] CreateSolid(IEnumerable<Brep> breps, double tolerance) =>
            JoinBreps(breps, tolerance).Where(b => b.IsSolid).ToArray();

        public static Brep[] CreateBooleanDifference(IEnumerable<Brep> firstSet, IEnumerable<Brep> secondSet, double tolerance) =>
            firstSet.Where(b => b != null).Select(b => b.DuplicateBrep()).ToArray();

        public static Brep[] CreateBooleanIntersection(IEnumerable<Brep> firstSet, IEnumerable<Brep> secondSet, double tolerance) => new Brep[0];

        public Brep[] UnjoinEdges(IEnumerable<int> edgesToUnjoin)
        {
            var split = new HashSet<int>(edgesToUnjoin.Where(i => i >= 0 && i < E.Count));
            var root = Enumerable.Range(0, F.Count).ToArray();
            int Find(int i) { while (root[i] != i) i = root[i] = root[root[i]]; return i; }
            foreach (var e in E)
                if (!split.Contains(e.EdgeIndex)) { var fs = e.AdjacentFaces(); for (int k = 1; k < fs.Length; k++) root[Find(fs[k])] = Find(fs[0]); }
            return Enumerable.Range(0, F.Count).GroupBy(Find).Select(g => SubBrep(g, split)).ToArray();
        }

        public Brep RemoveHoles(double tolerance)
        {
            var b = new Brep();
            foreach (var f in F) b.CopyFace(this, f, tolerance, true);
            b.Orient();
            return b;
        }

        // ---- planar regions through NetTopologySuite ----
        internal static readonly GeometryFactory Gf = new GeometryFactory();
        static LinearRing Ring(List<Point2d> p) => Gf.CreateLinearRing(p.Concat(new[] { p[0] }).Select(q => new Coordinate(q.X, q.Y)).ToArray());

        internal Polygon FacePolygon(BrepFace f, Plane pl)
        {
            var rings = f.loops.Select(l => To2d(pl, l.Polygon())).Where(p => p.Count >= 3).Select(Ring).ToList();
            return rings.Count == 0 ? null : Gf.CreatePolygon(rings[0], rings.Skip(1).ToArray());
        }

        // a closed point loop cut at its corners into edge curves
        internal static List<Curve> Chain(List<Point3d> ring)
        {
            int n = ring.Count;
            bool Kink(int i)
            {
                var a = ring[i] - ring[(i + n - 1) % n]; var b = ring[(i + 1) % n] - ring[i];
                return Vector3d.VectorAngle(a, b) > Math.PI / 18;
            }
            var kinks = Enumerable.Range(0, n).Where(Kink).ToList();
            if (kinks.Count == 0) return new List<Curve> { new PolylineCurve(ring.Concat(new[] { ring[0] })) };
            var res = new List<Curve>();
            for (int k = 0; k < kinks.Count; k++)
            {
                int s = kinks[k], e = kinks[(k + 1) % kinks.Count];
                if (e <= s) e += n;
                var pts = Enumerable.Range(s, e - s + 1).Select(i => ring[i % n]).ToList();
                res.Add(pts.Count == 2 ? new LineCurve(pts[0], pts[1]) : (Curve)new PolylineCurve(pts));
            }
            return res;
        }

        internal void AddPolygon(Polygon p, Plane pl, double tol)
        {
            List<Point3d> To3d(LineString r) { var c = r.Coordinates; return c.Take(c.Length - 1).Select(q => pl.PointAt(q.X, q.Y)).ToList(); }
            var loops = new List<List<Curve>> { Chain(To3d(p.Shell)) };
            loops.AddRange(p.Holes.Select(h => Chain(To3d(h))));
            AddPlanarFace(loops, tol, pl.ZAxis);
        }

        void TakeOver(Brep b)
        {
            V = b.V; E = b.E; F = b.F;
            foreach (var v in V) v.brep = this;
            foreach (var e in E) e.brep = this;
            foreach (var f in F) f.brep = this;
        }

        public bool MergeCoplanarFaces(double tolerance)
        {
            var planes = F.Select(f => f.TryGetFacePlane(out var p) ? (Plane?)p : null).ToList();
            var root = Enumerable.Range(0, F.Count).ToArray();
            int Find(int i) { while (root[i] != i) i = root[i] = root[root[i]]; return i; }
            bool merged = false;
            foreach (var e in E)
            {
                var fs = e.AdjacentFaces();
                if (fs.Length != 2 || planes[fs[0]] == null || planes[fs[1]] == null) continue;
                Plane a = planes[fs[0]].Value, b = planes[fs[1]].Value;
                if (a.ZAxis * b.ZAxis > 1 - 1e-8 && Math.Abs(a.DistanceTo(b.Origin)) <= tolerance && Find(fs[0]) != Find(fs[1]))
                { root[Find(fs[1])] = Find(fs[0]); merged = true; }
            }
            if (!merged) return false;
            var nb = new Brep();
            foreach (var g in Enumerable.Range(0, F.Count).GroupBy(Find))
            {
                if (g.Count() == 1) { nb.CopyFace(this, F[g.Key], tolerance); continue; }
                var pl = planes[g.First()].Value;
                var u = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(g.Select(i => (NtsGeometry)FacePolygon(F[i], pl)).Where(x => x != null).ToList());
                u = NetTopologySuite.Simplify.DouglasPeuckerSimplifier.Simplify(u, tolerance * 1e-3);
                for (int i = 0; i < u.NumGeometries; i++) if (u.GetGeometryN(i) is Polygon p) nb.AddPolygon(p, pl, tolerance);
            }
            nb.Orient();
            TakeOver(nb);
            return true;
        }

        // ---- offset ----
        public static Brep[] CreateOffsetBrep(Brep brep, double distance, bool solid, bool extend, double tolerance, out Brep[] outBlends, out Brep[] outWalls)
        {
            outBlends = new Brep[0]; outWalls = new Brep[0];
            if (brep == null) return null;
            var planes = brep.F.Select(f => f.TryGetFacePlane(out var p) ? (Plane?)p : null).ToList();
            Vector3d Disp(Point3d p, BrepFace f)
            {
                var ns = new List<Vector3d>();
                foreach (int i in f.AdjacentFaces().Concat(new[] { f.FaceIndex }))
                {
                    if (planes[i] == null || Math.Abs(planes[i].Value.DistanceTo(p)) > tolerance) continue;
                    var n = planes[i].Value.ZAxis;
                    if (ns.All(q => Math.Abs(q * n) < 1 - 1e-9)) ns.Add(n);
                }
                int m = ns.Count;
                if (m == 0) return Vector3d.Zero;
                // least-norm move with n_k . d = distance for every plane k
                var a = new double[m, m + 1];
                for (int i = 0; i < m; i++) { for (int j = 0; j < m; j++) a[i, j] = ns[i] * ns[j]; a[i, m] = distance; }
                for (int c = 0; c < m; c++)
                {
                    if (Math.Abs(a[c, c]) < 1e-12) return ns[0] * distance;
                    for (int r = 0; r < m; r++)
                        if (r != c) { double k = a[r, c] / a[c, c]; for (int j = 0; j <= m; j++) a[r, j] -= k * a[c, j]; }
                }
                var d = Vector3d.Zero;
                for (int i = 0; i < m; i++) d += ns[i] * (a[i, m] / a[i, i]);
                return d;
            }
            Curve Move(Curve c, BrepFace f)
            {
                if (planes[f.FaceIndex] != null && c.TryGetPolyline(out Polyline pl))
                {
                    var q = pl.Select(p => p + Disp(p, f)).ToList();
                    return q.Count == 2 ? new LineCurve(q[0], q[1]) : (Curve)new PolylineCurve(q);
                }
                var d = c.DuplicateCurve();
                f.ClosestPoint(c.PointAt(c.Domain.Mid), out double u, out double v);
                d.Translate(f.NormalAt(u, v) * distance);
                return d;
            }
            var res = new Brep();
            foreach (var f in brep.F)
            {
                if (planes[f.FaceIndex] != null)
                    res.AddPlanarFace(brep.LoopCurves(f).Select(l => l.Select(c => Move(c, f)).ToList()).ToList(), tolerance, planes[f.FaceIndex].Value.ZAxis);
                else
                    res.AddFace(f.srf.Offset(f.rev ? -distance : distance, tolerance), null, null, f.rev, tolerance);
            }
            if (solid && !brep.IsSolid)
            {
                foreach (var e in brep.E.Where(x => x.Valence == 1))
                {
                    var f = brep.F[e.AdjacentFaces()[0]];
                    var wall = CreateFromLoft(new[] { e.C, Move(e.C, f) }, Point3d.Unset, Point3d.Unset, LoftType.Straight, false);
                    foreach (var w in wall) foreach (var wf in w.F) res.CopyFace(w, wf, tolerance);
                }
                foreach (var f in brep.F) res.CopyFace(brep, f, tolerance);
            }
            res.Orient();
            return new[] { res };
        }

        // ---- loft ----
        public static Brep[] CreateFromLoft(IEnumerable<Curve> curves, Point3d start, Point3d end, LoftType loftType, bool closed)
        {
            var cs = curves.Where(c => c != null).ToList();
            if (cs.Count < 2) return new Brep[0];
            var secs = cs.Select(c => c.TryGetPolyline(out Polyline p) ? p.ToList() : null).ToList();
            if (!secs.All(p => p != null && p.Count == secs[0].Count))
                secs = cs.Select(c => Enumerable.Range(0, 65).Select(i => c.PointAt(c.Domain.ParameterAt(i / 64.0))).ToList()).ToList();
            if (closed && secs.Count > 2) secs.Add(secs[0]);
            int k = secs.Count, n = secs[0].Count;
            int dv = loftType == LoftType.Straight || k == 2 ? 1 : Math.Min(3, k - 1);
            var g = new Point3d[n, k];
            double[,] inv = dv > 1 && loftType != LoftType.Loose ? NurbsSurface.GrevilleInverse(k, dv, out _) : null;
            for (int i = 0; i < n; i++)
            {
                var col = secs.Select(s => s[i]).ToArray();
                if (inv != null) col = NurbsSurface.Solve(inv, col);
                for (int j = 0; j < k; j++) g[i, j] = col[j];
            }
            return new[] { CreateFromSurface(new NurbsSurface(1, dv, g)) };
        }
    }

    public partial class BrepFace
    {
        public Brep Split(IEnumerable<Curve> curves, double tolerance)
        {
            if (!TryGetFacePlane(out var pl)) return DuplicateFace(false);
            var poly = brep.FacePolygon(this, pl);
            var lines = new List<NtsGeometry>();
            foreach (var c in curves)
            {
                if (c == null) continue;
                var p = Brep.To2d(pl, Brep.Sample(c));
                if (p.Count < 2) continue;
                // stretch the ends a little so that cuts ending on the boundary cross it
                Point2d Ext(Point2d a, Point2d b) { double l = a.DistanceTo(b), f = l > 0 ? tolerance / l : 0; return new Point2d(a.X + (a.X - b.X) * f, a.Y + (a.Y - b.Y) * f); }
                p[0] = Ext(p[0], p[1]); p[p.Count - 1] = Ext(p[p.Count - 1], p[p.Count - 2]);
                lines.Add(Brep.Gf.CreateLineString(p.Select(q => new Coordinate(q.X, q.Y)).ToArray()));
            }
            if (poly == null || lines.Count == 0) return DuplicateFace(false);
            var noded = poly.Boundary.Union(Brep.Gf.CreateMultiLineString(lines.Cast<LineString>().ToArray()));
            var pz = new NetTopologySuite.Operation.Polygonize.Polygonizer();
            pz.Add(noded);
            var parts = pz.GetPolygons().Cast<Polygon>().Where(p => poly.Contains(p.InteriorPoint)).ToList();
            if (parts.Count <= 1) return DuplicateFace(false);
            var b = new Brep();
            foreach (var p in parts) b.AddPolygon(p, pl, tolerance);
            b.Orient();
            return b;
        }
    }
}
