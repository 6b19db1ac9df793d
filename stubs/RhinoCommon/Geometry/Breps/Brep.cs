// Stand-in for the CAD host's boundary representation (Brep, BrepFace, BrepEdge, BrepVertex, BrepLoop and
// the Rhino.Geometry.Collections lists); the host can't be had here.
// Real topology: each face is a surface, either whole (its boundary iso-curves are the edges, collapsed sides
// give no edge) or a plane region bounded by curve loops (outer loop anticlockwise about the face normal,
// holes clockwise). Edges that match within tolerance are shared; vertices are merged within tolerance.
// Orientation is made consistent across shared edges, and closed breps face outwards.
// Area, volume and bounding boxes come from a tessellation (exact for plane regions bounded by polylines);
// curved edges are followed as 256-point polylines. GetWireframe gives the edge curves only (no iso-curves).
// The Cull* methods have nothing to remove, because this topology never keeps unused parts.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry.Collections;

namespace Rhino.Geometry
{
    public enum PointFaceRelation { Exterior = 0, Interior = 1, Boundary = 2 }
    /// <summary>
    /// This stub defines only three members, whereas Rhino's LoftType also has Tight (2) and
    /// Uniform, which have no name here.
    /// </summary>
    public enum LoftType { Normal = 0, Loose = 1, Straight = 3 }

    public class BrepVertex : Point
    {
        internal Brep brep;
        internal BrepVertex(Brep b, Point3d p, int index) : base(p) { brep = b; VertexIndex = index; }
        internal int VertexIndex;
    }

    /// <summary>
    /// BrepEdge derives from NurbsCurve in this stub, whereas Rhino's BrepEdge derives from
    /// CurveProxy, so an "is NurbsCurve" test on an edge succeeds here but fails in Rhino.
    /// </summary>
    public class BrepEdge : NurbsCurve
    {
        internal Brep brep;
        internal Curve C;
        internal int V0, V1;
        internal List<Point3d> poly;
        internal BrepEdge(Brep b, Curve c, int v0, int v1, int index) : base(c.ToNurbsCurve())
        {
            brep = b; C = c; V0 = v0; V1 = v1; EdgeIndex = index; poly = Brep.Sample(c);
        }
        internal int EdgeIndex;
        internal IEnumerable<(BrepFace f, bool rev)> Uses() =>
            brep.F.SelectMany(f => f.loops.SelectMany(l => l.edges.Select((e, i) => (e, i, l))).Where(x => x.e == EdgeIndex).Select(x => (f, x.l.rev[x.i])));
        internal int Valence => Uses().Count();
        public int[] AdjacentFaces() => Uses().Select(u => u.f.FaceIndex).Distinct().ToArray();
    }

    internal class BrepLoop
    {
        internal BrepFace face;
        internal List<int> edges = new List<int>();
        internal List<bool> rev = new List<bool>();
        internal bool outer;
        // the loop as a closed point list, following the trims
        internal List<Point3d> Polygon()
        {
            var pts = new List<Point3d>();
            for (int i = 0; i < edges.Count; i++)
            {
                var p = face.brep.E[edges[i]].poly;
                IEnumerable<Point3d> seq = rev[i] ? Enumerable.Reverse(p) : p;
                foreach (var q in seq) if (pts.Count == 0 || pts[pts.Count - 1].DistanceTo(q) > 1e-12) pts.Add(q);
            }
            if (pts.Count > 1 && pts[0].DistanceTo(pts[pts.Count - 1]) <= 1e-9) pts.RemoveAt(pts.Count - 1);
            return pts;
        }
    }

    public partial class BrepFace : Surface
    {
        internal Brep brep;
        internal Surface srf;
        internal bool rev;
        internal Plane? plane;   // set for plane regions bounded by curves
        internal List<BrepLoop> loops = new List<BrepLoop>();

        internal int FaceIndex;
        public bool OrientationIsReversed => rev;
        internal bool IsTrimmedPlanar => plane.HasValue;
        public override Interval Domain(int direction) => srf.Domain(direction);
        public override bool SetDomain(int direction, Interval domain) => srf.SetDomain(direction, domain);
        public override Point3d PointAt(double u, double v) => srf.PointAt(u, v);
        public override Vector3d NormalAt(double u, double v) { var n = srf.NormalAt(u, v); return rev ? -n : n; }
        public override NurbsSurface ToNurbsSurface() => srf.ToNurbsSurface();
        public override GeometryBase Duplicate() => DuplicateFace(false);
        public Surface UnderlyingSurface() => srf;
        public Surface DuplicateSurface() => (Surface)srf.Duplicate();
        /// <summary>
        /// duplicateMeshes is ignored because this stub keeps no meshes, whereas Rhino copies the
        /// face's meshes when it is true.
        /// </summary>
        public Brep DuplicateFace(bool duplicateMeshes) => brep.SubBrep(new[] { FaceIndex }, null);
        public int[] AdjacentEdges() => loops.SelectMany(l => l.edges).Distinct().ToArray();
        public int[] AdjacentFaces() => AdjacentEdges().SelectMany(e => brep.E[e].AdjacentFaces()).Where(i => i != FaceIndex).Distinct().ToArray();
        public override BoundingBox GetBoundingBox(bool accurate) => new BoundingBox(Brep.Triangles(this).SelectMany(t => t));

        // plane of a flat face, oriented like the face
        internal bool TryGetFacePlane(out Plane pl)
        {
            if (plane.HasValue) { pl = plane.Value; if (rev) pl.Flip(); return true; }
            pl = Plane.WorldXY;
            var ns = srf.ToNurbsSurface();
            if (!ns.IsPlanarNet(out var n, 1e-9)) return false;
            var o = PointAt(Domain(0).Mid, Domain(1).Mid);
            pl = Brep.PlaneFor(o, rev ? -n : n);
            return true;
        }

        public PointFaceRelation IsPointOnFace(double u, double v)
        {
            if (!plane.HasValue)
            {
                Interval a = Domain(0), b = Domain(1);
                double eu = 1e-7 * Math.Abs(a.Length), ev = 1e-7 * Math.Abs(b.Length);
                if (u < a.Min - eu || u > a.Max + eu || v < b.Min - ev || v > b.Max + ev) return PointFaceRelation.Exterior;
                if (u <= a.Min + eu || u >= a.Max - eu || v <= b.Min + ev || v >= b.Max - ev) return PointFaceRelation.Boundary;
                return PointFaceRelation.Interior;
            }
            return Relation(PointAt(u, v));
        }

        // where a point of the face's plane lies against its loops
        internal PointFaceRelation Relation(Point3d p)
        {
            var pl = plane.Value;
            pl.ClosestParameter(p, out double x, out double y);
            var polys = loops.Select(l => Brep.To2d(pl, l.Polygon())).ToList();
            double size = polys[0].Max(p => Math.Max(Math.Abs(p.X - polys[0][0].X), Math.Abs(p.Y - polys[0][0].Y)));
            double tol = Math.Max(1e-9, 1e-7 * size);
            foreach (var poly in polys)
                for (int i = 0; i < poly.Count; i++)
                    if (SegDist(poly[i], poly[(i + 1) % poly.Count], x, y) <= tol) return PointFaceRelation.Boundary;
            bool inside = Brep.Inside(polys[0], x, y);
            for (int k = 1; k < polys.Count && inside; k++) if (Brep.Inside(polys[k], x, y)) inside = false;
            return inside ? PointFaceRelation.Interior : PointFaceRelation.Exterior;
        }

        static double SegDist(Point2d a, Point2d b, double x, double y)
        {
            double dx = b.X - a.X, dy = b.Y - a.Y, l = dx * dx + dy * dy;
            double t = l > 0 ? Math.Max(0, Math.Min(1, ((x - a.X) * dx + (y - a.Y) * dy) / l)) : 0;
            double px = a.X + t * dx - x, py = a.Y + t * dy - y;
            return Math.Sqrt(px * px + py * py);
        }
    }

    public partial class Brep : GeometryBase
    {
        internal List<BrepVertex> V = new List<BrepVertex>();
        internal List<BrepEdge> E = new List<BrepEdge>();
        internal List<BrepFace> F = new List<BrepFace>();

        public Brep() { }
        public BrepFaceList Faces => new BrepFaceList(this);
        public BrepEdgeList Edges => new BrepEdgeList(this);
        public BrepVertexList Vertices => new BrepVertexList(this);
        public bool IsSolid => F.Count > 0 && E.All(e => e.Valence == 2);

        // ---- building ----
        internal static List<Point3d> Sample(Curve c)
        {
            if (c.TryGetPolyline(out Polyline pl)) return pl.ToList();
            var d = c.Domain;
            return Enumerable.Range(0, 257).Select(i => c.PointAt(d.ParameterAt(i / 256.0))).ToList();
        }

        internal int AddVertex(Point3d p, double tol)
        {
            foreach (var v in V) if (v.Location.DistanceTo(p) <= tol) return v.VertexIndex;
            V.Add(new BrepVertex(this, p, V.Count));
            return V.Count - 1;
        }

        static double DistToPoly(List<Point3d> poly, Point3d p)
        {
            double best = double.MaxValue;
            for (int i = 0; i + 1 < poly.Count; i++)
            {
                Vector3d d = poly[i + 1] - poly[i], r = p - poly[i];
                double l = d * d, t = l > 0 ? Math.Max(0, Math.Min(1, (r * d) / l)) : 0;
                best = Math.Min(best, (poly[i] + d * t).DistanceTo(p));
            }
            return poly.Count == 1 ? poly[0].DistanceTo(p) : best;
        }

        static double Dist(List<Point3d> poly, Curve c, Point3d p)
        {
            if (c == null || c is LineCurve || c is PolylineCurve || c.Degree == 1) return DistToPoly(poly, p);
            c.ClosestPoint(p, out double t);
            return c.PointAt(t).DistanceTo(p);
        }

        internal static bool SameCurve(List<Point3d> a, Curve ca, List<Point3d> b, Curve cb, double tol, out bool reversed)
        {
            reversed = false;
            Point3d a0 = a[0], a1 = a[a.Count - 1], b0 = b[0], b1 = b[b.Count - 1];
            bool fwd = a0.DistanceTo(b0) <= tol && a1.DistanceTo(b1) <= tol, bwd = a0.DistanceTo(b1) <= tol && a1.DistanceTo(b0) <= tol;
            if (!fwd && !bwd) return false;
            for (int k = 1; k < 8; k++) if (Dist(a, ca, b[k * (b.Count - 1) / 8]) > tol || Dist(b, cb, a[k * (a.Count - 1) / 8]) > tol) return false;
            if (fwd && bwd)
            {
                // closed curves: compare where each goes first
                var pa = a[Math.Min(1, a.Count - 1)];
                reversed = b[b.Count > 2 ? b.Count - 2 : 0].DistanceTo(pa) < b[Math.Min(1, b.Count - 1)].DistanceTo(pa);
            }
            else reversed = bwd;
            return true;
        }

        static double PolyLength(List<Point3d> p) { double l = 0; for (int i = 0; i + 1 < p.Count; i++) l += p[i].DistanceTo(p[i + 1]); return l; }

        // finds a naked edge matching c or makes a new one; -1 for a collapsed curve
        internal int AddEdge(Curve c, double tol, out bool reversed)
        {
            reversed = false;
            var pts = Sample(c);
            if (PolyLength(pts) <= tol) return -1;
            foreach (var e in E)
                if (e.Valence < 2 && SameCurve(e.poly, e.C, pts, c, tol, out reversed)) return e.EdgeIndex;
            int v0 = AddVertex(pts[0], tol), v1 = AddVertex(pts[pts.Count - 1], tol);
            E.Add(new BrepEdge(this, c.DuplicateCurve(), v0, v1, E.Count));
            reversed = false;
            return E.Count - 1;
        }

        // adds a face; loops == null gives the surface's own boundary
        internal BrepFace AddFace(Surface s, List<List<Curve>> loops, Plane? pl, bool reversed, double tol)
        {
            var f = new BrepFace { brep = this, srf = s, rev = reversed, plane = pl, FaceIndex = F.Count };
            F.Add(f);
            if (loops == null)
            {
                var ns = s as NurbsSurface ?? s.ToNurbsSurface();
                loops = new List<List<Curve>> { Enumerable.Range(0, 4).Select(i => ns.IsoEdge(i)).ToList() };
            }
            foreach (var lc in loops)
            {
                var l = new BrepLoop { face = f, outer = f.loops.Count == 0 };
                foreach (var c in lc)
                {
                    if (c == null) continue;
                    int e = AddEdge(c, tol, out bool r);
                    if (e >= 0) { l.edges.Add(e); l.rev.Add(r); }
                }
                f.loops.Add(l);
            }
            return f;
        }

        // the face's loops as curves that run along the loop
        internal List<List<Curve>> LoopCurves(BrepFace f, bool outerOnly = false) =>
            f.loops.Where(l => l.outer || !outerOnly).Select(l => l.edges.Select((e, i) =>
            {
                var c = E[e].C.DuplicateCurve();
                if (l.rev[i]) c.Reverse();
                return c;
            }).ToList()).ToList();

        internal BrepFace CopyFace(Brep from, BrepFace f, double tol, bool outerOnly = false) =>
            AddFace((Surface)f.srf.Duplicate(), from.LoopCurves(f, outerOnly), f.plane, f.rev, tol);

        // copy of some faces with their topology; edges in `split` are given one copy per face
        internal Brep SubBrep(IEnumerable<int> faces, HashSet<int> split)
        {
            var b = new Brep();
            var emap = new Dictionary<(int, int), int>();
            var vmap = new Dictionary<int, int>();
            int MapV(int v) { if (!vmap.TryGetValue(v, out int n)) { n = b.V.Count; b.V.Add(new BrepVertex(b, V[v].Location, n)); vmap[v] = n; } return n; }
            foreach (int fi in faces)
            {
                var f = F[fi];
                var nf = new BrepFace { brep = b, srf = (Surface)f.srf.Duplicate(), rev = f.rev, plane = f.plane, FaceIndex = b.F.Count };
                b.F.Add(nf);
                foreach (var l in f.loops)
                {
                    var nl = new BrepLoop { face = nf, outer = l.outer, rev = new List<bool>(l.rev) };
                    foreach (int e in l.edges)
                    {
                        var key = (e, split != null && split.Contains(e) ? fi : -1);
                        if (!emap.TryGetValue(key, out int ne))
                        {
                            ne = b.E.Count;
                            var oe = E[e];
                            b.E.Add(new BrepEdge(b, oe.C.DuplicateCurve(), MapV(oe.V0), MapV(oe.V1), ne));
                            emap[key] = ne;
                        }
                        nl.edges.Add(ne);
                    }
                    nf.loops.Add(nl);
                }
            }
            return b;
        }

        // makes orientation agree across shared edges, closed breps outwards
        internal void Orient()
        {
            var seen = new bool[F.Count];
            for (int s = 0; s < F.Count; s++)
            {
                if (seen[s]) continue;
                seen[s] = true;
                var queue = new Queue<BrepFace>(); queue.Enqueue(F[s]);
                while (queue.Count > 0)
                {
                    var f = queue.Dequeue();
                    foreach (var l in f.loops)
                        for (int i = 0; i < l.edges.Count; i++)
                            foreach (var u in E[l.edges[i]].Uses())
                            {
                                if (seen[u.f.FaceIndex]) continue;
                                if ((l.rev[i] ^ f.rev) == (u.rev ^ u.f.rev)) u.f.rev = !u.f.rev;
                                seen[u.f.FaceIndex] = true;
                                queue.Enqueue(u.f);
                            }
                }
            }
            if (IsSolid && SignedVolume() < 0) foreach (var f in F) f.rev = !f.rev;
        }

        internal static Plane PlaneFor(Point3d p, Vector3d n)
        {
            n.Unitize();
            var x = Vector3d.XAxis - n * (n * Vector3d.XAxis);
            if (x.Length < 1e-6) x = Vector3d.YAxis - n * (n * Vector3d.YAxis);
            x.Unitize();
            var o = Point3d.Origin + n * (n * (p - Point3d.Origin));
            return new Plane(o, x, Vector3d.CrossProduct(n, x));
        }

        internal static List<Point2d> To2d(Plane pl, List<Point3d> pts) =>
            pts.Select(p => { pl.ClosestParameter(p, out double x, out double y); return new Point2d(x, y); }).ToList();

        internal static double Area2d(List<Point2d> p)
        {
            double a = 0;
            for (int i = 0; i < p.Count; i++) { var q = p[(i + 1) % p.Count]; a += p[i].X * q.Y - q.X * p[i].Y; }
            return a / 2;
        }

        internal static bool Inside(List<Point2d> poly, double x, double y)
        {
            bool c = false;
            for (int i = 0, j = poly.Count - 1; i < poly.Count; j = i++)
                if ((poly[i].Y > y) != (poly[j].Y > y) && x < (poly[j].X - poly[i].X) * (y - poly[i].Y) / (poly[j].Y - poly[i].Y) + poly[i].X) c = !c;
            return c;
        }

        internal static Vector3d Newell(List<Point3d> p)
        {
            var n = Vector3d.Zero;
            for (int i = 0; i < p.Count; i++)
            {
                var a = p[i]; var b = p[(i + 1) % p.Count];
                n += new Vector3d((a.Y - b.Y) * (a.Z + b.Z), (a.Z - b.Z) * (a.X + b.X), (a.X - b.X) * (a.Y + b.Y));
            }
            return n;
        }

        // a closed curve cut at its polyline corners, for edges
        internal static List<Curve> Segments(Curve c)
        {
            if (c.TryGetPolyline(out Polyline pl) && pl.Count > 2)
                return Enumerable.Range(0, pl.Count - 1).Where(i => pl[i].DistanceTo(pl[i + 1]) > 0).Select(i => (Curve)new LineCurve(pl[i], pl[i + 1])).ToList();
            return new List<Curve> { c.DuplicateCurve() };
        }

        // plane region: loops[0] outer, others holes; each loop a list of curves running head to tail
        internal BrepFace AddPlanarFace(List<List<Curve>> loops, double tol, Vector3d? normal = null)
        {
            var outer = loops[0].SelectMany(c => Sample(c)).ToList();
            var pl = PlaneFor(outer[0], normal ?? Newell(outer));
            var o2 = To2d(pl, outer);
            if (Area2d(o2) < 0) { loops[0] = ReverseLoop(loops[0]); o2.Reverse(); }
            for (int k = 1; k < loops.Count; k++)
                if (Area2d(To2d(pl, loops[k].SelectMany(c => Sample(c)).ToList())) > 0) loops[k] = ReverseLoop(loops[k]);
            double x0 = o2.Min(p => p.X), x1 = o2.Max(p => p.X), y0 = o2.Min(p => p.Y), y1 = o2.Max(p => p.Y);
            var s = NurbsSurface.CreateFromCorners(pl.PointAt(x0, y0), pl.PointAt(x1, y0), pl.PointAt(x1, y1), pl.PointAt(x0, y1));
            s.SetDomain(0, new Interval(x0, x1)); s.SetDomain(1, new Interval(y0, y1));
            return AddFace(s, loops, pl, false, tol);
        }

        static List<Curve> ReverseLoop(List<Curve> loop) =>
            Enumerable.Reverse(loop).Select(c => { var d = c.DuplicateCurve(); d.Reverse(); return d; }).ToList();

        // ---- tessellation and measures ----
        internal static int Divisions(NurbsSurface ns, int d) => Math.Min(128, Math.Max(4, (ns.cnt[d] - ns.deg[d]) * (ns.deg[d] == 1 ? 4 : 8)));

        // triangles of a face, anticlockwise about the face's normal
        internal static List<Point3d[]> Triangles(BrepFace f)
        {
            var tris = new List<Point3d[]>();
            if (f.plane.HasValue)
            {
                var pl = f.plane.Value;
                var gf = new NetTopologySuite.Geometries.GeometryFactory();
                NetTopologySuite.Geometries.LinearRing Ring(List<Point2d> p) =>
                    gf.CreateLinearRing(p.Concat(new[] { p[0] }).Select(q => new NetTopologySuite.Geometries.Coordinate(q.X, q.Y)).ToArray());
                var polys = f.loops.Select(l => To2d(pl, l.Polygon())).Where(p => p.Count >= 3).ToList();
                if (polys.Count == 0) return tris;
                var poly = gf.CreatePolygon(Ring(polys[0]), polys.Skip(1).Select(Ring).ToArray());
                var res = NetTopologySuite.Triangulate.Polygon.PolygonTriangulator.Triangulate(poly);
                for (int i = 0; i < res.NumGeometries; i++)
                {
                    var c = res.GetGeometryN(i).Coordinates;
                    if (c.Length < 3) continue;
                    var t = new[] { pl.PointAt(c[0].X, c[0].Y), pl.PointAt(c[1].X, c[1].Y), pl.PointAt(c[2].X, c[2].Y) };
                    if (Vector3d.CrossProduct(t[1] - t[0], t[2] - t[0]) * pl.ZAxis < 0) { var q = t[1]; t[1] = t[2]; t[2] = q; }
                    tris.Add(t);
                }
            }
            else
            {
                var ns = f.srf as NurbsSurface ?? f.srf.ToNurbsSurface();
                int nu = Divisions(ns, 0), nv = Divisions(ns, 1);
                Interval a = f.Domain(0), b = f.Domain(1);
                var g = new Point3d[nu + 1, nv + 1];
                for (int i = 0; i <= nu; i++) for (int j = 0; j <= nv; j++) g[i, j] = f.srf.PointAt(a.ParameterAt(i / (double)nu), b.ParameterAt(j / (double)nv));
                for (int i = 0; i < nu; i++)
                    for (int j = 0; j < nv; j++)
                    {
                        tris.Add(new[] { g[i, j], g[i + 1, j], g[i + 1, j + 1] });
                        tris.Add(new[] { g[i, j], g[i + 1, j + 1], g[i, j + 1] });
                    }
            }
            if (f.rev) foreach (var t in tris) { var q = t[1]; t[1] = t[2]; t[2] = q; }
            return tris;
        }

        internal static double FaceArea(BrepFace f, out Vector3d moment)
        {
            double area = 0; moment = Vector3d.Zero;
            foreach (var t in Triangles(f))
            {
                double a = Vector3d.CrossProduct(t[1] - t[0], t[2] - t[0]).Length / 2;
                area += a;
                moment += a / 3 * (new Vector3d(t[0]) + new Vector3d(t[1]) + new Vector3d(t[2]));
            }
            return area;
        }

        internal double SignedVolume() =>
            F.Sum(f => Triangles(f).Sum(t => new Vector3d(t[0]) * Vector3d.CrossProduct(new Vector3d(t[1]), new Vector3d(t[2])) / 6));

        public double GetArea() => F.Sum(f => FaceArea(f, out _));
        /// <summary>
        /// Both tolerances are ignored, and the result is the same tessellated sum as GetArea().
        /// Rhino's overload uses them to set the accuracy of the area computation.
        /// </summary>
        public double GetArea(double relativeTolerance, double absoluteTolerance) => GetArea();
        public double GetVolume() => IsSolid ? Math.Abs(SignedVolume()) : 0;

        // ---- GeometryBase ----
        public override bool Transform(Transform xform)
        {
            foreach (var f in F)
            {
                f.srf.Transform(xform);
                if (!f.plane.HasValue) continue;
                var pl = f.plane.Value;
                Vector3d x = xform * pl.XAxis, y = xform * pl.YAxis, n = Vector3d.CrossProduct(x, y);
                n.Unitize(); x.Unitize();
                f.plane = new Plane(xform * pl.Origin, x, Vector3d.CrossProduct(n, x));
            }
            for (int i = 0; i < E.Count; i++)
            {
                var c = E[i].C.DuplicateCurve();
                c.Transform(xform);
                E[i] = new BrepEdge(this, c, E[i].V0, E[i].V1, i);
            }
            foreach (var v in V) v.Location = xform * v.Location;
            return true;
        }

        /// <summary>
        /// The accurate flag is ignored, so the box always bounds every tessellation triangle and
        /// vertex. Rhino may return a looser, faster box when accurate is false.
        /// </summary>
        public override BoundingBox GetBoundingBox(bool accurate) =>
            F.Count == 0 ? BoundingBox.Empty : new BoundingBox(F.SelectMany(f => Triangles(f).SelectMany(t => t)).Concat(V.Select(v => v.Location)));

        public override GeometryBase Duplicate() => DuplicateBrep();
        internal Brep DuplicateBrep() => SubBrep(Enumerable.Range(0, F.Count), null);

        public Point3d ClosestPoint(Point3d testPoint)
        {
            Point3d best = Point3d.Unset;
            foreach (var f in F)
            {
                Point3d q;
                if (f.plane.HasValue)
                {
                    var pl = f.plane.Value;
                    q = pl.ClosestPoint(testPoint);
                    if (f.Relation(q) == PointFaceRelation.Exterior)
                    {
                        double bd = double.MaxValue;
                        foreach (var l in f.loops)
                        {
                            var poly = l.Polygon();
                            poly.Add(poly[0]);
                            for (int i = 0; i + 1 < poly.Count; i++)
                            {
                                Vector3d d = poly[i + 1] - poly[i];
                                double t = d * d > 0 ? Math.Max(0, Math.Min(1, ((testPoint - poly[i]) * d) / (d * d))) : 0;
                                var c = poly[i] + d * t;
                                if (c.DistanceTo(testPoint) < bd) { bd = c.DistanceTo(testPoint); q = c; }
                            }
                        }
                    }
                }
                else { f.ClosestPoint(testPoint, out double u, out double v); q = f.PointAt(u, v); }
                if (!best.IsValid || q.DistanceTo(testPoint) < best.DistanceTo(testPoint)) best = q;
            }
            return best;
        }

        public Point3d[] DuplicateVertices() => V.Select(v => v.Location).ToArray();
        public Curve[] DuplicateEdgeCurves() => DuplicateEdgeCurves(false);
        public Curve[] DuplicateEdgeCurves(bool nakedOnly) => E.Where(e => !nakedOnly || e.Valence == 1).Select(e => e.C.DuplicateCurve()).ToArray();
        // edge curves only: no interior iso-curves whatever the density
        public Curve[] GetWireframe(int density) => DuplicateEdgeCurves(false);

        public bool CullUnused2dCurves() => true;
        public bool CullUnused3dCurves() => true;
        public bool CullUnusedEdges() => true;
        public bool CullUnusedFaces() => true;
        public bool CullUnusedLoops() => true;
        public bool CullUnusedSurfaces() => true;
        public bool CullUnusedTrims() => true;
        public bool CullUnusedVertices() => true;
    }
}

namespace Rhino.Geometry.Collections
{
    public class BrepFaceList : IEnumerable<BrepFace>
    {
        readonly Brep b;
        internal BrepFaceList(Brep brep) { b = brep; }
        public int Count => b.F.Count;
        public BrepFace this[int index] => b.F[index];
        public Brep ExtractFace(int faceIndex) => b.F[faceIndex].DuplicateFace(false);
        public IEnumerator<BrepFace> GetEnumerator() => b.F.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class BrepEdgeList : IEnumerable<BrepEdge>
    {
        readonly Brep b;
        internal BrepEdgeList(Brep brep) { b = brep; }
        public int Count => b.E.Count;
        public BrepEdge this[int index] => b.E[index];
        public IEnumerator<BrepEdge> GetEnumerator() => b.E.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>
    /// Unlike Rhino's BrepVertexList, this stub has no index accessor, so vertices can only be
    /// reached by enumerating the list or through DuplicateVertices.
    /// </summary>
    public class BrepVertexList : IEnumerable<BrepVertex>
    {
        readonly Brep b;
        internal BrepVertexList(Brep brep) { b = brep; }
        public int Count => b.V.Count;
        public IEnumerator<BrepVertex> GetEnumerator() => b.V.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
