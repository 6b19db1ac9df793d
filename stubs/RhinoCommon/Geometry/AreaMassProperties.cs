// Stand-in for the CAD host's AreaMassProperties (the host can't be had here). This part holds the class and
// Compute(Curve): area and centroid of a closed planar curve, from its fine polyline in the curve's plane.
// Other partial files add Compute for breps, surfaces and meshes through the internal constructor.
using System;
using System.Linq;

namespace Rhino.Geometry
{
    public partial class AreaMassProperties
    {
        internal AreaMassProperties(double area, Point3d centroid) { Area = area; Centroid = centroid; }
        public double Area { get; }
        public Point3d Centroid { get; }

        public static AreaMassProperties Compute(Curve closedPlanarCurve)
        {
            var c = closedPlanarCurve;
            if (c == null || !c.IsClosed || !c.TryGetPlane(out Plane pl)) return null;
            // Green's theorem in the curve's plane, by Gauss quadrature over each span of the fine polyline
            var ts = c.SampleParams(); double a = 0, cx = 0, cy = 0;
            for (int i = 0; i + 1 < ts.Length; i++)
            {
                double h = (ts[i + 1] - ts[i]) / 2, m = (ts[i + 1] + ts[i]) / 2;
                for (int k = 0; k < 5; k++)
                {
                    double t = m + h * Curve.GX[k], w = Curve.GW[k] * h;
                    pl.ClosestParameter(c.PointAt(t), out double x, out double y);
                    var d = c.DerivAt(t); double dx = d * pl.XAxis, dy = d * pl.YAxis;
                    a += w * (x * dy - y * dx) / 2; cx += w * x * x * dy / 2; cy -= w * y * y * dx / 2;
                }
            }
            if (Math.Abs(a) < 1e-300) return null;
            return new AreaMassProperties(Math.Abs(a), pl.PointAt(cx / a, cy / a));
        }
    }
}
