// Stand-in for the CAD host's Polyline value type (the host can't be had here). Exact geometry on its vertices.
using System;
using System.Collections.Generic;
using Rhino.Collections;

namespace Rhino.Geometry
{
    public class Polyline : Point3dList
    {
        public Polyline() { }
        public Polyline(int capacity) : base(capacity) { }
        public Polyline(IEnumerable<Point3d> points) : base(points) { }
        public bool IsValid => Count >= 2 && SegmentCount > 0;
        public bool IsClosed => Count > 2 && this[0].DistanceTo(this[Count - 1]) <= RhinoMath.ZeroTolerance;
        public int SegmentCount => Math.Max(0, Count - 1);
        public double Length { get { double l = 0; for (int i = 1; i < Count; i++) l += this[i - 1].DistanceTo(this[i]); return l; } }
        public Line SegmentAt(int index) => new Line(this[index], this[index + 1]);
        public Line[] GetSegments()
        {
            var s = new Line[SegmentCount];
            for (int i = 0; i < s.Length; i++) s[i] = SegmentAt(i);
            return s;
        }
        // parameter t: integer part = segment index, fraction = along the segment
        public Point3d PointAt(double t)
        {
            if (Count == 0) return Point3d.Unset;
            if (Count == 1) return this[0];
            int i = (int)Math.Floor(t);
            if (i < 0) i = 0; else if (i > Count - 2) i = Count - 2;
            return SegmentAt(i).PointAt(t - i);
        }
        public Vector3d TangentAt(double t)
        {
            int i = (int)Math.Floor(t);
            if (i < 0) i = 0; else if (i > Count - 2) i = Count - 2;
            return SegmentAt(i).UnitTangent;
        }
        public double ClosestParameter(Point3d p)
        {
            double best = 0, bd = double.MaxValue;
            for (int i = 0; i < SegmentCount; i++)
            {
                var s = SegmentAt(i);
                double t = Math.Max(0, Math.Min(1, s.ClosestParameter(p)));
                double d = s.PointAt(t).DistanceToSquared(p);
                if (d < bd) { bd = d; best = i + t; }
            }
            return best;
        }
        // the part between two parameters (segment index + fraction), with the vertices between them
        public Polyline Trim(Interval domain)
        {
            double t0 = Math.Max(0, Math.Min(SegmentCount, domain.Min)), t1 = Math.Max(0, Math.Min(SegmentCount, domain.Max));
            var r = new Polyline { PointAt(t0) };
            for (int i = (int)Math.Floor(t0) + 1; i < t1; i++) r.Add(this[i]);
            r.Add(PointAt(t1));
            return r;
        }
        public Point3d ClosestPoint(Point3d p) => PointAt(ClosestParameter(p));
        // segment midpoints weighted by segment length (the vertex average when all length is zero)
        public Point3d CenterPoint()
        {
            if (Count == 0) return Point3d.Unset;
            double w = 0; var c = new Vector3d();
            for (int i = 0; i < SegmentCount; i++)
            {
                var s = SegmentAt(i); double l = s.Length;
                c += (Vector3d)s.PointAt(0.5) * l; w += l;
            }
            if (w > 0) return (Point3d)(c / w);
            var sum = new Vector3d();
            foreach (var p in this) sum += (Vector3d)p;
            return (Point3d)(sum / Count);
        }
        public int DeleteShortSegments(double tolerance)
        {
            int removed = 0;
            for (int i = Count - 1; i > 0 && Count > 2; i--)
                if (this[i].DistanceTo(this[i - 1]) <= tolerance) { RemoveAt(i == Count - 1 ? i - 1 : i); removed++; }
            return removed;
        }
        public void Reverse() => base.Reverse();
        public bool TryGetPlane(out Plane plane) => TryGetPlane(out plane, RhinoMath.ZeroTolerance);
        public bool TryGetPlane(out Plane plane, double tolerance)
        {
            var pts = IsClosed ? GetRange(0, Count - 1) : this;
            if (!Plane.FitPlaneToPoints(pts, out plane)) return false;
            foreach (var p in this) if (Math.Abs(plane.DistanceTo(p)) > Math.Max(tolerance, 1e-9)) return false;
            return true;
        }
        // degree 1, vertex i at parameter i
        public NurbsCurve ToNurbsCurve() => NurbsCurve.Create(false, 1, this);
        public PolylineCurve ToPolylineCurve() => new PolylineCurve(this);
        public new Polyline Duplicate() => new Polyline(this);
        public BoundingBox BoundingBox => new BoundingBox(this);
    }
}
