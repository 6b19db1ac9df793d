// Stand-in for the CAD host's curve intersections (the host can't be had here). Works on the fine polylines of
// the curves (exact for lines and polylines); hits on curved spans are refined on the curves by Newton steps.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Intersect
{
    public class IntersectionEvent
    {
        public bool IsOverlap { get; internal set; }
        public Point3d PointA { get; internal set; }
        public Point3d PointB { get; internal set; }
        public double ParameterA { get; internal set; }
        public double ParameterB { get; internal set; }
        public Interval OverlapA { get; internal set; }
        public Interval OverlapB { get; internal set; }
    }

    public class CurveIntersections : IEnumerable<IntersectionEvent>
    {
        readonly List<IntersectionEvent> _e;
        internal CurveIntersections(List<IntersectionEvent> e) { _e = e; }
        public int Count => _e.Count;
        public IntersectionEvent this[int index] => _e[index];
        public IEnumerator<IntersectionEvent> GetEnumerator() => _e.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _e.GetEnumerator();
    }

    public static partial class Intersection
    {
        /// <summary>
        /// The overlapTolerance argument is ignored in this stub, which tests overlaps against
        /// tolerance alone; RhinoCommon uses overlapTolerance when it finds overlapping parts.
        /// </summary>
        public static CurveIntersections CurveCurve(Curve curveA, Curve curveB, double tolerance, double overlapTolerance) =>
            new CurveIntersections(Find(curveA, curveB, tolerance, false));

        public static CurveIntersections CurveSelf(Curve curve, double tolerance) =>
            new CurveIntersections(Find(curve, curve, tolerance, true));

        static double Sag(Curve c, double[] t, Point3d[] p)
        {
            if (c.Degree == 1) return 0;
            double s = 0;
            for (int i = 0; i + 1 < t.Length; i++) s = Math.Max(s, c.PointAt((t[i] + t[i + 1]) / 2).DistanceTo((p[i] + p[i + 1]) / 2));
            return s * 1.5;
        }

        // a hit at a curve's end (up to rounding) gets the end's exact parameter
        static double SnapEnd(double t, Interval d) =>
            Math.Abs(t - d.T0) <= 1e-9 * d.Length ? d.T0 : Math.Abs(t - d.T1) <= 1e-9 * d.Length ? d.T1 : t;

        static void Refine(Curve a, Curve b, ref double s, ref double t)
        {
            if (a.Degree == 1 && b.Degree == 1) return;
            Interval da = a.Domain, db = b.Domain;
            for (int k = 0; k < 12; k++)
            {
                var f = a.PointAt(s) - b.PointAt(t); Vector3d u = a.DerivAt(s), v = b.DerivAt(t);
                double uu = u * u, uv = u * v, vv = v * v, det = uu * vv - uv * uv;
                if (det <= 1e-14 * uu * vv) return;
                double fu = -(f * u), fv = f * v;
                double ds = (vv * fu + uv * fv) / det, dt = (uv * fu + uu * fv) / det;
                double ns = Math.Max(da.T0, Math.Min(da.T1, s + ds)), nt = Math.Max(db.T0, Math.Min(db.T1, t + dt));
                if (a.PointAt(ns).DistanceTo(b.PointAt(nt)) > f.Length) return;
                s = ns; t = nt;
                if (Math.Abs(ds) + Math.Abs(dt) < 1e-14 * (1 + da.Length + db.Length)) return;
            }
        }

        static List<IntersectionEvent> Find(Curve a, Curve b, double tol, bool self)
        {
            var r = new List<IntersectionEvent>();
            if (a == null || b == null) return r;
            tol = Math.Max(tol, 1e-10);
            double[] ta = a.SampleParams(), tb = self ? ta : b.SampleParams();
            Point3d[] pa = ta.Select(a.PointAt).ToArray(), pb = self ? pa : tb.Select(b.PointAt).ToArray();
            double reach = tol + Sag(a, ta, pa) + (self ? Sag(a, ta, pa) : Sag(b, tb, pb));
            BoundingBox boxA = new BoundingBox(pa), boxB = new BoundingBox(pb);
            if (boxB.Min.X > boxA.Max.X + reach || boxB.Max.X < boxA.Min.X - reach || boxB.Min.Y > boxA.Max.Y + reach || boxB.Max.Y < boxA.Min.Y - reach || boxB.Min.Z > boxA.Max.Z + reach || boxB.Max.Z < boxA.Min.Z - reach) return r;
            bool closed = self && a.IsClosed; int na = pa.Length - 1, nb = pb.Length - 1;
            double lenA = self ? a.GetLength() : 0;
            for (int i = 0; i < na; i++)
            {
                var la = new Line(pa[i], pa[i + 1]); var ba = la.BoundingBox; var rv = new Vector3d(reach, reach, reach); ba = new BoundingBox(ba.Min - rv, ba.Max + rv);
                for (int j = self ? i + 2 : 0; j < nb; j++)
                {
                    if (self && closed && i == 0 && j == nb - 1) continue;
                    var lb = new Line(pb[j], pb[j + 1]);
                    var bb = lb.BoundingBox;
                    if (bb.Min.X > ba.Max.X || bb.Max.X < ba.Min.X || bb.Min.Y > ba.Max.Y || bb.Max.Y < ba.Min.Y || bb.Min.Z > ba.Max.Z || bb.Max.Z < ba.Min.Z) continue;
                    if (!Intersection.LineLine(la, lb, out double u, out double v, 0, true))
                    {
                        // parallel: overlap of collinear segments, or a touch at an end
                        if (la.DistanceTo(lb.From, false) > tol || la.Length == 0 || lb.Length == 0) { u = la.ClosestParameter(lb.From); v = 0; if (la.ClosestPoint(lb.From, true).DistanceTo(lb.From) > reach) continue; u = Math.Max(0, Math.Min(1, u)); }
                        else
                        {
                            double u0 = la.ClosestParameter(lb.From), u1 = la.ClosestParameter(lb.To);
                            double lo = Math.Max(0, Math.Min(u0, u1)), hi = Math.Min(1, Math.Max(u0, u1));
                            if (hi < lo - tol / la.Length) continue;
                            if ((hi - lo) * la.Length > tol)
                            {
                                double sa0 = ta[i] + lo * (ta[i + 1] - ta[i]), sa1 = ta[i] + hi * (ta[i + 1] - ta[i]);
                                double vb0 = lb.ClosestParameter(la.PointAt(lo)), vb1 = lb.ClosestParameter(la.PointAt(hi));
                                double sb0 = tb[j] + vb0 * (tb[j + 1] - tb[j]), sb1 = tb[j] + vb1 * (tb[j + 1] - tb[j]);
                                r.Add(new IntersectionEvent { IsOverlap = true, ParameterA = sa0, ParameterB = sb0, PointA = a.PointAt(sa0), PointB = b.PointAt(sb0), OverlapA = new Interval(sa0, sa1), OverlapB = new Interval(sb0, sb1) });
                                continue;
                            }
                            u = Math.Max(0, Math.Min(1, (lo + hi) / 2)); v = Math.Max(0, Math.Min(1, lb.ClosestParameter(la.PointAt(u))));
                        }
                    }
                    double s = ta[i] + u * (ta[i + 1] - ta[i]), t = tb[j] + v * (tb[j + 1] - tb[j]);
                    if (a.PointAt(s).DistanceTo(b.PointAt(t)) > reach) continue;
                    Refine(a, b, ref s, ref t);
                    s = SnapEnd(s, a.Domain); t = SnapEnd(t, b.Domain);
                    Point3d qa = a.PointAt(s), qb = b.PointAt(t);
                    if (qa.DistanceTo(qb) > tol) continue;
                    if (self)
                    {
                        double l = a.Trim(Math.Min(s, t), Math.Max(s, t))?.GetLength() ?? 0;
                        if (l <= 4 * tol || closed && lenA - l <= 4 * tol) continue;
                        if (s > t) { var x = s; s = t; t = x; var y = qa; qa = qb; qb = y; }
                    }
                    r.Add(new IntersectionEvent { ParameterA = s, ParameterB = t, PointA = qa, PointB = qb, OverlapA = new Interval(s, s), OverlapB = new Interval(t, t) });
                }
            }
            // merge repeats (a hit on a shared sample vertex) and touching overlaps
            r = r.OrderBy(e => e.OverlapA.T0).ToList();
            var m = new List<IntersectionEvent>();
            foreach (var e in r)
            {
                var last = m.Count > 0 ? m[m.Count - 1] : null;
                if (last != null && !e.IsOverlap && (last.IsOverlap ? last.OverlapA.IncludesParameter(e.ParameterA)
                    : last.PointA.DistanceTo(e.PointA) <= tol && last.PointB.DistanceTo(e.PointB) <= tol)) continue;
                if (last != null && e.IsOverlap && last.IsOverlap && Math.Abs(last.OverlapA.T1 - e.OverlapA.T0) <= 1e-9 * (1 + Math.Abs(e.OverlapA.T0)))
                {
                    last.OverlapA = new Interval(last.OverlapA.T0, e.OverlapA.T1); last.OverlapB = new Interval(last.OverlapB.T0, e.OverlapB.T1); continue;
                }
                if (last != null && e.IsOverlap && !last.IsOverlap && e.OverlapA.IncludesParameter(last.ParameterA)) m.RemoveAt(m.Count - 1);
                m.Add(e);
            }
            // a touch at an overlap's end (e.g. across a closed curve's seam) is part of the overlap
            m.RemoveAll(e => !e.IsOverlap && m.Any(o => o.IsOverlap && (a.PointAt(o.OverlapA.T0).DistanceTo(e.PointA) <= tol || a.PointAt(o.OverlapA.T1).DistanceTo(e.PointA) <= tol)));
            // and a point hit met twice (at both ends of a closed curve's domain) is one hit
            for (int i = m.Count - 1; i > 0; i--)
                if (!m[i].IsOverlap && m.Take(i).Any(o => !o.IsOverlap && o.PointA.DistanceTo(m[i].PointA) <= tol && o.PointB.DistanceTo(m[i].PointB) <= tol)) m.RemoveAt(i);
            return m;
        }
    }
}
