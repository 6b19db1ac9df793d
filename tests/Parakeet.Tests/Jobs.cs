using System;
using System.Linq;
using GhRun;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Xunit;

namespace Parakeet.Tests
{
    // What the job tests share (`using static Parakeet.Tests.Jobs;`): solve a component as GhRun
    // does, make and read polylines in the XY plane, check points and areas.
    static class Jobs
    {
        // Places the component in a fresh document, feeds NICK, value pairs (an object[] is a list), solves.
        public static GH_Component Solve(string name, params object[] nv)
        {
            var s = new Session();
            var c = s.Place(name);
            for (int i = 0; i < nv.Length; i += 2) s.Feed(c, (string)nv[i], nv[i + 1] as object[] ?? new[] { nv[i + 1] });
            s.Solve();
            return c;
        }

        // A polyline curve through (x, y) pairs.
        public static PolylineCurve Poly(params double[] xy) =>
            new PolylineCurve(Enumerable.Range(0, xy.Length / 2).Select(i => new Point3d(xy[2 * i], xy[2 * i + 1], 0)));

        public static Polyline Pl(Curve c) { Assert.True(c.TryGetPolyline(out Polyline p)); return p; }

        // Shoelace area of a closed polyline.
        public static double Area(Polyline p)
        {
            double a = 0;
            for (int i = 0; i + 1 < p.Count; i++) a += p[i].X * p[i + 1].Y - p[i + 1].X * p[i].Y;
            return Math.Abs(a) / 2;
        }

        public static void At(Point3d p, double x, double y, double z = 0, int d = 5)
        {
            Assert.Equal(x, p.X, d); Assert.Equal(y, p.Y, d); Assert.Equal(z, p.Z, d);
        }

        // The vertices, as (x, y) pairs.
        public static void Pts(Polyline p, params double[] xy)
        {
            Assert.Equal(xy.Length / 2, p.Count);
            for (int i = 0; i < p.Count; i++) At(p[i], xy[2 * i], xy[2 * i + 1]);
        }

        public static void Pts(Curve c, params double[] xy) => Pts(Pl(c), xy);
    }
}
