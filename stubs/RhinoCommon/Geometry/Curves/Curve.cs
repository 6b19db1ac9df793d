// Stand-in for the CAD host's Curve base class (the host can't be had here).
// Each curve kind evaluates exactly (point, derivative, trim, reverse). Length, divide, closest point, split,
// extend, seam, discontinuities, join, fillet corners, arcs-and-lines and planarity work on a fine polyline of
// the curve (exact for lines and polylines) with the parameters mapped back and refined on the curve itself.
// Extend (any style) adds straight tangent runs (lines and polylines stay one piece, other curves become a
// PolyCurve); ExtendOnSurface runs the end tangents on to the surface's edge, pulled onto the surface.
// Rebuild is a least-squares fit; Smooth averages neighbouring control points.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
    public abstract partial class Curve : GeometryBase
    {
        internal const double Tol = 0.001; // the document's absolute tolerance, where callers give none

        public abstract Interval Domain { get; set; }
        public abstract Point3d PointAt(double t);
        internal abstract Vector3d DerivAt(double t); // first derivative, taken from above (from below at the end)
        public abstract int Degree { get; }
        public abstract bool Reverse();
        public abstract NurbsCurve ToNurbsCurve();
        internal abstract List<double> Breaks(); // parameters that bound the smooth spans, ends included
        internal abstract Curve TrimCore(double t0, double t1); // T0 <= t0 < t1 <= T1
        public abstract bool ChangeClosedCurveSeam(double t);
        internal virtual int SpanSamples => Degree == 1 ? 1 : 24;

        public Point3d PointAtStart => PointAt(Domain.T0);
        public Point3d PointAtEnd => PointAt(Domain.T1);
        public virtual bool IsClosed => PointAtStart.DistanceTo(PointAtEnd) <= 1e-10 * (1 + PointAtStart.DistanceTo(PointAt(Domain.Mid)));
        public virtual bool IsValid => Domain.IsIncreasing;
        public Vector3d TangentAt(double t) { var v = DerivAt(t); v.Unitize(); return v; }
        public Curve DuplicateCurve() => (Curve)Duplicate();
        /// <summary>
        /// The accurate flag is ignored here: the box always encloses only the fine polyline's
        /// points, so it can fall short of a curved span's bulge. RhinoCommon gives a tight box
        /// when accurate is true.
        /// </summary>
        public override BoundingBox GetBoundingBox(bool accurate) => new BoundingBox(SamplePoints());

        // ---- the fine polyline ----
        internal virtual double[] SampleParams()
        {
            var b = Breaks(); var r = new List<double>(); int k = SpanSamples;
            for (int i = 0; i + 1 < b.Count; i++)
                for (int j = 0; j < k; j++) r.Add(b[i] + (b[i + 1] - b[i]) * j / k);
            r.Add(b[b.Count - 1]);
            return r.ToArray();
        }
        internal Point3d[] SamplePoints() => SampleParams().Select(PointAt).ToArray();

        internal static readonly double[] GX = { -0.906179845938664, -0.538469310105683, 0, 0.538469310105683, 0.906179845938664 };
        internal static readonly double[] GW = { 0.236926885056189, 0.478628670499366, 0.568888888888889, 0.478628670499366, 0.236926885056189 };
        internal double ArcLength(double a, double b)
        {
            if (Degree == 1) return PointAt(a).DistanceTo(PointAt(b));
            double h = (b - a) / 2, m = (a + b) / 2, s = 0;
            for (int i = 0; i < 5; i++) s += GW[i] * DerivAt(m + h * GX[i]).Length;
            return s * h;
        }
        internal double[] CumLength(double[] ts)
        {
            var c = new double[ts.Length];
            for (int i = 1; i < ts.Length; i++) c[i] = c[i - 1] + ArcLength(ts[i - 1], ts[i]);
            return c;
        }
        internal double LengthParam(double s, double[] ts, double[] cl)
        {
            int n = ts.Length - 1;
            if (s <= 0) return ts[0];
            if (s >= cl[n]) return ts[n];
            int i = Array.BinarySearch(cl, s);
            if (i >= 0) return ts[i];
            i = ~i - 1;
            while (i < n - 1 && cl[i + 1] - cl[i] <= 0) i++;
            double a = ts[i], b = ts[i + 1], t = a + (b - a) * (s - cl[i]) / (cl[i + 1] - cl[i]);
            if (Degree == 1) return t;
            for (int k = 0; k < 10; k++)
            {
                double f = cl[i] + ArcLength(a, t) - s, d = DerivAt(t).Length;
                if (d < 1e-300) break;
                double nt = Math.Max(a, Math.Min(b, t - f / d));
                if (Math.Abs(nt - t) < 1e-15 * (1 + Math.Abs(t))) { t = nt; break; }
                t = nt;
            }
            return t;
        }
        internal double LengthParam(double s) { var ts = SampleParams(); return LengthParam(s, ts, CumLength(ts)); }

        // ---- length ----
        public double GetLength() { var ts = SampleParams(); return CumLength(ts)[ts.Length - 1]; }
        /// <summary>
        /// The fractional tolerance is ignored here: the result is always the same five-point Gauss
        /// sum over the fine polyline's spans. RhinoCommon works the length out to the tolerance it
        /// is given.
        /// </summary>
        public double GetLength(double fractionalTolerance) => GetLength();
        public Point3d PointAtLength(double length) => PointAt(LengthParam(length));
        public Point3d PointAtNormalizedLength(double length) => PointAt(LengthParam(length * GetLength()));
        public bool NormalizedLengthParameter(double s, out double t)
        {
            t = RhinoMath.UnsetValue;
            if (s < -1e-12 || s > 1 + 1e-12) return false;
            t = LengthParam(Math.Max(0, Math.Min(1, s)) * GetLength());
            return true;
        }

        internal double[] DivideByCount(int segmentCount, bool includeEnds)
        {
            if (segmentCount < 1) return null;
            var ts = SampleParams(); var cl = CumLength(ts); double len = cl[ts.Length - 1];
            bool closed = IsClosed; var r = new List<double>();
            for (int i = 0; i <= segmentCount; i++)
            {
                if (!includeEnds && (i == 0 || i == segmentCount)) continue;
                if (closed && i == segmentCount) continue;
                r.Add(i == 0 ? Domain.T0 : i == segmentCount ? Domain.T1 : LengthParam(len * i / segmentCount, ts, cl));
            }
            return r.ToArray();
        }
        public double[] DivideByCount(int segmentCount, bool includeEnds, out Point3d[] points)
        {
            var t = DivideByCount(segmentCount, includeEnds);
            points = t?.Select(PointAt).ToArray();
            return t;
        }

        // ---- closest point ----
        public bool ClosestPoint(Point3d testPoint, out double t)
        {
            var ts = SampleParams(); var ps = ts.Select(PointAt).ToArray();
            double best = double.MaxValue; int bi = 0; t = ts[0];
            for (int i = 0; i + 1 < ps.Length; i++)
            {
                var d = ps[i + 1] - ps[i]; double l2 = d * d;
                double u = l2 > 0 ? Math.Max(0, Math.Min(1, ((testPoint - ps[i]) * d) / l2)) : 0;
                double dist = testPoint.DistanceToSquared(ps[i] + d * u);
                if (dist < best) { best = dist; bi = i; t = ts[i] + u * (ts[i + 1] - ts[i]); }
            }
            if (ps.Length == 1) return true;
            if (Degree != 1) t = Minimize(x => PointAt(x).DistanceToSquared(testPoint), ts[Math.Max(0, bi - 1)], ts[Math.Min(ts.Length - 1, bi + 2)], t);
            return true;
        }
        // golden-section search, kept no worse than the start value
        internal static double Minimize(Func<double, double> f, double a, double b, double start)
        {
            const double g = 0.6180339887498949;
            double c = b - g * (b - a), d = a + g * (b - a), fc = f(c), fd = f(d);
            for (int i = 0; i < 80 && b - a > 1e-15 * (1 + Math.Abs(a)); i++)
            {
                if (fc < fd) { b = d; d = c; fd = fc; c = b - g * (b - a); fc = f(c); }
                else { a = c; c = d; fc = fd; d = a + g * (b - a); fd = f(d); }
            }
            double m = (a + b) / 2;
            return f(m) <= f(start) ? m : start;
        }

        // ---- trim / split ----
        public Curve Trim(double t0, double t1)
        {
            var d = Domain;
            t0 = Math.Max(d.T0, Math.Min(d.T1, t0)); t1 = Math.Max(d.T0, Math.Min(d.T1, t1));
            if (Math.Abs(t1 - t0) <= 1e-12 * (1 + Math.Abs(d.Length))) return null;
            if (t0 < t1) return TrimCore(t0, t1);
            if (!IsClosed) return null;
            var parts = new List<Curve>();
            if (t0 < d.T1) parts.Add(TrimCore(t0, d.T1));
            if (t1 > d.T0) parts.Add(TrimCore(d.T0, t1));
            if (parts.Count == 1) return parts[0];
            return parts[0] is NurbsCurve na && parts[1] is NurbsCurve nb && na.Deg == nb.Deg ? NurbsCurve.Concat(na, nb) : JoinTwo(parts[0], parts[1]);
        }

        public Curve[] Split(IEnumerable<double> t)
        {
            var d = Domain; double eps = 1e-10 * (1 + Math.Abs(d.Length));
            var ps = t.Where(x => x > d.T0 + eps && x < d.T1 - eps).OrderBy(x => x).ToList();
            for (int i = ps.Count - 1; i > 0; i--) if (ps[i] - ps[i - 1] <= eps) ps.RemoveAt(i);
            if (ps.Count == 0) return new[] { DuplicateCurve() }; // no parameter inside: the one piece is the whole curve
            var r = new List<Curve>();
            bool closed = IsClosed;
            if (!closed) r.Add(TrimCore(d.T0, ps[0]));
            for (int i = 0; i + 1 < ps.Count; i++) r.Add(TrimCore(ps[i], ps[i + 1]));
            if (!closed) r.Add(TrimCore(ps[ps.Count - 1], d.T1));
            else r.Add(Trim(ps[ps.Count - 1], ps[0]) ?? DuplicateCurve());
            return r.ToArray();
        }

        // ---- shape tests ----
        public bool IsLinear() => IsLinear(1e-8);
        internal bool IsLinear(double tolerance)
        {
            var ps = SamplePoints(); var l = new Line(ps[0], ps[ps.Length - 1]);
            if (l.Length <= tolerance) return false;
            return ps.All(p => l.DistanceTo(p, true) <= tolerance);
        }
        public bool IsPolyline() => TryGetPolyline(out Polyline _);
        public bool IsCircle() => IsCircle(Tol);
        bool IsCircle(double tolerance)
        {
            if (!IsClosed || !TryGetPlane(out Plane pl, tolerance)) return false;
            var ps = SamplePoints();
            var c = new Circle(ps[0], ps[ps.Length / 3], ps[2 * ps.Length / 3]);
            return c.IsValid && ps.All(p => Math.Abs(p.DistanceTo(c.Center) - c.Radius) <= tolerance);
        }
        public virtual bool TryGetPolyline(out Polyline polyline) { polyline = null; return false; }

        public bool TryGetPlane(out Plane plane) => TryGetPlane(out plane, Tol);
        public bool TryGetPlane(out Plane plane, double tolerance)
        {
            plane = Plane.WorldXY;
            var ps = SamplePoints();
            var n = Newell(ps);
            if (n.Length < 1e-12 * (1 + ps.Max(p => p.DistanceToSquared(ps[0]))))
            {
                for (int i = 1; i < ps.Length && n.Length < 1e-12; i++)
                    for (int j = i + 1; j < ps.Length; j++)
                    {
                        var c = Vector3d.CrossProduct(ps[i] - ps[0], ps[j] - ps[0]);
                        if (c.Length > n.Length) n = c;
                    }
                if (n.Length < 1e-12) return false;
            }
            n.Unitize();
            var o = ps[0];
            if (ps.Any(p => Math.Abs((p - o) * n) > tolerance)) return false;
            var x = ps.Select(p => p - o).OrderByDescending(v => v.Length).First();
            x = x - n * (x * n); x.Unitize();
            plane = new Plane(o, x, Vector3d.CrossProduct(n, x));
            return true;
        }
        internal static Vector3d Newell(IList<Point3d> ps)
        {
            var n = Vector3d.Zero; int m = ps.Count;
            for (int i = 0; i < m; i++)
            {
                Point3d a = ps[i], b = ps[(i + 1) % m];
                n += new Vector3d((a.Y - b.Y) * (a.Z + b.Z), (a.Z - b.Z) * (a.X + b.X), (a.X - b.X) * (a.Y + b.Y));
            }
            return n / 2;
        }

        public CurveOrientation ClosedCurveOrientation(Plane plane)
        {
            if (!IsClosed) return CurveOrientation.Undefined;
            double a = Newell(SamplePoints()) * plane.ZAxis;
            return a > 1e-14 ? CurveOrientation.CounterClockwise : a < -1e-14 ? CurveOrientation.Clockwise : CurveOrientation.Undefined;
        }

        // ---- discontinuities ----
        public bool GetNextDiscontinuity(Continuity continuityType, double t0, double t1, out double t)
        {
            // The continuity type is ignored here. Only the curve's break parameters are tested.
            // One counts when the tangent turns more than a degree across it, or when points a
            // small step either side lie more than 0.001 apart. RhinoCommon tests the continuity
            // that is asked for.
            t = RhinoMath.UnsetValue;
            var d = Domain; double h = 1e-7 * d.Length;
            foreach (var b in Breaks())
            {
                if (b <= Math.Min(t0, t1) + 1e-12 * d.Length || b > Math.Max(t0, t1) || b <= d.T0 || b >= d.T1) continue;
                Vector3d a = PointAt(b) - PointAt(b - h), c = PointAt(b + h) - PointAt(b);
                // G1: a turn of the tangent of more than a degree, or a gap
                if (Vector3d.VectorAngle(a, c) > RhinoMath.ToRadians(1.0) || PointAt(b).DistanceTo(PointAt(b - h)) > 1e-3) { t = b; return true; }
            }
            return false;
        }

        // ---- extend ----
        public Curve Extend(CurveEnd side, double length, CurveExtensionStyle style)
        {
            // The style is ignored here: every extension is a straight run along the end tangent.
            // RhinoCommon's Smooth style continues the curve's curvature instead of going
            // straight.
            if (IsClosed) return null;
            double a = side == CurveEnd.Start || side == CurveEnd.Both ? length : 0, b = side == CurveEnd.End || side == CurveEnd.Both ? length : 0;
            return ExtendBy(a, b);
        }
        // straight tangent runs at both ends; lines and polylines keep their kind
        internal virtual Curve ExtendBy(double atStart, double atEnd)
        {
            var segs = new List<Curve>();
            var d = Domain;
            if (atStart > 0) { var p = PointAtStart; segs.Add(new LineCurve(p - TangentAt(d.T0) * atStart, p)); }
            segs.Add(DuplicateCurve());
            if (atEnd > 0) { var p = PointAtEnd; segs.Add(new LineCurve(p, p + TangentAt(d.T1) * atEnd)); }
            if (segs.Count == 1) return segs[0];
            var pc = new PolyCurve();
            foreach (var s in segs) pc.Append(s);
            return pc;
        }
        // runs on along the end tangents until their projection onto the surface meets the surface's edge
        public Curve ExtendOnSurface(CurveEnd side, Surface surface)
        {
            if (IsClosed || surface == null) return null;
            Interval du = surface.Domain(0), dv = surface.Domain(1);
            double big = surface.GetBoundingBox(true).Diagonal.Length * 2 + 1;
            bool Inside(Point3d q)
            {
                surface.ClosestPoint(q, out double u, out double v);
                double eu = 1e-9 * du.Length, ev = 1e-9 * dv.Length;
                return u > du.Min + eu && u < du.Max - eu && v > dv.Min + ev && v < dv.Max - ev;
            }
            Point3d Pull(Point3d q) { surface.ClosestPoint(q, out double u, out double v); return surface.PointAt(u, v); }
            List<Point3d> Run(Point3d p, Vector3d dir, out bool straight)
            {
                double lo = 0, hi = big; straight = true;
                if (!Inside(p + dir * 1e-9 * big)) return null;
                for (int i = 0; i < 60; i++) { double m = (lo + hi) / 2; if (Inside(p + dir * m)) lo = m; else hi = m; }
                var r = new List<Point3d>();
                for (int i = 1; i <= 16; i++)
                {
                    var q = p + dir * (hi * i / 16); var pq = Pull(q); r.Add(pq);
                    if (pq.DistanceTo(q) > 1e-9 * (1 + hi)) straight = false;
                }
                return r;
            }
            var dm = Domain;
            bool s0 = true, s1 = true;
            var rs = side != CurveEnd.End ? Run(PointAtStart, -TangentAt(dm.T0), out s0) : null;
            var re = side != CurveEnd.Start ? Run(PointAtEnd, TangentAt(dm.T1), out s1) : null;
            if ((rs == null || s0) && (re == null || s1))
                return ExtendBy(rs == null ? 0 : rs[rs.Count - 1].DistanceTo(PointAtStart), re == null ? 0 : re[re.Count - 1].DistanceTo(PointAtEnd));
            var parts = new List<Curve>();
            if (rs != null) { rs.Reverse(); rs.Add(PointAtStart); parts.Add(new PolylineCurve(rs)); }
            parts.Add(DuplicateCurve());
            if (re != null) { re.Insert(0, PointAtEnd); parts.Add(new PolylineCurve(re)); }
            return JoinCurves(parts, 1e-6, true)[0];
        }

        // ---- join ----
        internal static Curve JoinTwo(Curve a, Curve b) => JoinCurves(new[] { a, b }, 1e-6, true).FirstOrDefault();
        public static Curve[] JoinCurves(IEnumerable<Curve> inputCurves) => JoinCurves(inputCurves, 0, false);
        public static Curve[] JoinCurves(IEnumerable<Curve> inputCurves, double joinTolerance) => JoinCurves(inputCurves, joinTolerance, false);
        public static Curve[] JoinCurves(IEnumerable<Curve> inputCurves, double joinTolerance, bool preserveDirection)
        {
            double tol = joinTolerance > 0 ? joinTolerance : 2.1 * Tol;
            var left = inputCurves.Where(c => c != null).Select(c => c.DuplicateCurve()).ToList();
            var result = new List<Curve>();
            while (left.Count > 0)
            {
                var chain = new List<Curve> { left[0] }; left.RemoveAt(0);
                bool grown = true;
                while (grown && !(chain.Count > 1 && chain[0].PointAtStart.DistanceTo(chain[chain.Count - 1].PointAtEnd) <= tol))
                {
                    grown = false;
                    Point3d s = chain[0].PointAtStart, e = chain[chain.Count - 1].PointAtEnd;
                    if (chain.Count == 1 && chain[0].IsClosed) break;
                    for (int i = 0; i < left.Count && !grown; i++)
                    {
                        var c = left[i];
                        if (c.IsClosed) continue;
                        if (c.PointAtStart.DistanceTo(e) <= tol) { chain.Add(c); grown = true; }
                        else if (!preserveDirection && c.PointAtEnd.DistanceTo(e) <= tol) { c.Reverse(); chain.Add(c); grown = true; }
                        else if (c.PointAtEnd.DistanceTo(s) <= tol) { chain.Insert(0, c); grown = true; }
                        else if (!preserveDirection && c.PointAtStart.DistanceTo(s) <= tol) { c.Reverse(); chain.Insert(0, c); grown = true; }
                        if (grown) left.RemoveAt(i);
                    }
                }
                result.Add(Chain(chain, tol));
            }
            return result.ToArray();
        }
        static Curve Chain(List<Curve> chain, double tol)
        {
            if (chain.Count == 1) return chain[0];
            var polys = new List<Polyline>();
            foreach (var c in chain) { if (!c.TryGetPolyline(out Polyline p)) { polys = null; break; } polys.Add(p); }
            if (polys != null)
            {
                var pts = new List<Point3d>(polys[0]);
                // a gap within the tolerance is bridged by a segment; only a shared end point is taken once
                foreach (var p in polys.Skip(1)) pts.AddRange(p.Skip(p[0].DistanceTo(pts[pts.Count - 1]) <= RhinoMath.ZeroTolerance ? 1 : 0));
                double gap = pts[0].DistanceTo(pts[pts.Count - 1]);
                if (pts.Count > 3 && gap <= tol) { if (gap <= RhinoMath.ZeroTolerance) pts[pts.Count - 1] = pts[0]; else pts.Add(pts[0]); }
                return new PolylineCurve(pts);
            }
            var pc = new PolyCurve();
            foreach (var c in chain) pc.Append(c);
            return pc;
        }

        // ---- polyline forms ----
        public PolylineCurve ToPolyline(int mainSegmentCount, int subSegmentCount, double maxAngleRadians, double maxChordLengthRatio,
            double maxAspectRatio, double tolerance, double minEdgeLength, double maxEdgeLength, bool keepStartPoint)
        {
            // curved spans start whole when a tolerance or angle limits them, else from the fine polyline
            var ts = Degree == 1 || tolerance > 0 || maxAngleRadians > 0 ? new List<double>(Breaks()) : SampleParams().ToList();
            // The sub-segment count, chord length ratio, aspect ratio and keep-start-point
            // arguments are ignored here. RhinoCommon applies each of them.
            if (mainSegmentCount > 0 && Degree != 1) ts = Enumerable.Range(0, mainSegmentCount + 1).Select(i => Domain.ParameterAt((double)i / mainSegmentCount)).ToList();
            var r = new List<Point3d> { PointAt(ts[0]) };
            void Add(double a, double b, int depth)
            {
                Point3d pa = PointAt(a), pb = PointAt(b); var ch = new Line(pa, pb);
                double len = pa.DistanceTo(pb);
                int k = maxEdgeLength > 0 && len > maxEdgeLength ? (int)Math.Ceiling(len / maxEdgeLength) : 2; // even pieces under the length limit
                bool split = depth < 12 && (minEdgeLength <= 0 || pa.DistanceTo(PointAt(a + (b - a) / k)) >= minEdgeLength) && ( // the edge a split would make
                    (maxEdgeLength > 0 && len > maxEdgeLength) ||
                    (tolerance > 0 && new[] { 0.25, 0.5, 0.75 }.Any(f => ch.DistanceTo(PointAt(a + (b - a) * f), true) > tolerance)) ||
                    (maxAngleRadians > 0 && Vector3d.VectorAngle(DerivAt(a), DerivAt(b - 1e-9 * (b - a))) > maxAngleRadians));
                if (split) for (int i = 0; i < k; i++) Add(a + (b - a) * i / k, a + (b - a) * (i + 1) / k, depth + 1);
                else r.Add(pb);
            }
            for (int i = 0; i + 1 < ts.Count; i++) Add(ts[i], ts[i + 1], 0);
            return new PolylineCurve(r);
        }

        public PolyCurve ToArcsAndLines(double tolerance, double angleTolerance, double minimumLength, double maximumLength)
        {
            var pc = new PolyCurve();
            var ts = SampleParams();
            var d = Domain; double s = d.T0;
            Curve Piece(double a, double b)
            {
                Point3d pa = PointAt(a), pb = PointAt(b), pm = PointAt((a + b) / 2);
                var l = new Line(pa, pb);
                if (l.DistanceTo(pm, true) <= 1e-9 * (1 + l.Length)) return new LineCurve(pa, pb);
                var arc = new Arc(pa, pm, pb);
                return arc.IsValid ? new ArcCurve(arc) : (Curve)new LineCurve(pa, pb);
            }
            bool Fits(Curve c, double a, double b)
            {
                if (maximumLength > 0 && c.GetLength() > maximumLength) return false;
                if (c.GetLength() < minimumLength) return true; // no piece shorter than the minimum, whatever the deviation
                if (angleTolerance > 0 && (Vector3d.VectorAngle(c.TangentAt(c.Domain.T0), TangentAt(a + (b - a) * 1e-9)) > angleTolerance ||
                    Vector3d.VectorAngle(c.TangentAt(c.Domain.T1), TangentAt(b - (b - a) * 1e-9)) > angleTolerance)) return false;
                for (int i = 1; i < 8; i++)
                {
                    var p = PointAt(a + (b - a) * i / 8.0);
                    c.ClosestPoint(p, out double u);
                    if (c.PointAt(u).DistanceTo(p) > tolerance) return false;
                }
                foreach (var t in ts) if (t > a && t < b) { var p = PointAt(t); c.ClosestPoint(p, out double u); if (c.PointAt(u).DistanceTo(p) > tolerance) return false; }
                return true;
            }
            var br = Breaks();
            while (s < d.T1 - 1e-12 * d.Length)
            {
                double e = br.FirstOrDefault(b => b > s + 1e-12 * d.Length);
                if (e <= s) e = d.T1;
                if (IsClosed && s == d.T0 && e == d.T1) e = d.Mid;
                var c = Piece(s, e);
                if (!Fits(c, s, e))
                {
                    double lo = s, hi = e, end = e;
                    for (int i = 0; i < 30; i++) { double m = (lo + hi) / 2; if (Fits(Piece(s, m), s, m)) lo = m; else hi = m; }
                    e = lo > s ? lo : (s + e) / 2;
                    if (Piece(e, end).GetLength() < minimumLength) e = end; // leave no piece under the minimum before the span's end
                    c = Piece(s, e);
                }
                pc.Append(c); s = e;
            }
            return pc;
        }

        /// <summary>
        /// Only a PolylineCurve is changed and reported as changed here. Any other curve whose
        /// points form a polyline gives false even when short segments were found.
        /// </summary>
        public bool RemoveShortSegments(double tolerance)
        {
            if (!TryGetPolyline(out Polyline pl)) return false;
            int n = pl.Count; bool closed = pl.IsClosed;
            for (int i = 0; i + 1 < pl.Count && pl.Count > 2;)
                if (pl[i].DistanceTo(pl[i + 1]) < tolerance) pl.RemoveAt(i + 1 == pl.Count - 1 ? i : i + 1); else i++;
            if (closed) pl[pl.Count - 1] = pl[0];
            if (pl.Count == n || !(this is PolylineCurve pc)) return false;
            pc.SetPoints(pl);
            return true;
        }

        /// <summary>
        /// The preserve-tangents flag is ignored here: the fit never holds the end tangents.
        /// RhinoCommon keeps them when it is true.
        /// </summary>
        public NurbsCurve Rebuild(int pointCount, int degree, bool preserveTangents)
        {
            pointCount = Math.Max(2, pointCount); degree = Math.Max(1, Math.Min(degree, pointCount - 1));
            int m = Math.Max(4 * pointCount, 64);
            var ts = DivideByCount(m, true).ToList(); if (IsClosed) ts.Add(Domain.T1);
            var pts = ts.Select(PointAt).ToList();
            return NurbsCurve.Fit(pts, pointCount, degree);
        }

        /// <summary>
        /// The coordinate system argument is ignored here: the X, Y and Z flags always act in world
        /// coordinates. RhinoCommon measures them in the system it is given.
        /// </summary>
        public Curve Smooth(double smoothFactor, bool bXSmooth, bool bYSmooth, bool bZSmooth, bool bFixBoundaries, SmoothingCoordinateSystem coordinateSystem)
        {
            var nc = ToNurbsCurve(); var p = nc.Cv; var q = (Point3d[])p.Clone(); int n = p.Length; bool closed = IsClosed;
            for (int i = 0; i < n; i++)
            {
                bool end = i == 0 || i == n - 1;
                if (end && (bFixBoundaries || !closed)) continue;
                Point3d a = p[i == 0 ? n - 2 : i - 1], b = p[i == n - 1 ? 1 : i + 1];
                var v = ((a + b) / 2 - p[i]) * smoothFactor;
                q[i] = p[i] + new Vector3d(bXSmooth ? v.X : 0, bYSmooth ? v.Y : 0, bZSmooth ? v.Z : 0);
            }
            if (closed && !bFixBoundaries) q[n - 1] = q[0];
            return new NurbsCurve(nc.Deg, q, nc.W, nc.Knot);
        }

        public Curve[] DuplicateSegments()
        {
            if (TryGetPolyline(out Polyline pl))
                return Enumerable.Range(0, pl.Count - 1).Where(i => pl[i] != pl[i + 1]).Select(i => (Curve)new LineCurve(pl[i], pl[i + 1])).ToArray();
            if (this is PolyCurve pc) return pc.Explode();
            var b = Breaks().Where(t => GetNextDiscontinuity(Continuity.G1_continuous, t - 1e-9 * Domain.Length, t, out double _)).ToList();
            b.Insert(0, Domain.T0); b.Add(Domain.T1); // a closed curve's seam bounds a segment too
            return Enumerable.Range(0, b.Count - 1).Select(i => b.Count == 2 ? DuplicateCurve() : TrimCore(b[i], b[i + 1])).ToArray();
        }

        public static Curve CreateInterpolatedCurve(IEnumerable<Point3d> points, int degree) => NurbsCurve.Interpolate(points.ToList(), degree);
        public static Curve CreateControlPointCurve(IEnumerable<Point3d> points, int degree)
        {
            var p = points.ToList();
            if (p.Count < 2) return null;
            return degree <= 1 ? new PolylineCurve(p) : (Curve)NurbsCurve.Create(false, Math.Min(degree, p.Count - 1), p); // degree 1 gives a polyline
        }

        // rounded corners on a polyline: radius 0 gives the sharp polyline back
        public static Curve CreateFilletCornersCurve(Curve curve, double radius, double tolerance, double angleTolerance)
        {
            if (curve == null || !curve.TryGetPolyline(out Polyline pl) || pl.Count < 3) return null;
            if (radius <= 0) return new PolylineCurve(pl);
            bool closed = pl.IsClosed; int n = closed ? pl.Count - 1 : pl.Count;
            var corner = new List<(Point3d a, Point3d m, Point3d b)>();
            for (int i = 0; i < n; i++)
            {
                if (!closed && (i == 0 || i == n - 1)) { corner.Add((pl[i], pl[i], pl[i])); continue; }
                Point3d p = pl[i], prev = pl[(i - 1 + n) % n], next = pl[(i + 1) % n];
                Vector3d u = prev - p, w = next - p; double lu = u.Length, lw = w.Length; u.Unitize(); w.Unitize();
                double ang = Vector3d.VectorAngle(u, w);
                if (ang < 1e-9 || Math.PI - ang < 1e-9) { corner.Add((p, p, p)); continue; }
                double d = Math.Min(radius / Math.Tan(ang / 2), Math.Min(lu, lw) / 2);
                var bis = u + w; bis.Unitize();
                double r = d * Math.Tan(ang / 2), cd = Math.Sqrt(d * d + r * r);
                corner.Add((p + u * d, p + bis * (cd - r), p + w * d));
            }
            var pc = new PolyCurve();
            for (int i = 0; i < n; i++)
            {
                var c = corner[i];
                if (c.a != c.b) pc.Append(new ArcCurve(new Arc(c.a, c.m, c.b)));
                if (closed || i < n - 1)
                {
                    var nx = corner[(i + 1) % n];
                    if (c.b.DistanceTo(nx.a) > 1e-12) pc.Append(new LineCurve(c.b, nx.a));
                }
            }
            return pc;
        }
    }
}
