using System;
using System.Collections.Generic;
using System.Linq;
using GhRun;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Rhino.Geometry;
using Xunit;
using static Parakeet.Tests.Jobs;

namespace Parakeet.Tests
{
    // Pattern generation jobs: 2D/3D Aggregation .. Pattern Genotype D.
    public class PatternATests
    {
        static readonly double S2 = Math.Sqrt(2);

        // Feeds NICK/VALUE pairs: text is read as GhRun reads it, object[] is a list, anything else one item.
        static GH_Component Run(string name, params object[] nv) => Run(new Session(), name, nv);

        static GH_Component Run(Session s, string name, params object[] nv)
        {
            var c = s.Place(name);
            for (int i = 0; i < nv.Length; i += 2)
            {
                string nick = (string)nv[i];
                if (nv[i + 1] is string t) s.FeedText(c, nick, null, t);
                else s.Feed(c, nick, nv[i + 1] as object[] ?? new[] { nv[i + 1] });
            }
            s.Solve();
            return c;
        }

        static List<Curve> Crv(GH_Component c, string nick) => Session.Values<Curve>(c, nick);

        // Two unit squares that share no edge: a mesh in two pieces.
        static Mesh TwoPieces()
        {
            var m = new Mesh();
            foreach (var x in new[] { 0, 2 }) { int a = m.Vertices.Count; m.Vertices.Add(x, 0, 0); m.Vertices.Add(x + 1, 0, 0); m.Vertices.Add(x + 1, 1, 0); m.Vertices.Add(x, 1, 0); m.Faces.AddFace(a, a + 1, a + 2, a + 3); }
            return m;
        }

        // No two segments cross away from their ends (the first-arrival rule of the Gilbert jobs).
        static void NoCrossings(IList<Line> ls)
        {
            for (int i = 0; i < ls.Count; i++)
                for (int j = i + 1; j < ls.Count; j++)
                    if (Rhino.Geometry.Intersect.Intersection.LineLine(ls[i], ls[j], out double a, out double b, 1e-9, true))
                        Assert.False(a > 1e-3 && a < 1 - 1e-3 && b > 1e-3 && b < 1 - 1e-3, $"{ls[i]} crosses {ls[j]}");
        }

        [Fact]
        public void Aggregation2D_EachSquareMirrorsAcrossItsFirstEdge()
        {
            var c = Run("2D Aggregation", "B", "0,0,0;1,0,0;1,1,0;0,1,0;0,0,0", "B", "5,0,0;6,0,0;6,1,0;5,1,0;5,0,0", "I", 1, "Branch Count", 1);
            var k = Crv(c, "C");
            Assert.Equal(4, k.Count);
            Pts(k[2], 0, 0, 1, 0, 1, -1, 0, -1, 0, 0);
            Pts(k[3], 5, 0, 6, 0, 6, -1, 5, -1, 5, 0);   // the first square's accepted hit no longer counts here
            Assert.Equal(new[] { 2, 2 }, Session.Values<int>(c, "Cc"));
        }

        [Fact]
        public void Aggregation2D_CornerContactRejectsUnitSquares()
        {
            // a shared edge is one hit, a touching corner another: only the column through the base survives
            var c = Run("2D Aggregation", "B", "0,0,0;1,0,0;1,1,0;0,1,0;0,0,0", "I", 3, "Branch Count", 2);
            Assert.Equal(new[] { 1, 2, 2, 2 }, Session.Values<int>(c, "Cc"));
            Assert.All(Crv(c, "C"), k => { var b = k.GetBoundingBox(true); Assert.Equal(0, b.Min.X, 9); Assert.Equal(1, b.Max.X, 9); });
        }

        [Fact]
        public void Aggregation3D_CubesGrowFaceToFaceAndAvoidObstacles()
        {
            var c = Run("3D Aggregation", "B", "box:0,0,0;1,1,1", "I", 2, "O", "box:0,0,0;1,1,1", "BranchCount", 3);
            var m = Session.Values<Mesh>(c, "M");
            Assert.Equal(new[] { 1, 3, 9 }, Session.Values<int>(c, "Bc"));
            Assert.Equal(13, m.Count);
            At(m[1].GetBoundingBox(true).Min, 0, 0, -1);             // mirrored across face 0 (z = 0)
            Assert.Equal(13, m.Select(x => x.GetBoundingBox(true).Center).Distinct().Count());
            Assert.All(m, x => { Assert.Equal(6, x.Faces.Count); Assert.Equal(8, x.Vertices.Count); });
            // an obstacle under the cube (centre inside) or cutting the copy (mesh-mesh hit) blocks face 0
            foreach (var o in new[] { "box:0,0,-1;1,1,0", "box:0.3,0.3,-1.6;2,2,-0.8" })
                At(Session.Values<Mesh>(Run("3D Aggregation", "B", "box:0,0,0;1,1,1", "I", 1, "O", o, "BranchCount", 1), "M")[1].GetBoundingBox(true).Min, 0, 0, 1);
        }

        [Fact]
        public void CymaticPattern_NodalLinesOfTwoOneAreTheDiagonals()
        {
            // cos2πx·cosπy − cosπx·cos2πy = (a − b)(2ab + 1) with a = cosπx, b = cosπy: zero on |x| = |y|
            var k = Crv(Run("Cymatic Pattern ", "N", 2, "M", 1, "L", 100.0), "C");
            Assert.Equal(200 * S2, k.Sum(x => x.GetLength()), 3);
            Assert.All(k.SelectMany(Pl), p => Assert.Equal(Math.Abs(p.X), Math.Abs(p.Y), 1e-6));
            Assert.Empty(Crv(Run("Cymatic Pattern ", "N", 2, "M", 2), "C"));   // flat field
            Assert.Empty(Crv(Run("Cymatic Pattern ", "N", 0), "C"));
        }

        [Fact]
        public void CymaticPattern_ThreeOneGivesTheWholePlateEdges()
        {
            // cos3πx·cosπy − cosπx·cos3πy vanishes on the plate edges |x| = |y| = 0.5 (up to rounding) and on y = x;
            // only the corner cells, flat to rounding, are left out
            var segs = Crv(Run("Cymatic Pattern ", "N", 3, "M", 1, "L", 100.0, "T", 0.01), "C").Select(Pl).SelectMany(p => p.GetSegments()).ToList();
            foreach (var f in new Func<Point3d, double>[] { p => p.X, p => -p.X, p => p.Y, p => -p.Y })
                Assert.InRange(segs.Where(l => Math.Abs(f(l.From) - 50) < 1e-6 && Math.Abs(f(l.To) - 50) < 1e-6).Sum(l => l.Length), 94, 100);
            Assert.InRange(segs.Where(l => Math.Abs(l.From.X - l.From.Y) < 1e-6 && Math.Abs(l.To.X - l.To.Y) < 1e-6).Sum(l => l.Length), 130, 100 * S2);
        }

        [Fact]
        public void CymaticPatternEx_DiagonalsOnTheTenUnitPlate()
        {
            // the grid runs -0.5..0.49 (the float loop drops +0.5), scaled by L and then by 10/L
            var k = Crv(Run("Cymatics Ex", "N", 2, "M", 1, "L", 1.0), "C");
            Assert.Equal(19.7 * S2, k.Sum(x => x.GetLength()), 1e-5);
            Assert.All(k.SelectMany(Pl), p => Assert.Equal(Math.Abs(p.X), Math.Abs(p.Y), 1e-9));
        }

        [Fact]
        public void FloralA_FirstBranchesAreSeededSpirals()
        {
            // Random(0): CCW, angles 98°, 212°, 306°; 20 steps of 0.5 turning by 1.5°·i
            var c = Run("FloralA", "Itr", 0);
            var k = Crv(c, "FC");
            Assert.Equal(3, k.Count);
            At(k[0].PointAtEnd, -2.571318, 1.543942, 0, 5);
            At(k[1].PointAtEnd, -0.364612, -2.976994, 0, 5);
            At(k[2].PointAtEnd, 2.995176, -0.156059, 0, 5);
            Assert.Equal(new[] { 0, 0, 0 }, Session.Values<int>(c, "L"));
        }

        [Fact]
        public void FloralA_ChildrenStartOnTheirParents()
        {
            var c = Run("FloralA", "Itr", 1);
            var k = Crv(c, "FC");
            var lv = Session.Values<int>(c, "L");
            Assert.Equal(new[] { 0, 0, 0, 1, 1, 1, 1, 1, 1, 1, 1 }, lv);
            foreach (var ch in k.Skip(3))
                Assert.Contains(k.Take(3), p => p.ClosestPoint(ch.PointAtStart, out double t) && p.PointAt(t).DistanceTo(ch.PointAtStart) < 1e-6);
        }

        [Fact]
        public void FlowPath_RunsDownTheSlope()
        {
            var m = new Mesh();
            for (int j = 0; j <= 20; j++) for (int i = 0; i <= 20; i++) m.Vertices.Add(i, j, 0.5 * i);
            for (int j = 0; j < 20; j++) for (int i = 0; i < 20; i++) m.Faces.AddFace(j * 21 + i, j * 21 + i + 1, j * 21 + i + 22, j * 21 + i + 21);
            m.Normals.ComputeNormals();
            var p = Session.Values<Point3d>(Run("Flow", "M", m, "P", new Point3d(10, 10, 5), "FR", 36, "Itrs", 5), "FP");
            Assert.Equal(6, p.Count);
            for (int i = 1; i < p.Count; i++)
            {
                Assert.Equal(1, p[i].DistanceTo(p[i - 1]), 6);                      // a step of Sl on the plane
                Assert.InRange(p[i - 1].Z - p[i].Z, 0.5 / Math.Sqrt(1.25) * Math.Cos(Math.PI / 36), 0.5 / Math.Sqrt(1.25) + 1e-9);
            }
        }

        [Fact]
        public void FlowPath_EverySampleSlotIsFilled()
        {
            // FR = 12: the angle loop once stopped one short and the empty slot (the world origin) won
            var p = Session.Values<Point3d>(Run("Flow", "M", "box:-5,-5,-5;10,10,10", "P", "10,5,9", "FR", 12, "Itrs", 3), "FP");
            Assert.Equal(4, p.Count);
            Assert.All(p, q => Assert.Equal(10, q.X, 9));
            for (int i = 1; i < p.Count; i++) Assert.True(p[i].Z < p[i - 1].Z - 0.7);
        }

        [Fact]
        public void FractureA_CracksSplitAcrossTheLongerSide()
        {
            // A = 0: straight cracks, 4x2 -> two 2x2 -> four 2x1
            var b = Session.Values<Brep>(Run("FractureA", "X", 4.0, "Y", 2.0, "A", 0.0, "Itr", 2), "C");
            Assert.Equal(4, b.Count);
            Assert.All(b, x => Assert.Equal(2, x.GetArea(), 6));
            var d = Session.Values<Brep>(Run("FractureA"), "C");           // defaults: T = 1 stops at area 1
            Assert.True(d.Count > 64);
            Assert.Equal(100, d.Sum(x => x.GetArea()), 6);
            Assert.All(d, x => Assert.True(x.GetArea() <= 1 + 1e-9));
        }

        [Fact]
        public void GilbertA_RaysStopAtFirstArrivalInsideTheBoundary()
        {
            var c = Run("GilbertA");
            var ls = Session.Values<Line>(c, "GP");
            Assert.Equal(360, ls.Count);
            Pts(Crv(c, "B")[0], -0.5, -0.5, -0.5, 5.5, 5.5, 5.5, 5.5, -0.5, -0.5, -0.5);
            Assert.All(ls, l => { Assert.Equal(0, l.From.X % 1, 9); Assert.Equal(0, l.From.Y % 1, 9); });   // from a seed
            Assert.All(ls, l => Assert.InRange(l.To.X, -0.5 - 1e-9, 5.5 + 1e-9));
            NoCrossings(ls);
            Assert.Equal(20.8, Crv(Run("GilbertA", "RO", 0.0), "B")[0].GetLength(), 9);   // offset < 0.01 -> 0.1
            var one = Session.Values<Line>(Run("GilbertA", "P", "0,0,0", "P", "4,1,0", "Cc", 1, "R", 1.0, "S", 6), "GP");   // one ray a seed
            Assert.Equal(2, one.Count);
            At(one[0].To, 1.741123, -0.5); At(one[1].To, 3.119162, -0.5);
        }

        [Fact]
        public void GilbertB_LaterArrivalStops()
        {
            // seeds (0,0),(2,0),(0,3), rays +x and +y; (2,0)+y meets (0,3)+x at (2,3) later and stops
            var k = Crv(Run("GilbertB", "P", "0,0,0", "P", "2,0,0", "P", "0,3,0", "Crv", "0,0,0;1,0,0", "Cc", 2, "B", "0,1.5707963267948966", "RO", 1.0), "GP");
            var e = new[] { (0, 0, 2, 0), (0, 0, 0, 3), (2, 0, 3, 0), (2, 0, 2, 3), (0, 3, 3, 3), (0, 3, 0, 4) };
            Assert.Equal(6, k.Count);
            for (int i = 0; i < 6; i++) { At(k[i].PointAtStart, e[i].Item1, e[i].Item2); At(k[i].PointAtEnd, e[i].Item3, e[i].Item4); }
            var d = Crv(Run("GilbertB", "Crv", "0,0,0;1,0,0"), "GP");        // 25 seeds x 4 angles, none cut to nothing
            Assert.Equal(100, d.Count);
            NoCrossings(d.Select(x => new Line(x.PointAtStart, x.PointAtEnd)).ToList());
            var one = Crv(Run("GilbertB", "P", "0,0,0", "P", "4,1,0", "Crv", "0,0,0;1,0,0", "Cc", 1, "R", 1.0, "S", 6), "GP");   // one curve a seed
            Assert.Equal(2, one.Count);
            At(one[0].PointAtEnd, 1.741123, -0.5); At(one[1].PointAtEnd, 3.119162, -0.5);
        }

        [Fact]
        public void GilbertC_HalvesOfTheCurveRunBothWays()
        {
            var k = Crv(Run("GilbertC", "P", "0,0,0", "P", "2,0,0", "P", "0,3,0", "Crv", "0,0,0;1,0,0", "RO", 1.0), "GP");
            Assert.Equal(6, k.Count);
            Assert.Equal(10, k.Sum(x => x.GetLength()), 9);
            At(k[1].PointAtEnd, 2, 0);      // (0,0)+x stops at the next seed
            At(k[5].PointAtEnd, 3, 3);      // (0,3)+x runs to the boundary
        }

        [Fact]
        public void GrowthOnBrep_PushesTheShrunkEdgeApart()
        {
            // mode 0: the edge loop scaled 0.99 about (5,5), 9 samples, D = 6 (values re-computed by hand)
            var k = Crv(Run("GrowthB", "B", "0,0,0;10,0,0;10,10,0;0,10,0", "R", true, "M", 0, "MinP", 8, "D", 6.0), "P");
            var p = Pl(k[0]);
            Assert.Equal(9, p.Count);
            At(p[1], 5.175, 0.05);
            At(p[2], 10, 0);
            Assert.Equal(40.002001, k[0].GetLength(), 5);
        }

        [Fact]
        public void GrowthOnMesh_GrowsFromTheFaceOutlineAcrossSolutions()
        {
            var s = new Session();
            var c = Run(s, "GrowthM", "M", "grid:10,10,10,10", "Mode", false, "SFI", 11, "D", 0.9, "R", true);
            var p = Pl(Crv(c, "P")[0]);
            Assert.Equal(21, p.Count);
            At(p[1], 1.219319, 0.950454);
            At(p[5], 2.1, 0.9);
            Assert.Equal(4.838428, p.Length, 5);
            (Session.Input(c, "R").Sources[0] as Param_GenericObject).PersistentData.Clear();
            s.Feed(c, "R", false);
            s.Solve();
            Assert.True(Pl(Crv(c, "P")[0]).Length > 5);                         // kept its points and pushed on
            Assert.Empty(Session.Messages(Run("GrowthM", "M", "grid:10,10,2,2", "R", true)));   // no faces left inside the boundary ring
        }

        [Fact]
        public void Kelidoscope_TwelveCopiesOfTheWedgePieces()
        {
            var k = Crv(Run("Kelidoscope", "Crs", "0,0,0;10,0,0", "Crs", "0,2,0;10,8,0", "Cn", 6, "A", 0.01), "KP");
            Assert.Equal(24, k.Count);
            Assert.Equal(12, k.Count(x => Math.Abs(x.GetLength() - 4.260636) < 1e-5));
            Assert.Equal(12, k.Count(x => Math.Abs(x.GetLength() - 1.882772) < 1e-5));
            At(k[2].PointAtStart, 5.804252, 5.804252); At(k[2].PointAtEnd, 2.13592, 7.971361);
            // on the XZ plane the same wedge pieces are laid out in that plane
            var xz = Crv(Run("Kelidoscope", "P", "0,0,0,1,0,0,0,0,1", "Crs", "0,0,0;10,0,0", "Crs", "0,2,0;10,8,0", "Cn", 6, "A", 0.01), "KP");
            Assert.Equal(24, xz.Count);
            At(xz[2].PointAtStart, 5.804252, 0, 5.804252); At(xz[2].PointAtEnd, 2.13592, 0, 7.971361);
            Assert.Empty(Crv(Run("Kelidoscope", "Crs", "0,0,0;10,0,0"), "KP"));   // needs two curves
        }

        [Fact]
        public void Knit_CurvesAlternateOverAndUnder()
        {
            var c = Run("Knit", "S", "0,0,0;10,0,0;10,10,0;0,10,0");
            List<Curve> u = Crv(c, "Ku"), v = Crv(c, "Kv");
            Assert.Equal(6, u.Count); Assert.Equal(6, v.Count);
            At(u[0].PointAtStart, 0, 0, 0.5); At(u[0].PointAtEnd, 0, 10, -0.5);
            At(v[0].PointAtStart, 0, 0, -0.5); At(v[1].PointAtStart, 0, 2, 0.5);
            Assert.Equal(5, Crv(Run("Knit", "S", "0,0,0;10,0,0;10,10,0;0,10,0", "O", false, "Eu", 3, "Ev", 2), "Ku").Count);
        }

        [Theory]
        [InlineData(new[] { 1.0, 0, 0, 0 }, 0.5, 0, 0, 0.5)]     // state 8
        [InlineData(new[] { 1.0, 1, 0, 0 }, 1, 0.5, 0, 0.5)]     // state 12
        [InlineData(new[] { 0.5, 0, 0, 0 }, double.NaN, 0, 0, 0)] // equal to T counts as low: no line
        public void MarchingSquare_LineAcrossTheCell(double[] vv, double x0, double y0, double x1, double y1)
        {
            var ls = Session.Values<Line>(Run("MarchingS", "M", "grid:1,1,1,1", "VV", vv.Cast<object>().ToArray()), "P");
            if (double.IsNaN(x0)) { Assert.Empty(ls); return; }
            Assert.Single(ls);
            At(ls[0].From, x0, y0); At(ls[0].To, x1, y1);
        }

        [Fact]
        public void Maze_WallsLeaveASpanningTreeOfCells()
        {
            var ls = Session.Values<Line>(Run("Maze", "M", "grid:3,3,3,3", "S", 10), "MP");
            Assert.Equal(16, ls.Count);
            Assert.Equal(12, ls.Count(l => (l.From.X == l.To.X && l.From.X % 3 == 0) || (l.From.Y == l.To.Y && l.From.Y % 3 == 0)));
            // the 8 removed inner edges join all 9 cells
            var cell = Enumerable.Range(0, 9).ToArray();
            Func<int, int> root = null; root = i => cell[i] == i ? i : root(cell[i]);
            for (int y = 0; y < 3; y++)
                for (int x = 0; x < 3; x++)
                {
                    if (x < 2 && !ls.Any(l => l.From.X == x + 1 && l.To.X == x + 1 && Math.Min(l.From.Y, l.To.Y) == y)) cell[root(y * 3 + x)] = root(y * 3 + x + 1);
                    if (y < 2 && !ls.Any(l => l.From.Y == y + 1 && l.To.Y == y + 1 && Math.Min(l.From.X, l.To.X) == x)) cell[root(y * 3 + x)] = root(y * 3 + x + 3);
                }
            Assert.Single(Enumerable.Range(0, 9).Select(root).Distinct());
            // a mesh in two pieces: the walk starts again on the second piece, no wall is shared
            var two = Run("Maze", "M", TwoPieces(), "S", 10);
            Assert.Empty(Session.Messages(two));
            Assert.Equal(8, Session.Values<Line>(two, "MP").Count);
        }

        [Fact]
        public void MeshPeelerI_StripsCutAtTheSummedSteps()
        {
            // cuts at passes 2, 6, 8, 12, 14, 18: faces with i + j <= pass from corner face 0
            var c = Run("MPeel I", "M", "grid:10,10,10,10");
            Assert.Equal(new[] { 6, 22, 17, 34, 11, 10 }, Session.Values<Mesh>(c, "M").Select(m => m.Faces.Count));
            Assert.Equal(new[] { 12.0, 28, 36, 40, 40, 40 }, Crv(c, "P").Select(k => Math.Round(k.GetLength(), 9)));
            // the piece that face 0 can't reach is left out instead of being waited for
            Assert.Equal(new[] { 1 }, Session.Values<Mesh>(Run("MPeel I", "M", TwoPieces()), "M").Select(m => m.Faces.Count));
        }

        [Fact]
        public void MeshPeelerII_RingsFromTheNakedEdge()
        {
            Assert.Equal(new[] { 36, 28, 20, 12, 4 }, Session.Values<Mesh>(Run("MPeel II", "M", "grid:10,10,10,10"), "M").Select(m => m.Faces.Count));
            var c = Run("MPeel II", "M", "box:0,0,0;1,1,1");
            Assert.Empty(Session.Items(c, "M"));
            Assert.Contains(Session.Messages(c), m => m.StartsWith("Warning: the Mesh has not naked edges"));
        }

        [Fact]
        public void MinimumSpanningTree_JoinsTheNearestPoints()
        {
            var ls = Session.Values<Line>(Run("MST", "P", new object[] { new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(0, 3, 0), new Point3d(4, 3, 0), new Point3d(2, 1.5, 0), new Point3d(10, 0, 0) }), "MST");
            Assert.Equal(5, ls.Count);
            Assert.Equal(16, ls.Sum(l => l.Length), 9);          // four 2.5 spokes to the centre and 6 to (10,0)
            Assert.Contains(ls, l => l.From == new Point3d(10, 0, 0) && l.To == new Point3d(4, 0, 0));
            foreach (var (xy, total) in new[] { (new[] { 2, 5, 5, 1, 3, 1, 4, 7, 8, 8.0 }, 13.074638), (new[] { 4.8, 9, 5.4, 8.8, 5.7, 9.9, 3.6, 6.6, 4.9, 5.7, 3.2, 8.1, 8.1, 6.6, 5.8, 0.4 }, 15.441969) })
            {
                ls = Session.Values<Line>(Run("MST", "P", Enumerable.Range(0, xy.Length / 2).Select(i => (object)new Point3d(xy[2 * i], xy[2 * i + 1], 0)).ToArray()), "MST");
                Assert.Equal(xy.Length / 2 - 1, ls.Count);
                Assert.Equal(total, ls.Sum(l => l.Length), 6);   // the minimum spanning tree
            }
        }

        // First polyline on the 10x10 square (edge (0,0)-(10,0), centre (5,5), F = 0.5).
        [Theory]
        [InlineData("PatternGenA", new[] { 5, 0, 2.5, 2.5, 5, 2.5, 5, 5 })]
        [InlineData("PatternGenB", new[] { 0, 0, 2.5, 2.5, 5, 2.5, 5, 5 })]
        [InlineData("PatternGenC", new[] { 0, 0, 5, 2.5, 5, 5 })]
        [InlineData("PatternGenD", new[] { 5, 0, 2.5, 2.5, 5, 5 })]
        public void PatternGenotypeAtoD_FanFromEachEdge(string name, double[] first)
        {
            var k = Crv(Run(name, "B", "0,0,0;10,0,0;10,10,0;0,10,0;0,0,0"), "P");
            Assert.Equal(4, k.Count);
            Pts(k[0], first);
            Assert.All(k, x => At(x.PointAtEnd, 5, 5));
        }
    }
}
