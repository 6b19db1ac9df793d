// Stand-in for the CAD host's intersections between value types (lines, planes) (the host can't be had here). Exact.
using System;

namespace Rhino.Geometry.Intersect
{
    public static partial class Intersection
    {
        // closest points of two lines (or segments when finiteSegments); with tolerance > 0 they must lie that close
        public static bool LineLine(Line lineA, Line lineB, out double a, out double b, double tolerance, bool finiteSegments)
        {
            a = b = 0;
            Vector3d u = lineA.Direction, v = lineB.Direction, w = lineA.From - lineB.From;
            double uu = u * u, uv = u * v, vv = v * v, uw = u * w, vw = v * w, den = uu * vv - uv * uv;
            if (uu == 0 || vv == 0 || den <= 1e-12 * uu * vv) return false;
            a = (uv * vw - vv * uw) / den;
            b = (uu * vw - uv * uw) / den;
            if (finiteSegments && (a < 0 || a > 1 || b < 0 || b > 1))
            {
                // the nearest pair lies on an edge of the parameter square: try the four edges
                double best = double.MaxValue, ba = 0, bb = 0;
                for (int k = 0; k < 4; k++)
                {
                    double ta, tb;
                    if (k < 2) { ta = k; tb = Clamp01(lineB.ClosestParameter(lineA.PointAt(ta))); }
                    else { tb = k - 2; ta = Clamp01(lineA.ClosestParameter(lineB.PointAt(tb))); }
                    double d = lineA.PointAt(ta).DistanceTo(lineB.PointAt(tb));
                    if (d < best) { best = d; ba = ta; bb = tb; }
                }
                a = ba; b = bb;
            }
            return tolerance <= 0 || lineA.PointAt(a).DistanceTo(lineB.PointAt(b)) <= tolerance;
        }

        static double Clamp01(double t) => t < 0 ? 0 : t > 1 ? 1 : t;

        public static bool LinePlane(Line line, Plane plane, out double lineParameter)
        {
            double d = line.Direction * plane.ZAxis;
            lineParameter = RhinoMath.UnsetValue;
            if (Math.Abs(d) <= RhinoMath.ZeroTolerance * line.Direction.Length) return false;
            lineParameter = ((plane.Origin - line.From) * plane.ZAxis) / d;
            return true;
        }
    }
}
