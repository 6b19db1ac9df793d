// Stand-in for the CAD host's Polyline value type (the host can't be had here). Exact geometry on its vertices.
using System;
using System.Collections.Generic;
using Rhino.Collections;

namespace Rhino.Geometry
{
    /// <summary>
    /// Keeps the vertices in the inherited point list and computes all geometry from them on
    /// demand. A parameter's whole part picks segment i, from vertex i to vertex i+1, and its
    /// fraction runs along that segment. PointAt, ClosestParameter and Trim share this parameter
    /// range from 0 to Count-1 and clamp values outside it.
    /// </summary>
    public class Polyline : Point3dList
    {
        public Polyline() { }
        public Polyline(IEnumerable<Point3d> points) : base(points) { }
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
            t = Math.Max(0, Math.Min(Count - 1, t));
            int i = Math.Min((int)Math.Floor(t), Count - 2);
            return SegmentAt(i).PointAt(t - i);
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
        // degree 1, vertex i at parameter i
        public NurbsCurve ToNurbsCurve() => NurbsCurve.Create(false, 1, this);
        public PolylineCurve ToPolylineCurve() => new PolylineCurve(this);
        public Polyline Duplicate() => new Polyline(this);
        public BoundingBox BoundingBox => new BoundingBox(this);
    }
}
