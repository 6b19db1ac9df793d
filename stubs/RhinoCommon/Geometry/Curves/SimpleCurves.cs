// Stand-in for the CAD host's LineCurve, PolylineCurve, ArcCurve and PolyCurve (the host can't be had here).
// Lines, polylines and arcs are exact; a PolyCurve chains segments end to end in one parameter space.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
    public class LineCurve : Curve
    {
        Line _line; Interval _dom;
        public LineCurve(Line line) { _line = line; _dom = new Interval(0, Math.Max(line.Length, 1e-300)); }
        public LineCurve(Point3d from, Point3d to) : this(new Line(from, to)) { }
        internal LineCurve(Line line, Interval dom) { _line = line; _dom = dom; }
        public override Interval Domain { get => _dom; set { if (value.IsIncreasing) _dom = value; } }
        public override int Degree => 1;
        public override bool IsClosed => false;
        public override Point3d PointAt(double t) => _line.PointAt(_dom.NormalizedParameterAt(t));
        internal override Vector3d DerivAt(double t) => _line.Direction / _dom.Length;
        internal override List<double> Breaks() => new List<double> { _dom.T0, _dom.T1 };
        internal override Curve TrimCore(double t0, double t1) => new LineCurve(new Line(PointAt(t0), PointAt(t1)), new Interval(t0, t1));
        /// <summary>
        /// Reversing flips the line but keeps the domain unchanged in this stub, unlike
        /// RhinoCommon, where reversing a curve turns its domain [a,b] into [-b,-a].
        /// </summary>
        public override bool Reverse() { _line.Flip(); return true; }
        public override bool ChangeClosedCurveSeam(double t) => false;
        public override bool TryGetPolyline(out Polyline polyline) { polyline = new Polyline(new[] { _line.From, _line.To }); return true; }
        public override NurbsCurve ToNurbsCurve() => new NurbsCurve(1, new[] { _line.From, _line.To }, null, new[] { _dom.T0, _dom.T0, _dom.T1, _dom.T1 });
        public override GeometryBase Duplicate() => new LineCurve(_line, _dom);
        public override bool Transform(Transform xform) => _line.Transform(xform);
        internal override Curve ExtendBy(double a, double b)
        {
            var d = _line.UnitTangent;
            return new LineCurve(_line.From - d * a, _line.To + d * b);
        }
    }

    public class PolylineCurve : Curve
    {
        List<Point3d> _p; Interval _dom;
        public PolylineCurve() { _p = new List<Point3d>(); _dom = new Interval(0, 0); }
        public PolylineCurve(IEnumerable<Point3d> points) { SetPoints(points); }
        internal void SetPoints(IEnumerable<Point3d> points) { _p = points.ToList(); _dom = new Interval(0, Math.Max(0, _p.Count - 1)); }
        public Polyline ToPolyline() => new Polyline(_p);
        public override Interval Domain { get => _dom; set { if (value.IsIncreasing) _dom = value; } }
        public override int Degree => 1;
        public override bool IsClosed => _p.Count > 2 && _p[0].DistanceTo(_p[_p.Count - 1]) <= RhinoMath.ZeroTolerance;
        public override bool IsValid => _p.Count >= 2 && _dom.IsIncreasing;
        double Step => _dom.Length / Math.Max(1, _p.Count - 1);
        int Seg(double t, out double f)
        {
            double s = (t - _dom.T0) / Step; int i = (int)Math.Floor(s + 1e-9);
            i = Math.Max(0, Math.Min(_p.Count - 2, i)); f = s - i; return i;
        }
        public override Point3d PointAt(double t)
        {
            if (_p.Count == 1) return _p[0];
            int i = Seg(t, out double f);
            return Math.Abs(f) < 1e-9 ? _p[i] : f == 1 ? _p[i + 1] : _p[i] + (_p[i + 1] - _p[i]) * f;
        }
        internal override Vector3d DerivAt(double t) { int i = Seg(t, out double _); return (_p[i + 1] - _p[i]) / Step; }
        internal override List<double> Breaks() => Enumerable.Range(0, _p.Count).Select(i => i == _p.Count - 1 ? _dom.T1 : _dom.T0 + i * Step).ToList();
        internal override Curve TrimCore(double t0, double t1)
        {
            var b = Breaks(); double eps = 1e-12 * _dom.Length;
            var pts = new List<Point3d> { PointAt(t0) };
            for (int i = 0; i < b.Count; i++) if (b[i] > t0 + eps && b[i] < t1 - eps) pts.Add(_p[i]);
            pts.Add(PointAt(t1));
            return new PolylineCurve(pts) { _dom = new Interval(t0, t1) };
        }
        /// <summary>
        /// Only the point order flips here and the domain stays as it was; RhinoCommon also turns
        /// the domain [a,b] into [-b,-a].
        /// </summary>
        public override bool Reverse() { _p.Reverse(); return true; }
        public override bool ChangeClosedCurveSeam(double t)
        {
            if (!IsClosed) return false;
            if (t <= _dom.T0 || t >= _dom.T1) return true;
            var c = (PolylineCurve)JoinTwo(TrimCore(t, _dom.T1), TrimCore(_dom.T0, t));
            bool index = _dom.T0 == 0 && _dom.T1 == _p.Count - 1;
            var d = _dom; SetPoints(c._p.Where((p, i) => i == 0 || p != c._p[i - 1]));
            if (!index) _dom = d;
            return true;
        }
        public override bool TryGetPolyline(out Polyline polyline) { polyline = new Polyline(_p); return _p.Count >= 2; }
        public override NurbsCurve ToNurbsCurve()
        {
            var b = Breaks(); var k = new List<double> { b[0] }; k.AddRange(b); k.Add(b[b.Count - 1]);
            return new NurbsCurve(1, _p, null, k.ToArray());
        }
        public override GeometryBase Duplicate() => new PolylineCurve(_p) { _dom = _dom };
        public override bool Transform(Transform xform) { for (int i = 0; i < _p.Count; i++) _p[i] = xform * _p[i]; return true; }
        internal override Curve ExtendBy(double a, double b)
        {
            var q = new List<Point3d>(_p); int n = q.Count;
            if (a > 0) { var d = q[0] - q[1]; d.Unitize(); q[0] += d * a; }
            if (b > 0) { var d = q[n - 1] - q[n - 2]; d.Unitize(); q[n - 1] += d * b; }
            return new PolylineCurve(q);
        }
    }

    public class ArcCurve : Curve
    {
        Arc _arc; Interval _dom;
        public ArcCurve(Arc arc) { _arc = arc; _dom = new Interval(0, Math.Abs(arc.Angle)); }
        public ArcCurve(Circle circle) : this(new Arc(circle, 2 * Math.PI)) { }
        internal ArcCurve(Arc arc, Interval dom) { _arc = arc; _dom = dom; }
        internal Arc Arc => _arc;
        public override Interval Domain { get => _dom; set { if (value.IsIncreasing) _dom = value; } }
        public override int Degree => 2;
        public override bool IsClosed => Math.Abs(Math.Abs(_arc.Angle) - 2 * Math.PI) <= RhinoMath.ZeroTolerance;
        internal override int SpanSamples => Math.Max(4, (int)Math.Ceiling(Math.Abs(_arc.Angle) / (2 * Math.PI) * 64));
        double Ang(double t) => _arc.AngleDomain.ParameterAt(_dom.NormalizedParameterAt(t));
        public override Point3d PointAt(double t) => _arc.PointAt(Ang(t));
        internal override Vector3d DerivAt(double t)
        {
            double a = Ang(t), k = _arc.Radius * _arc.Angle / _dom.Length;
            return (-Math.Sin(a) * _arc.Plane.XAxis + Math.Cos(a) * _arc.Plane.YAxis) * k;
        }
        internal override List<double> Breaks() => new List<double> { _dom.T0, _dom.T1 };
        internal override Curve TrimCore(double t0, double t1)
        {
            var a = _arc; a.AngleDomain = new Interval(Ang(t0), Ang(t1));
            return new ArcCurve(a, new Interval(t0, t1));
        }
        /// <summary>
        /// The arc is reversed but the domain is kept, unlike RhinoCommon, where a reversed curve's
        /// domain [a,b] becomes [-b,-a].
        /// </summary>
        public override bool Reverse() { _arc.Reverse(); return true; }
        public override bool ChangeClosedCurveSeam(double t)
        {
            if (!IsClosed) return false;
            double a = Ang(t); _arc.AngleDomain = new Interval(a, a + _arc.Angle);
            return true;
        }
        public override NurbsCurve ToNurbsCurve() => NurbsCurve.CreateFromArc(_arc, _dom);
        public override GeometryBase Duplicate() => new ArcCurve(_arc, _dom);
        public override bool Transform(Transform xform)
        {
            var pl = _arc.Plane; double r = _arc.Radius;
            Point3d c = xform * pl.Origin, px = xform * (pl.Origin + pl.XAxis * r), py = xform * (pl.Origin + pl.YAxis * r);
            _arc.Plane = new Plane(c, px - c, py - c); _arc.Radius = c.DistanceTo(px);
            return true;
        }
    }

    public class PolyCurve : Curve
    {
        internal List<Curve> Segs = new List<Curve>();
        public PolyCurve() { }
        public bool Append(Curve curve)
        {
            if (curve == null) return false;
            if (curve is PolyCurve pc) { foreach (var s in pc.Segs) Append(s); return true; }
            var c = curve.DuplicateCurve(); double t0 = Segs.Count == 0 ? 0 : Segs[Segs.Count - 1].Domain.T1;
            c.Domain = new Interval(t0, t0 + c.Domain.Length);
            Segs.Add(c);
            return true;
        }
        internal Curve[] Explode() => Segs.Select(s => s.DuplicateCurve()).ToArray();
        public override Interval Domain
        {
            get => Segs.Count == 0 ? new Interval(0, 0) : new Interval(Segs[0].Domain.T0, Segs[Segs.Count - 1].Domain.T1);
            set
            {
                var d = Domain; if (!value.IsIncreasing || d.Length <= 0) return;
                foreach (var s in Segs) { var sd = s.Domain; s.Domain = new Interval(value.ParameterAt(d.NormalizedParameterAt(sd.T0)), value.ParameterAt(d.NormalizedParameterAt(sd.T1))); }
            }
        }
        Curve SegAt(double t)
        {
            for (int i = 0; i < Segs.Count; i++) if (t < Segs[i].Domain.T1) return Segs[i];
            return Segs[Segs.Count - 1];
        }
        public override int Degree => Segs.Count == 0 ? 1 : Segs.Max(s => s.Degree);
        public override Point3d PointAt(double t) => SegAt(t).PointAt(t);
        internal override Vector3d DerivAt(double t) => SegAt(t).DerivAt(t);
        internal override List<double> Breaks() => Segs.SelectMany(s => s.Breaks()).Distinct().OrderBy(x => x).ToList();
        internal override double[] SampleParams() => Segs.SelectMany((s, i) => s.SampleParams().Skip(i == 0 ? 0 : 1)).ToArray();
        internal override Curve TrimCore(double t0, double t1)
        {
            var r = new PolyCurve();
            foreach (var s in Segs)
            {
                var d = s.Domain; double a = Math.Max(t0, d.T0), b = Math.Min(t1, d.T1);
                if (b - a > 1e-12 * (1 + Math.Abs(d.Length))) r.Append(a == d.T0 && b == d.T1 ? s : s.TrimCore(a, b));
            }
            if (r.Segs.Count == 0) return null;
            r.Domain = new Interval(t0, t1);
            return r;
        }
        public override bool Reverse()
        {
            var d = Domain; var old = Segs; old.Reverse(); Segs = new List<Curve>();
            foreach (var s in old) { s.Reverse(); Append(s); }
            // Setting the old domain back differs from RhinoCommon, where a reversed polycurve's
            // domain [a,b] becomes [-b,-a].
            Domain = d;
            return true;
        }
        public override bool ChangeClosedCurveSeam(double t)
        {
            var d = Domain;
            if (!IsClosed) return false;
            if (t <= d.T0 || t >= d.T1) return true;
            var a = (PolyCurve)TrimCore(t, d.T1); var b = TrimCore(d.T0, t);
            Segs = new List<Curve>(); Append(a); Append(b); Domain = d;
            return true;
        }
        public override bool TryGetPolyline(out Polyline polyline)
        {
            polyline = null; var pts = new List<Point3d>();
            foreach (var s in Segs) { if (!s.TryGetPolyline(out Polyline p)) return false; pts.AddRange(pts.Count == 0 ? p : p.Skip(1)); }
            polyline = new Polyline(pts);
            return pts.Count >= 2;
        }
        public override NurbsCurve ToNurbsCurve()
        {
            if (Segs.Count == 0) return null;
            int p = Degree;
            var ns = Segs.Select(s => s.Degree == 1 && p > 1 && s is LineCurve ? LineAsDegree(s, p) : s.ToNurbsCurve()).ToList();
            // When the segments' NURBS forms still differ in degree (a polyline segment beside an
            // arc, for instance), this stub returns a degree-3 curve interpolated through sample
            // points, which only approximates the polycurve; RhinoCommon gives an exact NURBS form
            // of a polycurve.
            if (ns.Any(n => n.Deg != p))
            {
                var ts = SampleParams(); var nc = NurbsCurve.Interpolate(ts.Select(PointAt).ToList(), 3); nc.Domain = Domain; return nc;
            }
            var r = ns[0];
            for (int i = 1; i < ns.Count; i++) r = NurbsCurve.Concat(r, ns[i]);
            r.Domain = Domain;
            return r;
        }
        static NurbsCurve LineAsDegree(Curve s, int p)
        {
            Point3d a = s.PointAtStart, b = s.PointAtEnd; var d = s.Domain;
            var k = new double[2 * p + 2]; for (int i = 0; i < k.Length; i++) k[i] = i <= p ? d.T0 : d.T1;
            return new NurbsCurve(p, Enumerable.Range(0, p + 1).Select(i => a + (b - a) * ((double)i / p)).ToArray(), null, k);
        }
        public override GeometryBase Duplicate() { var r = new PolyCurve(); foreach (var s in Segs) r.Segs.Add(s.DuplicateCurve()); return r; }
        public override bool Transform(Transform xform) { foreach (var s in Segs) s.Transform(xform); return true; }
    }
}
