// Stand-in for the CAD host's Line and Interval value types (the host can't be had here). Exact geometry.
using System;

namespace Rhino.Geometry
{
    public struct Interval : IEquatable<Interval>
    {
        public double T0, T1;
        public Interval(double t0, double t1) { T0 = t0; T1 = t1; }
        public static Interval Unset => new Interval(RhinoMath.UnsetValue, RhinoMath.UnsetValue);
        public double Min => Math.Min(T0, T1);
        public double Max => Math.Max(T0, T1);
        public double Mid => T0 == T1 ? T0 : 0.5 * (T0 + T1);
        public double Length => T1 - T0;
        public bool IsValid => RhinoMath.IsValidDouble(T0) && RhinoMath.IsValidDouble(T1);
        public bool IsIncreasing => T0 < T1;
        public double ParameterAt(double normalizedParameter) => (1 - normalizedParameter) * T0 + normalizedParameter * T1;
        public double NormalizedParameterAt(double t) => T1 != T0 ? (t - T0) / (T1 - T0) : (t == T0 ? 0 : RhinoMath.UnsetValue);
        public bool IncludesParameter(double t) => Min <= t && t <= Max;
        public static bool operator ==(Interval a, Interval b) => a.T0 == b.T0 && a.T1 == b.T1;
        public static bool operator !=(Interval a, Interval b) => !(a == b);
        public bool Equals(Interval o) => this == o;
        public override bool Equals(object obj) => obj is Interval i && this == i;
        public override int GetHashCode() => T0.GetHashCode() ^ (T1.GetHashCode() * 397);
        public override string ToString() => RhinoMath.Fmt(T0) + "," + RhinoMath.Fmt(T1);
    }

    public struct Line : IEquatable<Line>
    {
        public Point3d From, To;
        public Line(Point3d from, Point3d to) { From = from; To = to; }
        public Line(Point3d start, Vector3d span) { From = start; To = start + span; }
        public Line(Point3d start, Vector3d direction, double length) { var d = direction; d.Unitize(); From = start; To = start + d * length; }
        public static Line Unset => new Line(Point3d.Unset, Point3d.Unset);
        public double FromX => From.X;
        public double FromY => From.Y;
        public double FromZ => From.Z;
        public double ToX => To.X;
        public double ToY => To.Y;
        public double ToZ => To.Z;
        public double Length => From.DistanceTo(To);
        public Vector3d Direction => To - From;
        public Vector3d UnitTangent { get { var d = To - From; d.Unitize(); return d; } }
        public bool IsValid => From.IsValid && To.IsValid && From != To;
        public Point3d PointAt(double t) => t == 1 ? To : From + (To - From) * t;
        public Point3d PointAtLength(double distance) => From + UnitTangent * distance;
        public double ClosestParameter(Point3d p)
        {
            var d = To - From;
            double l2 = d * d;
            return l2 > 0 ? ((p - From) * d) / l2 : 0;
        }
        public Point3d ClosestPoint(Point3d p, bool limitToFiniteSegment)
        {
            double t = ClosestParameter(p);
            if (limitToFiniteSegment) t = Math.Max(0, Math.Min(1, t));
            return PointAt(t);
        }
        public double DistanceTo(Point3d p, bool limitToFiniteSegment) => p.DistanceTo(ClosestPoint(p, limitToFiniteSegment));
        // a plane holding the line: origin at From, x along the line, parallel to world XY when the line lies flat
        public bool TryGetPlane(out Plane plane)
        {
            var d = Direction;
            if (!IsValid) { plane = Plane.Unset; return false; }
            var n = Vector3d.ZAxis;
            if (Math.Abs(d * n) > RhinoMath.ZeroTolerance * d.Length) n.PerpendicularTo(d);
            plane = new Plane(From, d, Vector3d.CrossProduct(n, d));
            return true;
        }
        public NurbsCurve ToNurbsCurve() => NurbsCurve.CreateFromLine(this);
        public void Flip() { var t = From; From = To; To = t; }
        public bool Transform(Transform xf) { From = xf * From; To = xf * To; return true; }
        public BoundingBox BoundingBox => new BoundingBox(new[] { From, To });
        public static bool operator ==(Line a, Line b) => a.From == b.From && a.To == b.To;
        public static bool operator !=(Line a, Line b) => !(a == b);
        public bool Equals(Line o) => this == o;
        public override bool Equals(object obj) => obj is Line l && this == l;
        public override int GetHashCode() => From.GetHashCode() ^ (To.GetHashCode() * 31);
        public override string ToString() => From + "," + To;
    }
}
