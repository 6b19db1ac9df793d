// Stand-in for the CAD host's planar curve operations (the host can't be had here): offset, point containment
// and region union. Offsets of polylines are exact (mitred corners, or arcs for the Round style), arcs offset
// to concentric arcs and other curves offset their fine polyline (no self-intersection clean-up). Region union
// hands on to NetTopologySuite, working on the curves' fine polylines.
using System;
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.Geometries;
using NtsPoint = NetTopologySuite.Geometries.Coordinate;
using NtsGeometry = NetTopologySuite.Geometries.Geometry;

namespace Rhino.Geometry
{
    public abstract partial class Curve
    {
        // positive distances go to the right of the direction of travel, seen from the plane's normal
        public Curve[] Offset(Plane plane, double distance, double tolerance, CurveOffsetCornerStyle cornerStyle)
        {
            var n = plane.ZAxis; n.Unitize();
            if (this is ArcCurve ac)
            {
                var arc = ac.Arc; double side = (arc.Plane.ZAxis * n) >= 0 ? 1 : -1;
                arc.Radius += side * distance;
                // When the radius collapses, this stub returns an empty array. RhinoCommon's
                // Offset gives null on failure instead. The same holds for the empty array
                // returned below when fewer than two distinct points remain.
                return arc.Radius > 0 ? new Curve[] { new ArcCurve(arc, Domain) } : new Curve[0];
            }
            if (!TryGetPolyline(out Polyline pl))
            {
                // The tolerance argument is never used. The host fits its offset to within that
                // tolerance, but this branch interpolates a cubic through offset samples with no
                // check on accuracy.
                var ts = SampleParams();
                var pts = ts.Select(t => { var r = Vector3d.CrossProduct(TangentAt(t), n); r.Unitize(); return PointAt(t) + r * distance; }).ToList();
                if (IsClosed) pts[pts.Count - 1] = pts[0];
                return new Curve[] { NurbsCurve.Interpolate(pts, 3) };
            }
            var p = new List<Point3d>();
            foreach (var q in pl) if (p.Count == 0 || p[p.Count - 1].DistanceTo(q) > 1e-12) p.Add(q);
            if (p.Count < 2) return new Curve[0];
            bool closed = IsClosed && p.Count > 3;
            int segs = p.Count - 1;
            var nr = new Vector3d[segs];
            for (int i = 0; i < segs; i++) { nr[i] = Vector3d.CrossProduct(p[i + 1] - p[i], n); nr[i].Unitize(); }
            var outPts = new List<Point3d>(); var pc = new PolyCurve(); bool round = cornerStyle == CurveOffsetCornerStyle.Round; bool anyArc = false;
            Point3d? prev = null;
            void To(Point3d q) { if (prev.HasValue && prev.Value.DistanceTo(q) > 1e-12) pc.Append(new LineCurve(prev.Value, q)); outPts.Add(q); prev = q; }
            for (int j = 0; j <= (closed ? segs - 1 : segs); j++)
            {
                if (!closed && (j == 0 || j == segs)) { To(p[j] + nr[j == 0 ? 0 : segs - 1] * distance); continue; }
                int jp = (j - 1 + segs) % segs;
                Vector3d a = nr[jp], b = nr[j];
                double turn = Vector3d.CrossProduct(p[jp + 1] - p[jp], p[j + 1] - p[j]) * n;
                if (round && turn * distance > 1e-12)
                {
                    var ab = a + b; ab.Unitize();
                    Point3d s = p[j] + a * distance, e = p[j] + b * distance, m = p[j] + ab * distance;
                    To(s);
                    if (s.DistanceTo(e) > 1e-12) { pc.Append(new ArcCurve(new Arc(s, m, e))); anyArc = true; outPts.Add(e); prev = e; }
                }
                else
                {
                    double den = 1 + a * b;
                    To(den > 1e-9 ? p[j] + (a + b) * (distance / den) : p[j] + b * distance);
                }
            }
            if (closed) To(outPts[0]);
            return new Curve[] { anyArc ? pc : (Curve)new PolylineCurve(outPts) };
        }

        public PointContainment Contains(Point3d testPoint, Plane plane, double tolerance)
        {
            if (!IsClosed) return PointContainment.Unset;
            // This stub decides containment against a polygon of sampled points, not the exact
            // curve as the host does. A point close to a curved edge can therefore be classed
            // wrongly, by up to the sampling error.
            var ps = SamplePoints().Select(q => { plane.ClosestParameter(q, out double u, out double v); return new Point2d(u, v); }).ToList();
            plane.ClosestParameter(testPoint, out double x, out double y);
            bool inside = false;
            for (int i = 0, j = ps.Count - 1; i < ps.Count; j = i++)
            {
                Point2d a = ps[i], b = ps[j];
                double dx = b.X - a.X, dy = b.Y - a.Y, l2 = dx * dx + dy * dy;
                double t = l2 > 0 ? Math.Max(0, Math.Min(1, ((x - a.X) * dx + (y - a.Y) * dy) / l2)) : 0;
                double ex = a.X + t * dx - x, ey = a.Y + t * dy - y;
                if (ex * ex + ey * ey <= tolerance * tolerance) return PointContainment.Coincident;
                if ((a.Y > y) != (b.Y > y) && x < (b.X - a.X) * (y - a.Y) / (b.Y - a.Y) + a.X) inside = !inside;
            }
            return inside ? PointContainment.Inside : PointContainment.Outside;
        }

        static readonly GeometryFactory Nts = new GeometryFactory();
        internal static Polygon ToNtsPolygon(Curve c, Plane plane)
        {
            var cs = c.SamplePoints().Select(q => { plane.ClosestParameter(q, out double u, out double v); return new NtsPoint(u, v); }).ToList();
            if (!cs[0].Equals2D(cs[cs.Count - 1])) cs.Add(cs[0].Copy());
            return cs.Count < 4 ? null : Nts.CreatePolygon(cs.ToArray());
        }
        internal static Curve FromNtsRing(LineString ring, Plane plane) =>
            new PolylineCurve(ring.Coordinates.Select(q => plane.PointAt(q.X, q.Y)));

        public static Curve[] CreateBooleanUnion(IEnumerable<Curve> curves, double tolerance)
        {
            var list = curves.Where(c => c != null && c.IsClosed).ToList();
            if (list.Count == 0) return new Curve[0];
            if (!list[0].TryGetPlane(out Plane plane, Math.Max(tolerance, Tol))) plane = Plane.WorldXY;
            var polys = list.Select(c => ToNtsPolygon(c, plane)).Where(g => g != null).Select(g => g.IsValid ? (NtsGeometry)g : g.Buffer(0)).ToArray();
            var u = Nts.BuildGeometry(polys).Union();
            var r = new List<Curve>();
            for (int i = 0; i < u.NumGeometries; i++)
                if (u.GetGeometryN(i) is Polygon pg)
                {
                    // Every curve returned here is a PolylineCurve. The host instead builds the
                    // union boundary from pieces of the input curves.
                    r.Add(FromNtsRing(pg.ExteriorRing, plane));
                    foreach (var h in pg.InteriorRings) r.Add(FromNtsRing(h, plane));
                }
            return r.ToArray();
        }
    }
}
