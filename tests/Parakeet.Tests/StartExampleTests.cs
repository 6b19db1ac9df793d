/*
 * Runs first examples end to end: a hexagon of a given area, then a required input left empty.
 */
using System;
using System.Linq;
using GhRun;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Xunit;

namespace Parakeet.Tests
{
    public class StartExampleTests
    {
        [Fact]
        public void PolygonByArea_SixSegmentsOnCircleOfArea()
        {
            var s = new Session();
            var c = s.Place("Polygon by Area");
            s.Feed(c, "A", 20.0);
            s.Feed(c, "S", 6);
            s.Solve();

            var curves = Session.Values<Curve>(c, "P");
            Assert.Single(curves);
            Assert.True(curves[0].IsClosed);
            Assert.True(curves[0].TryGetPolyline(out Polyline pl));
            Assert.Equal(7, pl.Count);
            // From area = (n/2)·r²·sin(2π/n): 20 = 3·r²·sin 60°, so r² ≈ 7.698 and r ≈ 2.775.
            double r = Math.Sqrt(2 * 20 / (Math.Sin(2 * Math.PI / 6) * 6));
            Assert.Equal(2.775, r, 3);
            foreach (var p in pl) Assert.Equal(r, p.DistanceTo(Point3d.Origin), 6);
            Assert.Empty(Session.Messages(c));
        }

        [Fact]
        public void MissingRequiredInput_GivesHostWarningAndNoSolve()
        {
            var s = new Session();
            var c = s.Place("Golden Point");
            s.Feed(c, "A", new Point3d(0, 0, 0));
            s.Solve();

            // Only A is fed, so the host warns about B and the component produces no items.
            Assert.Contains("Warning: Input parameter B failed to collect data", Session.Messages(c));
            Assert.Empty(Session.Items(c, "C"));
        }
    }
}
