/*
 * Exercises pattern-generation components: each test calls Solve with a component name and
 * nickname–value pairs, then reads results back through Session and checks points with the
 * statically imported helpers Pts and At. Nearly every case runs on the 10 by 10 square from
 * Square, so expected points such as edge midpoints (5,0) or the centre (5,5) can be worked by
 * hand. Session is used directly where an input is fed again after a first solve, as in TSP and
 * WavePattern, or where a data tree's branches must be inspected.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using GhRun;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Rhino.Geometry;
using Xunit;
using static Parakeet.Tests.Jobs;

namespace Parakeet.Tests
{
    // Pattern generation jobs: Pattern Genotype E..Q, Pattern Statistics, Star Patterns,
    // TSP, Venation I/II, Wave Pattern.
    public class PatternBTests
    {
        /// <summary>
        /// √2, used where lengths run along the square's diagonals, e.g. the centre-to-corner
        /// distance 5√2 ≈ 7.07.
        /// </summary>
        static readonly double S2 = Math.Sqrt(2);

        /// <summary>
        /// Reads the curve items of an output found by nickname; "P" is the default because most
        /// pattern components here emit their curves there, and other outputs such as "LP" are
        /// named explicitly.
        /// </summary>
        static List<Curve> Out(GH_Component c, string nick = "P") => Session.Values<Curve>(c, nick);

        /// <summary>
        /// A 10 by 10 square traced counterclockwise from (x,0), with the first point repeated so
        /// the polyline closes; x shifts it along the x axis, so Square(20) gives a second cell
        /// whose centre is (25,5).
        /// </summary>
        static Curve Square(double x = 0) => Poly(x, 0, x + 10, 0, x + 10, 10, x, 10, x, 0);

        /// <summary>
        /// Takes the midpoint of the curve's parameter domain, which need not be the midpoint by
        /// length.
        /// </summary>
        static Point3d Mid(Curve c) => c.PointAt(c.Domain.Mid);

        // Fans from each edge to the centre (E, F, H in edge order; G evens first, so item 1 is edge 2).
        [Theory]
        [InlineData("PatternGenE", 0.5, 0, new[] { 2.5, 0, 2.5, 2.5, 5, 5 })]
        [InlineData("PatternGenF", 0.5, 0, new[] { 2.5, 0, 5, 2.5, 5, 5 })]
        [InlineData("PatternGenG", 0.5, 1, new[] { 7.5, 10, 5, 7.5, 5, 5 })]
        [InlineData("PatternGenH", 0.25, 0, new[] { 2.5, 0, 1.25, 1.25, 5, 5 })]
        public void GenotypeEFGH_FanPerEdge(string name, double f, int item, double[] xy)
        {
            // item selects which fan is checked and xy lists that fan's expected points as x,y
            // pairs; with F = 0.5 the fan for E runs from (2.5,0) through (2.5,2.5) to the centre
            // (5,5).
            var p = Out(Solve(name, "B", Square(), "F", f));
            Assert.Equal(4, p.Count);
            Pts(p[item], xy);
        }

        [Fact]
        public void GenotypeI_LinesJoinOppositeEdges_OddCountWarns()
        {
            var p = Out(Solve("PatternGenI", "B", Square(), "F", 0.2));
            Assert.Equal(2, p.Count);
            // F = 0.2 places the line ends 0.2 of the way along each edge: 2 along the bottom edge
            // joins 8 along the top, and the right edge's point (10,2) joins (0,8); each line
            // pairs an edge with the one opposite.
            Pts(p[0], 2, 0, 8, 10); Pts(p[1], 10, 2, 0, 8);
            // A triangle has three segments, an odd count, so no lines come out and the warning is
            // raised instead.
            var c = Solve("PatternGenI", "B", Poly(0, 0, 10, 0, 5, 8, 0, 0));
            Assert.Empty(Out(c));
            Assert.Contains("Warning: Number of Base Polygon's Segments Should be Even (4 or higher)", Session.Messages(c));
            // A circle converted to NURBS fails the polyline check and gives the other warning.
            c = Solve("PatternGenI", "B", new Circle(Point3d.Origin, 5).ToNurbsCurve());
            Assert.Empty(Out(c));
            Assert.Contains("Warning: Base Curve Should be a Polyline", Session.Messages(c));
        }

        [Fact]
        public void GenotypeJ_ClosedPolygonThroughEdgePoints()
        {
            var p = Pl(Out(Solve("PatternGenJ", "B", Square(), "F", 0.25)).Single());
            Assert.True(p.IsClosed);
            Pts(p, 2.5, 0, 10, 2.5, 7.5, 10, 0, 7.5, 2.5, 0);
            // The inner polygon cuts four right-angled corner triangles with legs 2.5 and 7.5 from
            // the square: 100 − 4·9.375 = 62.5.
            Assert.Equal(100 - 4 * 0.5 * 2.5 * 7.5, Area(p), 9);
        }

        [Fact]
        public void GenotypeK_TurnedRaysTrimmedAtFartherNeighbour()
        {
            var p = Out(Solve("PatternGenK", "B", Square(), "F", 0.5));
            Assert.Equal(4, p.Count);
            // Every trimmed ray has the same length, 10·cos(π/8) ≈ 9.24.
            Assert.All(p, l => Assert.Equal(10 * Math.Cos(Math.PI / 8), l.GetLength(), 6));
            At(p[0].PointAtStart, 10, 0); At(p[0].PointAtEnd, 10 - 2.5 * S2, 5 + 2.5 * S2); // ray 1 first
            At(p[3].PointAtStart, 0, 0);
        }

        [Fact]
        public void GenotypeL_ThreeLinesPerEdgeFromTurnedScaledMidpoint()
        {
            var p = Out(Solve("PatternGenL (PT)", "B", Square()));
            Assert.Equal(12, p.Count);
            double a = 0.1 * Math.PI; // R = 0.05 of a turn, S = 0.8
            // The first line starts at the centre and, with S = 0.8 of the 5 units to the bottom
            // midpoint, is 4 long, turned by a from straight down: its end is (5 + 4 sin a, 5 − 4
            // cos a) ≈ (6.24, 1.20).
            At(p[0].PointAtStart, 5, 5); At(p[0].PointAtEnd, 5 + 4 * Math.Sin(a), 5 - 4 * Math.Cos(a));
            // The other two lines of edge 0 end at its midpoint (5,0) and its corner (10,0); p[3]
            // begins edge 1's trio and again has length 4.
            At(p[1].PointAtEnd, 5, 0); At(p[2].PointAtEnd, 10, 0);
            Assert.Equal(4, p[3].GetLength(), 9);
        }

        [Fact]
        public void GenotypeM_RegionsAroundOddEdges_OddCountGivesNothing()
        {
            var p = Out(Solve("PatternGenM (PT)", "B", Square()));
            Assert.Equal(2, p.Count);
            // The region is a pentagon from the centre through (3,0), the bottom edge's end
            // (10,0), (10,10) and (7,10); each of the two regions has area 50, half the square.
            Pts(p[0], 5, 5, 3, 0, 10, 0, 10, 10, 7, 10, 5, 5);
            Assert.All(p, c => Assert.Equal(50, Area(Pl(c)), 9));
            // With three edges the odd-count case yields no region and, unlike genotype I, no
            // warning message either.
            var c3 = Solve("PatternGenM (PT)", "B", Poly(0, 0, 10, 0, 5, 8, 0, 0));
            Assert.Empty(Out(c3)); Assert.Empty(Session.Messages(c3));
        }

        [Fact]
        public void GenotypeN_ArcsFromStartEdge_StartIndexClamped()
        {
            var p = Out(Solve("PatternGenN", "B", Square()));
            // The three arcs leave the start edge's midpoint (5,0), one for each other edge: the
            // first ends at (10,5), the last at (0,5), and the middle one, toward the opposite
            // edge, is 10 long.
            Assert.Equal(3, p.Count);
            Assert.All(p, c => At(c.PointAtStart, 5, 0));
            At(p[0].PointAtEnd, 10, 5); At(p[2].PointAtEnd, 0, 5);
            // control points (5,0), 0.9*(5,5)+0.1*(8,3), (10,5): the degree-2 curve's middle is their 1:2:1 mean
            At(Mid(p[0]), 6.4, 3.65); Assert.Equal(10, p[1].GetLength(), 6);
            // Si = 9 lies past the last edge index 3, yet every arc then starts at edge 3's
            // midpoint (0,5), the clamped index.
            Assert.All(Out(Solve("PatternGenN", "B", Square(), "Si", 9)), c => At(c.PointAtStart, 0, 5));
        }

        [Fact]
        public void GenotypeO_TruchetCurvesPerCell()
        {
            // Feeding B twice gives two cells, the squares at x 0 and 20; each yields two curves
            // in P and two lines in LP, in cell order, so items 0 and 1 belong to the cell centred
            // at (5,5).
            var c = Solve("PatternGenO", "B", Square(), "B", Square(20));
            var p = Out(c); var lp = Out(c, "LP");
            Assert.Equal(4, p.Count); Assert.Equal(4, lp.Count);
            Assert.All(lp, l => Assert.Equal(5 * S2, l.GetLength(), 9));
            for (int i = 0; i < 4; i++)
            {
                var ctr = new Point3d(i < 2 ? 5 : 25, 5, 0);
                // Both ends lie 5 from the centre, so they are edge midpoints, and being 5√2
                // apart, e.g. (5,0) and (10,5), they are midpoints of adjacent edges, the same
                // span as the LP lines.
                Assert.Equal(5, ctr.DistanceTo(p[i].PointAtStart), 9); Assert.Equal(5, ctr.DistanceTo(p[i].PointAtEnd), 9);
                Assert.Equal(5 * S2, p[i].PointAtStart.DistanceTo(p[i].PointAtEnd), 9);
                // handles 1.875 inward (X = 7.5, Bf .25); the curve's middle is the mean of the two handles
                Assert.Equal(1.5625 * S2, ctr.DistanceTo(Mid(p[i])), 6);
            }
        }

        [Fact]
        public void GenotypeP_CurlsFromCornersToCentre_BulgeClamped()
        {
            var p = Out(Solve("PatternGenP", "B", Square()));
            Assert.Equal(4, p.Count);
            At(p[0].PointAtStart, 0, 0); At(p[0].PointAtEnd, 5, 5);
            double h = 0.25 * S2; // 0.5 sideways, turned left of the corner-centre line
            // The middle control point is the corner–centre midpoint (2.5,2.5) moved by h to the
            // side; with the start (0,0) and end (5,5) the 1:2:1 mean gives about (2.32, 2.68).
            At(Mid(p[0]), (2 * (2.5 - h) + 5) / 4, (2 * (2.5 + h) + 5) / 4);
            // With Fb = 3 the middle control point sits at (5 − h, 5 + h), beside the centre
            // itself, the clamped limit the test name refers to.
            At(Mid(Out(Solve("PatternGenP", "B", Square(), "Fb", 3.0))[0]), (2 * (5 - h) + 5) / 4, (2 * (5 + h) + 5) / 4);
        }

        [Fact]
        public void GenotypeQ_ArcsFromShiftedEdgeToOppositeSide_OpenCellGivesNothing()
        {
            var p = Out(Solve("PatternGenQ", "B", Square(), "F1", 0.5, "F2", 0.5));
            Assert.Equal(4, p.Count);
            var a = Pl(p[0]);
            Assert.Equal(5, a.Count);
            At(a[0], 2.5, 0); At(a[2], 5, 5); At(a[4], 7.5, 0);
            At(a[1], 1.8998, 2.9728, 0, 3); // quarter of the far side's length, halfway from (3.75,0)
            // a[1] and a[3] mirror each other across x = 5, so the arc is symmetric about the
            // vertical line through the centre.
            Assert.Equal(a[1].X, 10 - a[3].X, 9); Assert.Equal(a[1].Y, a[3].Y, 9);
            // Three points without a repeat of the first form an open polyline, which gives no
            // arcs.
            Assert.Empty(Out(Solve("PatternGenQ", "B", Poly(0, 0, 10, 0, 10, 10))));
        }

        [Fact]
        public void PatternStatistics_SegmentExtremesAndClosedCount()
        {
            var c = Solve("PatternStat", "P", Square(), "P", Poly(0, 0, 2, 0), "P", new Circle(Point3d.Origin, 2).ToNurbsCurve());
            // The shortest segment is the 2-long line; the longest is the circle's whole length
            // 2π·2 = 4π.
            Assert.Equal(2, Session.Values<double>(c, "SS").Single(), 9);
            Assert.Equal(4 * Math.PI, Session.Values<double>(c, "LS").Single(), 9); // the circle is one segment
            // R counts the closed curves: the square and the circle.
            Assert.Equal(2, Session.Values<int>(c, "R").Single());
            Assert.False(Session.Values<bool>(c, "I").Single());
        }

        [Fact]
        public void StarPatternI_RaysMeetInPairs()
        {
            var p = Out(Solve("StarPatternI", "C", Square()));
            Assert.Equal(8, p.Count);
            double s = 5 / (Math.Sin(0.25) + Math.Cos(0.25)); // "Angle" 0.25 turns the rays
            Assert.All(p, c => Assert.Equal(s, c.GetLength(), 6));
            At(p[0].PointAtStart, 5, 0); At(p[0].PointAtEnd, 5 - s * Math.Sin(0.25), s * Math.Cos(0.25));
            // p[7] ends where p[0] does: the last ray meets the first, which is how the rays meet
            // in pairs.
            At(p[7].PointAtEnd, 5 - s * Math.Sin(0.25), s * Math.Cos(0.25));
            Assert.Empty(Out(Solve("StarPatternI", "C", Square(), "D", 2.0))); // offset outside 0..1: no rays
            Assert.Equal(8, Out(Solve("StarPatternI", "C", Square(), "S", -1)).Count); // a negative shift takes the nearest crossing
            var c = Solve("StarPatternI", "C", Square(), "A", 2.0); // rays turned outward meet nothing and are left out
            Assert.Empty(Out(c)); Assert.Empty(Session.Messages(c));
        }

        [Fact]
        public void StarPatternII_HexagonStarWithEmptyWrapRows()
        {
            // A regular hexagon of radius 10, with seven points so the last repeats the first.
            var hex = new PolylineCurve(Enumerable.Range(0, 7).Select(k => new Point3d(10 * Math.Cos(k * Math.PI / 3), 10 * Math.Sin(k * Math.PI / 3), 0)));
            var items = Session.Items(Solve("StarPatternII", "C", hex), "P");
            // P holds 20 items, but only the first 12 are rays; items 12 to 19 are nulls for the
            // empty wrap rows.
            Assert.Equal(20, items.Count);
            Assert.All(items.Skip(12), g => Assert.Null(g));
            var p = Out(Solve("StarPatternII", "C", hex));
            Assert.Equal(12, p.Count);
            var a = Pl(p[0]);
            // v runs from the first ray's start, the midpoint of edge 0 at (7.5, 2.5√3), to the
            // vertex (5, 5√3), turned 0.25 rad; the ray's second point lies 0.7 of v along.
            Vector3d v = new Point3d(5, 5 * Math.Sqrt(3), 0) - a[0]; v.Rotate(0.25, Vector3d.ZAxis);
            At(a[0], 7.5, 2.5 * Math.Sqrt(3)); At(a[1], 7.5 + 0.7 * v.X, 2.5 * Math.Sqrt(3) + 0.7 * v.Y);
            Assert.Equal(0, a[2].X, 6); At(Pl(p[5])[2], a[2].X, a[2].Y); // meets edge 2's mirrored ray on the axis
            Assert.All(p, c => Assert.Equal(p[0].GetLength(), c.GetLength(), 6));
            var q = Out(Solve("StarPatternII", "C", Poly(0, 0, 8, 0, 10, 6, 2, 8, 0, 0), "S", 1)); // irregular cell
            for (int i = 0; i < 4; i++) At(q[2 * i].PointAtEnd, q[(2 * i + 3) % 8].PointAtEnd.X, q[(2 * i + 3) % 8].PointAtEnd.Y); // edge i's first ray ends where edge i + 1's second does
            Assert.Equal(12, Out(Solve("StarPatternII", "C", hex, "S", -1)).Count); // as a shift of 0
            var c = Solve("StarPatternII", "C", Square(), "A", 2.0); // rays turned outward meet nothing and are left out
            Assert.Empty(Out(c)); Assert.Empty(Session.Messages(c));
        }

        [Fact]
        public void StarPatternIII_TwoPolylinesPerCorner()
        {
            var p = Out(Solve("StarPatternIII", "B", Square()));
            Assert.Equal(8, p.Count);
            double t = 0.25 * 5 * S2; // 0.25 of the centre-corner distance
            Pts(p[0], 8.75, 0, 5 + t, 5, 8.75, 10);
            Pts(p[1], 10, 5, 5 + t / S2, 5 - t / S2, 5, 0);
        }

        [Fact]
        public void TSP_GreedyLoop_StartWrapsAndTooFewPoints()
        {
            var pts = new object[] { new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 5, 0), new Point3d(0, 5, 0) };
            var s = new Session(); var c = s.Place("TSP"); s.Feed(c, "Pts", pts); s.Solve();
            // Starting at 0, the nearest unvisited point is 3 (5 away, against 10 for point 1),
            // then 2 and 1, and the loop closes back at 0: 5 + 10 + 5 + 10 = 30.
            Assert.Equal(new[] { 0, 3, 2, 1, 0 }, Session.Values<int>(c, "I"));
            Assert.Equal(30, Session.Values<double>(c, "L").Single(), 9);
            Assert.True(Out(c).Single().IsClosed);
            // I = −1 wraps to the last index, 3; from there 0 is nearest, so the order is 3, 0, 1,
            // 2, 3.
            s.Feed(c, "I", -1); s.Solve();
            Assert.Equal(new[] { 3, 0, 1, 2, 3 }, Session.Values<int>(c, "I"));
            // A single point cannot make a loop, so P stays empty.
            Assert.Empty(Session.Items(Solve("TSP", "Pts", new Point3d(1, 1, 0)), "P"));
        }

        /// <summary>
        /// 25 points of a 5 by 5 unit grid, item i at (i mod 5, i div 5), so index 0 is the origin.
        /// </summary>
        static List<Point3d> Grid5() =>
            Enumerable.Range(0, 25).Select(i => new Point3d(i % 5, i / 5, 0)).ToList();

        [Fact]
        public void VenationI_SpanningTreeByIteration_BadRootsDropped()
        {
            // The second run adds a duplicate root and the out-of-range index 99; both must be
            // dropped so the result matches the first run.
            foreach (var roots in new[] { new object[] { 0 }, new object[] { 0, 0, 99 } })
            {
                var s = new Session(); var c = s.Place("Venation I");
                s.Feed(c, "P", Grid5().Cast<object>().ToArray()); s.Feed(c, "SPi", roots); s.Solve();
                var tree = Session.Output(c, "V").VolatileData;
                // V keeps one branch per iteration; 3 + 5 + 7 + 9 = 24 lines, one for each
                // non-root point.
                Assert.Equal(new[] { 3, 5, 7, 9 }, Enumerable.Range(0, 4).Select(i => tree.get_Branch(new GH_Path(i)).Count));
                var ends = Session.Values<Line>(c, "V").Select(l => l.To).ToList();
                // 24 distinct ends, none at the origin root, show each point is reached once and
                // the root never becomes a child.
                Assert.Equal(24, ends.Distinct().Count());
                Assert.DoesNotContain(Point3d.Origin, ends);
            }
        }

        [Fact]
        public void VenationII_GrowsInStepsToAttractor()
        {
            var mesh = new Mesh();
            // One 10 by 10 quad face in the xy plane for the growth to run on.
            foreach (var v in new[] { (0, 0), (10, 0), (10, 10), (0, 10) }) mesh.Vertices.Add(v.Item1, v.Item2, 0);
            mesh.Faces.AddFace(0, 1, 2, 3);
            var l = Session.Values<Line>(Solve("Venation II", "M", mesh, "RP", new Point3d(1, 1, 0), "P", new Point3d(2.1, 1, 0)), "V");
            Assert.Equal(6, l.Count); // the 6th step starts within the cut-off (0.2) and overshoots
            Assert.All(l, x => Assert.Equal(0.2, x.Length, 9));
            // Five 0.2 steps take the node from (1,1) to (2,1), 0.1 short of the attractor; the
            // sixth ends at (2.2,1).
            At(l[0].From, 1, 1); At(l[5].To, 2.2, 1);
            // diagonal growth keeps the coordinate sum of the nodes, yet it still runs on to the attractor
            l = Session.Values<Line>(Solve("Venation II", "M", mesh, "RP", new Point3d(1, 2, 0), "P", new Point3d(2, 1, 0)), "V");
            Assert.Equal(8, l.Count);
            // The root is √2 ≈ 1.414 from the attractor; seven diagonal steps cover 1.4, and the
            // eighth overshoots to 1.6 along (1,−1)/√2.
            At(l[7].To, 1 + 1.6 / S2, 2 - 1.6 / S2);
        }

        // Grey ramp 25*x over a 10x10 grid: brightness gradient (25/255) per unit in x.
        static Mesh Ramp()
        {
            var m = new Mesh();
            // 11 by 11 vertices with row stride 11; the grey value 25·i runs from 0 at x = 0 to
            // 250 at x = 10.
            for (int j = 0; j <= 10; j++) for (int i = 0; i <= 10; i++) { m.Vertices.Add(i, j, 0); m.VertexColors.Add(Color.FromArgb(25 * i, 25 * i, 25 * i)); }
            // Each quad lists its corners counterclockwise: (i,j), (i+1,j), (i+1,j+1), (i,j+1).
            for (int j = 0; j < 10; j++) for (int i = 0; i < 10; i++) m.Faces.AddFace(j * 11 + i, j * 11 + i + 1, j * 11 + i + 12, j * 11 + i + 11);
            return m;
        }

        [Fact]
        public void WavePattern_StepsAlongEqualBrightnessUntilOffMesh()
        {
            var s = new Session(); var c = s.Place("WavePt");
            // Two start points give two branches of Pt, one per point.
            s.Feed(c, "M", Ramp()); s.Feed(c, "P", new Point3d(5, 5, 0), new Point3d(2, 8, 0)); s.Solve();
            var tree = Session.Output(c, "Pt").VolatileData;
            var b0 = tree.get_Branch(new GH_Path(0)).Cast<object>().Select(g => ((Grasshopper.Kernel.Types.GH_Point)g).Value).ToList();
            double step = 5.0 / 51; // (130-120)/255 over 2*0.2
            // Mode 0 walks along x = const, where brightness does not change, stepping in −y: 51
            // steps of 5/51 reach exactly y = 0 from (5,5), and from (2,8) only 81 fit (8 ÷ step ≈
            // 81.6) before the next would leave the mesh.
            Assert.Equal(51, b0.Count); Assert.Equal(81, tree.get_Branch(new GH_Path(1)).Count);
            At(b0[0], 5, 5 - step); At(b0[50], 5, 0);
            s.Feed(c, "Type", 1); s.Feed(c, "C", 2); s.Solve(); // mode 1 climbs the gradient
            // Item 1 lies two steps right of the start, toward +x where the grey values rise.
            At(Session.Values<Point3d>(c, "Pt")[1], 5 + 2 * step, 5);
        }
    }
}
