using System;
using System.Collections.Generic;
using System.Linq;
using GhRun;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Xunit;
using static Parakeet.Tests.Jobs;

namespace Parakeet.Tests
{
    // Tiling jobs: 2- and 4-uniform tilings, bricks, hyperbolic and Penrose.
    public class TilingATests
    {
        const double Tri = 0.4330127, Hex = 2.5980762, Dod = 11.1961524; // unit-edge polygon areas

        static List<Polyline> Cells(GH_Component c, int output = 0) =>
            Session.Values<Curve>(c, c.Params.Output[output].Name) // Brick J's two outputs share one nickname
                .Select(k => { Assert.True(k.IsClosed); Assert.True(k.TryGetPolyline(out Polyline p)); return p; }).ToList();

        static List<Polyline> Run(string name, params object[] nv) => Cells(Solve(name, nv));

        // Cells counted by side count ("3:96 4:72"), every edge of length `edge`, and the total area.
        static void Tiling(List<Polyline> t, string kinds, double edge, double area)
        {
            Assert.Equal(kinds, string.Join(" ", t.GroupBy(p => p.SegmentCount).OrderBy(g => g.Key).Select(g => $"{g.Key}:{g.Count()}")));
            Assert.All(t, p => Assert.All(p.GetSegments(), l => Assert.Equal(edge, l.Length, 6)));
            Assert.Equal(area, t.Sum(Area), 4);
        }

        // Brick areas in output order.
        static void Bricks(List<Polyline> t, params double[] areas) =>
            Assert.Equal(areas.Select(a => Math.Round(a, 6)), t.Select(p => Math.Round(Area(p), 6)));

        static Brep Srf(double w, double h) =>
            NurbsSurface.CreateFromCorners(new Point3d(0, 0, 0), new Point3d(w, 0, 0), new Point3d(w, h, 0), new Point3d(0, h, 0)).ToBrep();

        [Fact]
        public void TwoUniformA_Defaults() => Tiling(Run("2TilingA"), "3:96 4:72 6:12", 1, 96 * Tri + 72 + 12 * Hex);

        [Fact]
        public void TwoUniformB_SizeTwoOnLiftedPlane()
        {
            var t = Run("2TilingB", "S", 2.0, "P", new Plane(new Point3d(0, 0, 1), Vector3d.XAxis, Vector3d.YAxis));
            Tiling(t, "3:28 4:84 6:42 12:12", 2, 4 * (28 * Tri + 84 + 42 * Hex + 12 * Dod));
            Assert.All(t, p => Assert.All(p, q => Assert.Equal(1, q.Z, 9)));
        }

        [Fact]
        public void TwoUniformC_Defaults() => Tiling(Run("2TilingC"), "3:72 4:54 6:9", 1, 72 * Tri + 54 + 9 * Hex);

        [Fact]
        public void TwoUniformD_OneUnit() => Tiling(Run("2TilingD", "Ex", 1, "Ey", 1), "3:12 4:6", 1, 12 * Tri + 6);

        [Fact]
        public void TwoUniformE_Defaults() => Tiling(Run("2TilingE"), "3:36 4:9 12:9", 1, 36 * Tri + 9 + 9 * Dod);

        [Fact]
        public void TwoUniformF_Defaults() => Tiling(Run("2TilingF"), "3:108 4:27 12:9", 1, 108 * Tri + 27 + 9 * Dod);

        [Fact]
        public void FourUniformA_Defaults() => Tiling(Run("4TilingA"), "3:72 4:48 6:8 12:4", 1, 72 * Tri + 48 + 8 * Hex + 4 * Dod);

        [Fact]
        public void ElongatedTriangular_Defaults() => Tiling(Run("Tiling H sr"), "3:48 4:24", 1, 48 * Tri + 24);

        [Fact]
        public void BrickA_RunningBondWithHalfBricks()
        {
            var t = Run("Brick A", "S", Srf(10, 10), "U", 4, "V", 4, "D", 0.0);
            Bricks(t, 12.5, 12.5, 6.25, 12.5, 6.25, 12.5, 12.5, 6.25, 12.5, 6.25);
            Assert.Equal(new Point3d(5, 2.5, 0), t[0][2]);
        }

        [Fact]
        public void BrickB_TwoOutputs()
        {
            var c = Solve("Brick B", "S", Srf(8, 2), "U", 8, "V", 2, "D", 0.0);
            Bricks(Cells(c, 0), 3, 3, 1, 3, 2);
            Bricks(Cells(c, 1), 1, 1, 1, 1);
        }

        [Fact]
        public void BrickC_OffsetInsetsEachSquare()
        {
            var t = Run("Brick C", "S", Srf(10, 10), "U", 2, "V", 2, "D", 0.5);
            Bricks(t, 16, 16, 16, 16);
            Assert.Equal(0.5, t.Min(p => p.BoundingBox.Min.X), 9);
        }

        [Fact]
        public void BrickD_TwoOutputs()
        {
            var c = Solve("Brick D", "S", Srf(8, 2), "U", 8, "V", 2, "D", 0.0);
            Bricks(Cells(c, 0), 4, 4);
            Bricks(Cells(c, 1), 1, 2, 2, 2, 1);
        }

        [Fact]
        public void BrickE_BasketWeave() => Bricks(Run("Brick E", "S", Srf(10, 10), "U", 2, "V", 2, "D", 0.0), Enumerable.Repeat(12.5, 8).ToArray());

        [Fact]
        public void BrickF_ThreeStripsACell()
        {
            var t = Run("Brick F", "S", Srf(6, 6), "U", 2, "V", 2, "D", 0.1);
            Bricks(t, Enumerable.Repeat(0.8 * 2.8, 12).ToArray());
        }

        [Fact]
        public void BrickG_Courses() => Bricks(Run("Brick G", "S", Srf(8, 2), "U", 8, "V", 2, "D", 0.0), 4, 4, 1, 4, 3);

        [Fact]
        public void BrickH_Pinwheel() => Bricks(Run("Brick H", "S", Srf(3, 3), "U", 1, "V", 1, "D", 0.0), 2, 2, 2, 2, 1);

        [Fact]
        public void BrickI_Columns() => Bricks(Run("Brick I", "S", Srf(6, 3), "U", 2, "V", 1, "D", 0.0), 3, 3, 3, 3, 3, 3);

        [Fact]
        public void BrickJ_TwoOutputsCoverTheSurface()
        {
            var c = Solve("Brick J", "S", Srf(4, 4), "U", 4, "V", 4, "D", 0.0);
            Assert.Equal(16, Cells(c, 0).Concat(Cells(c, 1)).Sum(Area), 9);
            Assert.Equal(5, Cells(c, 1).Count);
        }

        [Fact]
        public void BrickK_HerringboneWithGap()
        {
            var t = Run("Brick K", "R", 2, "C", 2, "D", 0.2);
            Bricks(t, Enumerable.Repeat(0.8 * 2.3, 8).ToArray());
            Assert.Equal(Math.PI / 4, Vector3d.VectorAngle(t[0][1] - t[0][0], -Vector3d.XAxis), 9); // turned 45 degrees
        }

        [Fact]
        public void HyperbolicA_TwoRingsOf45Tiling()
        {
            var c = Solve("hTilingA", "S", 2);
            var cp = Session.Values<Curve>(c, "CP");
            Assert.Equal(1 + 4 + 12, cp.Count);                 // {4,5}: 4 edge neighbours, 12 more around them
            Assert.All(cp, k => Assert.True(k.IsClosed));
            Assert.Equal(17, Session.Values<Curve>(c, "LP").Count);
            // central cell: corners at sqrt((tan 54° - tan 45°) / (tan 54° + tan 45°)) * 10 from the centre
            Assert.InRange(cp[0].PointAtStart.DistanceTo(Point3d.Origin), 3.96, 3.99);     // 3.98, less the 0.001 origin shift
        }

        [Fact]
        public void Penrose_RhombiAfterTwoPasses()
        {
            var t = Run("Penrose", "I", 2);
            Assert.Equal(60, t.Count);
            Assert.Equal(25, t.Count(p => Math.Abs(Area(p) - Math.Sin(Math.PI / 5)) < 1e-6));      // thin rhombi
            Assert.Equal(35, t.Count(p => Math.Abs(Area(p) - Math.Sin(2 * Math.PI / 5)) < 1e-6));  // thick rhombi
            Assert.All(t, p => Assert.All(p.GetSegments(), l => Assert.Equal(1, l.Length, 6)));
        }

        [Fact]
        public void BrickCounts_ZeroOrNegativeGiveNothing_BrickJClampsToTwo()
        {
            Assert.Empty(Run("Brick A", "S", Srf(4, 4), "U", 0, "V", 4));
            Assert.Empty(Run("Brick H", "S", Srf(4, 4), "U", -2, "V", 2));
            var c = Solve("Brick J", "S", Srf(4, 4), "U", 0, "V", -3);   // a 2 x 2 grid
            Bricks(Cells(c, 0).Concat(Cells(c, 1)).ToList(), 8, 4, 4);
        }

        [Fact]
        public void HerringboneGapTooWide_KeepsFullBricks() =>
            Bricks(Run("Brick K", "R", 1, "C", 1, "D", 3.0), 2.5, 2.5);

        [Fact]
        public void Hyperbolic_EuclideanPQGivesNothing_ManySidedCellsWork()
        {
            Assert.Empty(Session.Items(Solve("hTilingA", "p", 4, "q", 4), "CP"));
            Assert.Equal(1 + 11, Session.Items(Solve("hTilingA", "p", 11, "q", 3, "S", 1), "CP").Count);
            Assert.Equal(1 + 3, Session.Items(Solve("hTilingA", "p", 3, "q", 7, "S", 1), "CP").Count);   // cells told apart by their corners
        }
    }
}
