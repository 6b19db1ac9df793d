/*
 * Runs each curve and Escher-tiling component through Solve, which takes the component's name and
 * then nick name and value pairs for its inputs, and compares the outputs with geometry worked out
 * by hand. Out reads curves from an output, the first one by default, and Area measures closed
 * curves by the shoelace formula, so polygons and cells can be checked by area. The tiling tests
 * share Cells for the count, closure and area of the cells, and the meta tilings build their C1 to
 * Cn set inputs through Meta.
 */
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
    // Curve jobs and M.C. Escher tiling jobs.
    public class CurveEscherTests
    {
        /// <summary>
        /// Values of type Curve from the output with the given nick name, or from the first output
        /// when nick is null.
        /// </summary>
        static List<Curve> Out(GH_Component c, string nick = null) => Session.Values<Curve>(c, nick ?? c.Params.Output[0].NickName);

        /// <summary>
        /// A line in the XY plane, z = 0 at both ends.
        /// </summary>
        static Line Ln(double x0, double y0, double x1, double y1) => new Line(new Point3d(x0, y0, 0), new Point3d(x1, y1, 0));
        /// <summary>
        /// Casts one goo item, such as an entry of a tree branch, to a Curve through CastTo.
        /// </summary>
        static Curve Cv(object goo) { Curve k = null; ((Grasshopper.Kernel.Types.IGH_Goo)goo).CastTo(ref k); return k; }

        // shoelace area of a closed planar curve: its vertices, or 4000 points along its domain
        static double Area(Curve c) => Jobs.Area(c.TryGetPolyline(out Polyline pl) ? pl
            : new Polyline(Enumerable.Range(0, 4001).Select(i => c.PointAt(c.Domain.ParameterAt(i / 4000.0)))));

        // ---------------- curve jobs ----------------

        [Fact]
        public void AddOrnament_MapsOrnamentsToTangentFrameAtParameter()
        {
            // Pr 0.75 on the 0..1 domain of an L polyline: (10,5,0), tangent +Y, side axis -X.
            var c = Solve("AddOrn", "BC", Poly(0, 0, 10, 0, 10, 10), "OCr", new object[] { Poly(0, 0, 0, 1), Poly(1, 0, 1, 2) },
                "Dir", Ln(0, 0, 1, 0), "Pr", 0.75);
            var r = Out(c);
            Assert.Equal(2, r.Count);
            Pts(Pl(r[0]), 10, 5, 9, 5);
            // The ornament's x direction runs along the tangent and its y direction along the side
            // axis: (1,0) goes one unit up the tangent to (10,6), and y from 0 to 2 runs from x 10
            // to x 8.
            Pts(Pl(r[1]), 10, 6, 8, 6);
            // two parameters: each solve maps the same ornaments afresh, transforms don't pile up
            var two = Out(Solve("AddOrn", "BC", Poly(0, 0, 10, 0, 10, 10), "OCr", Poly(0, 0, 0, 1), "Dir", Ln(0, 0, 1, 0), "Pr", new object[] { 0.25, 0.75 }));
            // Parameter 0.25 is 5 along the first leg, at (5,0) with tangent +X, so the side axis
            // is +Y and (0,1) lands at (5,1); the second result equals the first run's
            // (10,5)-(9,5).
            Pts(Pl(two[0]), 5, 0, 5, 1);
            Pts(Pl(two[1]), 10, 5, 9, 5);
        }

        [Fact]
        public void AlignCurve_MovesSeamToGuideStartAndTakesItsWinding()
        {
            // guide: clockwise circle r=10 starting at (0,10,0)
            var guide = new ArcCurve(new Circle(new Plane(Point3d.Origin, Vector3d.YAxis, Vector3d.XAxis), 10));
            var r = Out(Solve("AlignCrv", "C", new ArcCurve(new Circle(Point3d.Origin, 5)), "G", guide));
            Assert.Single(r);
            // The seam moves to (0,5), the point of C nearest the guide's start (0,10), and the
            // quarter-length point (5,0) shows that C now runs clockwise like the guide.
            At(r[0].PointAtStart, 0, 5);
            At(r[0].PointAtNormalizedLength(0.25), 5, 0);
            Assert.Equal(CurveOrientation.Clockwise, r[0].ClosedCurveOrientation(Plane.WorldXY));
            // A length of 10π, that of radius 5, shows C is turned and reseamed but not resized.
            Assert.Equal(10 * Math.PI, r[0].GetLength(), 6);
            // one curve, two guides: each result is aligned to its own guide
            var two = Out(Solve("AlignCrv", "C", Poly(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), "G", new object[] { Poly(0, 0, 0, 10, 10, 10, 0, 0), Poly(10, 10, 20, 10, 20, 20, 10, 10) }));
            // Guide 1 is a clockwise triangle from (0,0), so the counter-clockwise square is
            // reversed and starts there; guide 2 runs counter-clockwise from (10,10), so the
            // square keeps its winding and only its seam moves to (10,10).
            Pts(Pl(two[0]), 0, 0, 0, 10, 10, 10, 10, 0, 0, 0);
            Pts(Pl(two[1]), 10, 10, 0, 10, 0, 0, 10, 0, 10, 10);
        }

        [Fact]
        public void CurveToArcsAndLines_CircleWithinTolerance_LineStaysLine()
        {
            var r = Out(Solve("Curve > Arc/Line", "C", NurbsCurve.CreateFromCircle(new Circle(Point3d.Origin, 5))))[0];
            Assert.True(r.IsClosed);
            Assert.True(r.DuplicateSegments().All(s => s is ArcCurve || s is LineCurve));
            // Precision 1 compares the length to one decimal place, and the 100 samples may stray
            // up to 0.1 from radius 5.
            Assert.Equal(10 * Math.PI, r.GetLength(), 1);
            for (int i = 0; i < 100; i++) Assert.InRange(r.PointAtNormalizedLength(i / 100.0).DistanceTo(Point3d.Origin), 4.9, 5.1);
            // A straight two-point polyline comes back as one piece of length 10 with the same two
            // ends.
            var line = Out(Solve("Curve > Arc/Line", "C", Poly(0, 0, 10, 0)))[0];
            Assert.Equal(10, line.GetLength(), 9);
            Pts(Pl(line), 0, 0, 10, 0);
        }

        [Fact]
        public void CurveToArcsAndLines_AngleAndMinimumLengthShapeThePieces()
        {
            var c = Curve.CreateInterpolatedCurve(new[] { new Point3d(0, 0, 0), new Point3d(5, 3, 0), new Point3d(10, 0, 0), new Point3d(15, -3, 0), new Point3d(20, 0, 0) }, 3);
            Curve[] Segs(params object[] nv) => Out(Solve("Curve > Arc/Line", new object[] { "C", c, "T", 0.5 }.Concat(nv).ToArray()))[0].DuplicateSegments();
            // Every run passes C and T 0.5 first: loose adds nothing, ang adds an angle limit of
            // 0.02, and longer lists a second T of 0.01 and a minimum length of 8 after them.
            var loose = Segs(); var ang = Segs("AT", 0.02); var longer = Segs("T", 0.01, "minL", 8.0);
            Assert.True(ang.Length > loose.Length);
            for (int i = 0; i + 1 < ang.Length; i++) // each end within 0.02 of the curve's direction, so kinks under 0.04
                Assert.InRange(Vector3d.VectorAngle(ang[i].TangentAt(ang[i].Domain.T1), ang[i + 1].TangentAt(ang[i + 1].Domain.T0)), 0, 0.04);
            // Only the pieces before the last are held to the minimum of 8, with 1e-6 allowed for
            // rounding.
            Assert.All(longer.Take(longer.Length - 1), s => Assert.True(s.GetLength() >= 8 - 1e-6));
        }

        [Fact]
        public void DiscontinuityWithThreshold_ClosedSquareGivesSeamAndCorners()
        {
            var c = Solve("Discontinuity+", "C", Poly(0, 0, 10, 0, 10, 10, 0, 10, 0, 0));
            // The closed square gives its seam (0,0) at t = 0 and three corners at t = 1, 2 and 3;
            // its end at t = 4 is the seam again and is not listed twice.
            Pts(new Polyline(Session.Values<Point3d>(c, "P")), 0, 0, 10, 0, 10, 10, 0, 10);
            Assert.Equal(new[] { 0.0, 1, 2, 3 }, Session.Values<double>(c, "t"));
        }

        [Fact]
        public void DiscontinuityWithThreshold_SmallTurnsSkipped_InvalidCurveGivesNothing()
        {
            // the turn at (10,0,0) is atan(0.1) = 5.7 degrees, under the 10 degree threshold
            var c = Solve("Discontinuity+", "C", Poly(0, 0, 10, 0, 20, 1, 20, 10), "T", 10.0);
            // Vertex 2 at (20,1) turns from direction (10,1) to (0,9), about 84 degrees, so it
            // alone passes the threshold; the two open ends give no points.
            Pts(new Polyline(Session.Values<Point3d>(c, "P")), 20, 1);
            Assert.Equal(new[] { 2.0 }, Session.Values<double>(c, "t"));
            // With T 5 the 5.7-degree turn at (10,0) passes as well, giving two points.
            Assert.Equal(2, Session.Values<Point3d>(Solve("Discontinuity+", "C", Poly(0, 0, 10, 0, 20, 1, 20, 10), "T", 5.0), "P").Count);
            // A polyline of a single point is not a valid curve, so P gets no items.
            Assert.Empty(Session.Items(Solve("Discontinuity+", "C", Poly(1, 1)), "P"));
        }

        [Fact]
        public void DivideCurveVariable_CircleWithinSag_MaxEdgeCountCapsTheSegments()
        {
            var p = Session.Values<Point3d>(Solve("DivideVar", "C", new ArcCurve(new Circle(Point3d.Origin, 10)), "T", 0.1, "ME", 1000.0), "P");
            Assert.InRange(p.Count, 24, 200); // sag 0.1 on r=10 needs at least 23 segments
            // The first and last points are both the seam (10,0), so n segments give n + 1 points:
            // 23 segments give at least 24.
            At(p[0], 10, 0); At(p[p.Count - 1], 10, 0);
            Assert.All(p, q => Assert.Equal(10, q.DistanceTo(Point3d.Origin), 9));
            // A chord spanning angle θ has its midpoint r·cos(θ/2) from the centre, so 10 minus
            // that distance is the chord's sag, which must stay within T 0.1.
            for (int i = 0; i + 1 < p.Count; i++) Assert.True(10 - ((p[i] + p[i + 1]) / 2).DistanceTo(Point3d.Origin) <= 0.1);
            // ME = 20 caps the count: a sag of 0.01 would take 28 segments, ME gives 20 at most
            var q2 = Session.Values<Point3d>(Solve("DivideVar", "C", new ArcCurve(new Circle(Point3d.Origin, 10)), "T", 0.01, "ME", 20.0), "P");
            // Two to 21 points allows for the seam being listed at both ends.
            Assert.InRange(q2.Count, 2, 21);
        }

        [Fact]
        public void DualGraph_FourSquaresGiveCentreSquare()
        {
            var sq = new object[] { Poly(0, 0, 1, 0, 1, 1, 0, 1, 0, 0), Poly(1, 0, 2, 0, 2, 1, 1, 1, 1, 0), Poly(1, 1, 2, 1, 2, 2, 1, 2, 1, 1), Poly(0, 1, 1, 1, 1, 2, 0, 2, 0, 1) };
            // The four unit squares meet at (1,1); joining their centres around that point gives
            // one closed square of side 1.
            var r = Out(Solve("Dual", "P", sq));
            Assert.Single(r);
            var p = Pl(r[0]);
            Assert.True(p.IsClosed);
            Assert.Equal(1, Area(r[0]), 9);
            // Skip(1) drops the repeated closing vertex so each centre appears once, and sorting
            // the strings makes the check independent of start point and winding.
            Assert.Equal(new[] { "0.5,0.5", "0.5,1.5", "1.5,0.5", "1.5,1.5" }, p.Skip(1).Select(q => $"{q.X},{q.Y}").OrderBy(x => x));
            // a curve that is not a polyline is left out
            Assert.Equal(1, Area(Out(Solve("Dual", "P", sq.Append(new Circle(new Point3d(5, 5, 0), 1).ToNurbsCurve()).ToArray())).Single()), 9);
        }

        [Fact]
        public void ExtendOnSurface_LineRunsToSurfaceEdges()
        {
            var srf = NurbsSurface.CreateFromCorners(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0));
            // A flat 10 by 10 surface on XY; the segment from (3,5) to (7,5) must run out both
            // ways to its edges at x = 0 and x = 10.
            var r = Out(Solve("Extend Cr", "C", Poly(3, 5, 7, 5), "S", srf))[0];
            At(r.PointAtStart, 0, 5); At(r.PointAtEnd, 10, 5);
            Assert.Equal(10, r.GetLength(), 6);
        }

        [Fact]
        public void FontSelector_ListsInstalledFamilies_BadIndexThrows()
        {
            var names = new System.Drawing.Text.InstalledFontCollection().Families.Select(f => f.Name).ToList();
            // Fi is the last valid index, Count − 1, so iF should be the last family name in
            // InstalledFontCollection order.
            var c = Solve("fonts", "Fi", names.Count - 1);
            Assert.Equal(names, Session.Values<string>(c, "F"));
            // Guarded because names[Count − 1] does not exist when no fonts are installed.
            if (names.Count > 0) Assert.Equal(names[names.Count - 1], Session.Values<string>(c, "iF").Single());
            // One past the end: iF stays empty and the messages must hold an error that mentions
            // the range.
            var bad = Solve("fonts", "Fi", names.Count);
            Assert.Empty(Session.Items(bad, "iF"));
            Assert.Contains(Session.Messages(bad), m => m.StartsWith("Error") && m.Contains("out of range"));
        }

        [Fact]
        public void JoinCurvesPlus_GapWithinTolerance_Joins()
        {
            // The gap from (10,0) to (10.05,0) is 0.05, within T 0.1, so the lines join into one
            // from (0,0) to (20,0).
            var r = Out(Solve("Join Curves +", "C", new object[] { Poly(0, 0, 10, 0), Poly(10.05, 0, 20, 0) }, "T", 0.1));
            Assert.Single(r);
            At(r[0].PointAtStart, 0, 0); At(r[0].PointAtEnd, 20, 0);
            // the gap is bridged: the second curve keeps its first vertex
            Pts(Pl(Out(Solve("Join Curves +", "C", new object[] { Poly(0, 0, 10, 0), Poly(10.05, 0, 10.05, 10) }, "T", 0.1))[0]), 0, 0, 10, 0, 10.05, 0, 10.05, 10);
        }

        [Fact]
        public void JoinCurvesPlus_ToleranceAndPreserveDirectionRules()
        {
            // The same 0.05 gap is more than T 0.01, so both curves stay apart.
            Assert.Equal(2, Out(Solve("Join Curves +", "C", new object[] { Poly(0, 0, 10, 0), Poly(10.05, 0, 20, 0) }, "T", 0.01)).Count);
            // the second line runs backwards: joined by flipping it, unless the directions are preserved
            Assert.Single(Out(Solve("Join Curves +", "C", new object[] { Poly(0, 0, 10, 0), Poly(20, 0, 10, 0) }, "P", false)));
            Assert.Equal(2, Out(Solve("Join Curves +", "C", new object[] { Poly(0, 0, 10, 0), Poly(20, 0, 10, 0) }, "P", true)).Count);
        }

        [Fact]
        public void LoopTrancate_ThreeSpokesGiveVertexTriangleAndTrimmedLoops()
        {
            var r = Out(Solve("Trancate", "C", new object[] { Poly(0, 0, 10, 0), Poly(0, 0, 0, 10), Poly(0, 0, -10, 0) }));
            // Four curves: the vertex polygon first, then one loop per spoke in input order; r[2],
            // the loop of the Y spoke, is not checked.
            Assert.Equal(4, r.Count);
            // Each spoke is cut a quarter of its length from the shared end, so the polygon joins
            // (2.5,0), (−2.5,0) and (0,2.5): base 5 and height 2.5 give area 6.25.
            Pts(Pl(r[0]), 2.5, 0, -2.5, 0, 0, 2.5, 2.5, 0);
            Assert.Equal(6.25, Area(r[0]), 9);
            // A spoke's loop runs from its inner cut at 2.5 out to 7.5, a quarter from its far
            // end, and back.
            Pts(Pl(r[1]), 2.5, 0, 7.5, 0, 2.5, 0);
            Pts(Pl(r[3]), -2.5, 0, -7.5, 0, -2.5, 0);
            // a curve that is not a polyline is left out
            Assert.Equal(4, Out(Solve("Trancate", "C", new object[] { Poly(0, 0, 10, 0), Poly(0, 0, 0, 10), Poly(0, 0, -10, 0), new Circle(new Point3d(50, 0, 0), 1).ToNurbsCurve() })).Count);
            // five spokes off the XY plane: the vertex polygon goes round them in order, without crossing itself
            var up = Out(Solve("Trancate", "C", new object[] { Poly(0, 0, 10, 0), new Polyline(new[] { Point3d.Origin, new Point3d(0, 0, 10) }).ToPolylineCurve(), Poly(0, 0, -10, 0),
                new Polyline(new[] { Point3d.Origin, new Point3d(0, 0, -10) }).ToPolylineCurve(), new Polyline(new[] { Point3d.Origin, new Point3d(7, 1, 7) }).ToPolylineCurve() }));
            // The quarter cut on the slanted spoke is (1.75,0.25,1.75); the polygon passes it
            // between the +X and +Z cuts, each √(0.75² + 0.25² + 1.75²) away, and its other three
            // edges, between the axis cuts, are 2.5√2 each.
            Assert.Equal(3 * 2.5 * Math.Sqrt(2) + 2 * Math.Sqrt(0.75 * 0.75 + 0.25 * 0.25 + 1.75 * 1.75), up[0].GetLength(), 9);
        }

        [Fact]
        public void LoopTrancate_ClampsDistanceAndIterationZeroPassesInputs()
        {
            // D above 1 is taken as 1: the loop of a segment collapses to its midpoint
            var r = Out(Solve("Trancate", "C", new object[] { Poly(0, 0, 10, 0), Poly(0, 0, 0, 10), Poly(0, 0, -10, 0) }, "D", 3.0));
            // D clamped to 1 puts every cut at its spoke's midpoint: the triangle's corners sit 5
            // from the origin and each loop shrinks to three copies of the midpoint.
            Pts(Pl(r[0]), 5, 0, -5, 0, 0, 5, 5, 0);
            Pts(Pl(r[1]), 5, 0, 5, 0, 5, 0);
            var same = Out(Solve("Trancate", "C", new object[] { Poly(0, 0, 10, 0), Poly(0, 0, 0, 10) }, "I", 0));
            Assert.Equal(2, same.Count);
            // With I = 0 the second input comes back with its two vertices as given.
            Pts(Pl(same[1]), 0, 0, 0, 10);
        }

        [Fact]
        public void MapToLine_ScalesAndTurnsCurveOntoTarget()
        {
            var r = Out(Solve("MapToLn", "C", Poly(0, 0, 2, 0, 2, 1), "SL", Ln(0, 0, 2, 0), "T", Ln(0, 0, 0, 5)));
            // SL of length 2 is mapped onto T of length 5, a scale of 2.5 and a quarter turn about
            // the origin: (2,0) goes to (0,5) and (2,1) to (−2.5,5).
            Pts(Pl(r.Single()), 0, 0, 0, 5, -2.5, 5);
            // two targets: each is mapped from the untouched curve
            var two = Out(Solve("MapToLn", "C", Poly(0, 0, 2, 0, 2, 1), "SL", Ln(0, 0, 2, 0), "T", new object[] { Ln(0, 0, 0, 5), Ln(0, 0, 4, 0) }));
            // Target (0,0)-(4,0) keeps the direction and only doubles the size, so (2,1) lands at
            // (4,2).
            Pts(Pl(two[1]), 0, 0, 4, 0, 4, 2);
        }

        [Fact]
        public void MirroredSubdivideQuad_FourQuadsOddOnesReversedWhenMirrored()
        {
            var sq = Poly(0, 0, 10, 0, 10, 10, 0, 10, 0, 0);
            var plain = Out(Solve("QuadSubM", "B", sq, "M", false));
            Assert.Equal(4, plain.Count);
            // The 10 by 10 square splits into four 5 by 5 quads of area 25.
            Assert.All(plain, k => Assert.Equal(25, Area(k), 9));
            Pts(Pl(plain[0]), 0, 5, 0, 0, 5, 0, 5, 5, 0, 5);
            Pts(Pl(plain[1]), 5, 0, 10, 0, 10, 5, 5, 5, 5, 0);
            var mirrored = Out(Solve("QuadSubM", "B", sq, "M", true));
            // Quad 0 is the same either way; mirrored quad 1 keeps its start (5,0) but runs the
            // other way round, through (5,5) before (10,0).
            Pts(Pl(mirrored[0]), 0, 5, 0, 0, 5, 0, 5, 5, 0, 5);
            Pts(Pl(mirrored[1]), 5, 0, 5, 5, 10, 5, 10, 0, 5, 0);
        }

        [Fact]
        public void RandomSeam_SeamsMovedToSeededGrevillePoints()
        {
            // new Random(5): Next(4) = 1 (square corner 1), then Next(8) = 2 (circle Greville point at 90 degrees)
            var r = Out(Solve("Random Seam", "C", new object[] { Poly(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), NurbsCurve.CreateFromCircle(new Circle(Point3d.Origin, 5)) }, "S", 5));
            // The square keeps its vertex order, rotated to start and end at corner 1, (10,0).
            Pts(Pl(r[0]), 10, 0, 10, 10, 0, 10, 0, 0, 10, 0);
            At(r[1].PointAtStart, 0, 5);
            Assert.True(r[1].IsClosed);
            // Closed with length 10π: moving the seam leaves the circle's shape as it was.
            Assert.Equal(10 * Math.PI, r[1].GetLength(), 6);
        }

        [Fact]
        public void NetworkTopology_SharedEndsAreOneNode_ReversedLineIsDropped()
        {
            var c = Solve("Network Topology", "L", new object[] { Ln(0, 0, 10, 0), Ln(10, 0, 10, 10), Ln(10, 10, 0, 0), Ln(10, 0, 0, 0) });
            Pts(new Polyline(Session.Values<Point3d>(c, "N")), 0, 0, 10, 0, 10, 10);
            // The fourth line is the first one reversed, so only three edges remain.
            Assert.Equal(3, Session.Values<Line>(c, "E").Count);
            // Writes a tree output as path:items for each branch, joined by spaces, so a whole
            // tree can be compared as one string.
            string Tree(string nick)
            {
                var t = Session.Output(c, nick).VolatileData;
                return string.Join(" ", t.Paths.Select(p => p + ":" + string.Join(",", t.get_Branch(p).Cast<object>())));
            }
            // Nodes are (0,0), (10,0) and (10,10) in that order, and edges join nodes 0-1, 1-2 and
            // 2-0; PP gives each node's neighbours, PL its edges, LP each edge's end nodes and LL
            // the edges meeting it, such as edge 0 meeting edge 2 at node 0 and edge 1 at node 1.
            Assert.Equal("{0}:1,2 {1}:0,2 {2}:1,0", Tree("PP"));
            Assert.Equal("{0}:0,2 {1}:0,1 {2}:1,2", Tree("PL"));
            Assert.Equal("{0}:0,1 {1}:1,2 {2}:2,0", Tree("LP"));
            Assert.Equal("{0}:2,1 {1}:0,2 {2}:1,0", Tree("LL"));
        }

        [Fact]
        public void RemoveDuplicateCurvesPlus_ReversedAndNearCopiesAreDuplicates()
        {
            var c = Solve("RmDupCrv+", "C", new object[] { Poly(0, 0, 10, 0), Poly(10, 0, 0, 0), Poly(0, 0, 10, 0.005), Poly(0, 5, 10, 5) }, "T", 0.01);
            // Curve 1 is curve 0 reversed and curve 2 ends 0.005 off, within T 0.01, so both are
            // copies of curve 0; curve 3 lies 5 away and stays unique.
            Assert.Equal(new[] { 0, 3 }, Session.Values<int>(c, "UI"));
            Assert.Equal(new[] { 1, 2 }, Session.Values<int>(c, "DI"));
            // closed copies of opposite orientation: both end pairings hold, the reversed samples match
            Assert.Equal(new[] { 1 }, Session.Values<int>(Solve("RmDupCrv+", "C", new object[] { Poly(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), Poly(0, 0, 0, 10, 10, 10, 10, 0, 0, 0) }), "DI"));
        }

        [Fact]
        public void RemoveShortSegments_DropsSegmentBelowTolerance()
        {
            var r = Out(Solve("RmvShortSgmnt", "C", Poly(0, 0, 10, 0, 10.005, 0, 10.005, 10), "T", 0.01)).Single();
            // The 0.005 segment goes by losing its end vertex (10.005,0): the curve runs from
            // (10,0) straight to (10.005,10), which gives the slightly slanted last length.
            Pts(Pl(r), 0, 0, 10, 0, 10.005, 10);
            Assert.Equal(10 + Math.Sqrt(100 + 0.005 * 0.005), r.GetLength(), 9);
        }

        [Fact]
        public void SeparateDifferentCurves_SquaresAndTriangleInTwoBranches()
        {
            double h = Math.Sqrt(2);
            var c = Solve("SepCrvs", "P", new object[] { Poly(0, 0, 2, 0, 2, 2, 0, 2, 0, 0), Poly(5, 0, 7, 0, 7, 2, 5, 2, 5, 0),
                Poly(10, 0, 10 + h, h, 10, 2 * h, 10 - h, h, 10, 0), Poly(0, 5, 3, 5, 1.5, 5 + 1.5 * Math.Sqrt(3), 0, 5) });
            var tree = Session.Output(c, "SP").VolatileData;
            // The diamond has sides of length 2 like the two squares, only turned 45 degrees, so
            // the three quads share a branch with 5 vertices each, closing one included, and the
            // side-3 triangle with 4 vertices gets its own; each string is branch count:vertex
            // count of the branch's first curve.
            Assert.Equal(new[] { "1:4", "3:5" }, tree.Paths.Select(p => $"{tree.get_Branch(p).Count}:{Pl(Cv(tree.get_Branch(p)[0])).Count}").OrderBy(x => x));
        }

        // ---------------- Escher tilings ----------------

        // the try's bump: a planar arc of chord 3, or its polyline
        static readonly Arc Bump = new Arc(new Point3d(0, 0, 0), new Point3d(1.5, 0.4, 0), new Point3d(3, 0, 0));

        /// <summary>
        /// Checks the number of cells and that each is closed with the given area, compared to
        /// digits decimal places after the cast to int.
        /// </summary>
        static void Cells(List<Curve> r, int count, double area, double digits = 4)
        {
            Assert.Equal(count, r.Count);
            Assert.All(r, k => { Assert.True(k.IsClosed); Assert.Equal(area, Area(k), (int)digits); });
        }

        /// <summary>
        /// Area 1 is that of the plain unit cell: the bumps on opposite edges add and take away the
        /// same amount.
        /// </summary>
        [Fact]
        public void EscherQuadA_TwoByTwoCellsOfUnitArea() =>
            Cells(Out(Solve("EscherQuadA", "Ex", 2, "Ey", 2, "C", new ArcCurve(Bump))), 4, 1);

        [Fact]
        public void EscherHexA_TwoByTwoGivesNineHexagonCells()
        {
            var r = Out(Solve("EscherHexA", "Ex", 2, "Ey", 2, "C", new ArcCurve(Bump)));
            // 1.5√3, that is (3√3/2)·1², is the area of a regular hexagon of side 1; a 2 by 2
            // request gives nine cells.
            Cells(r, 9, 1.5 * Math.Sqrt(3));
            At(r[0].PointAtStart, 0, 0);
        }

        [Fact]
        public void EscherHexB_DefaultsGiveTenHexagonCells() =>
            Cells(Out(Solve("EscherHexB", "C", new object[] { Poly(0, 0, 1.5, 0.4, 3, 0), Poly(0, 0, 1, -0.3, 2, 0) })), 10, 1.5 * Math.Sqrt(3), 9);

        /// <summary>
        /// √3/4 is the area of an equilateral triangle of side 1.
        /// </summary>
        [Fact]
        public void EscherTriA_TwoByTwoGivesTenTriangleCells() =>
            Cells(Out(Solve("EscherTriA", "Ex", 2, "Ey", 2, "C", Poly(0, 0, 0.5, 0.15, 1, 0))), 10, Math.Sqrt(3) / 4, 9);

        [Fact]
        public void Escher_WrongCurveCountIsOnlyNoted()
        {
            var bumps = new object[] { Poly(0, 0, 1.5, 0.4, 3, 0), Poly(0, 0, 1, -0.3, 2, 0), Poly(0, 0, 1, 0.2, 2, 0), Poly(0, 0, 1, 0.1, 2, 0) };
            // Three curves are one too many for EscherQuadA and four for EscherTriA; each gives a
            // Remark or Blank message, not an error, and the cells are still made.
            var q = Solve("EscherQuadA", "Ex", 1, "Ey", 1, "C", bumps.Take(3).ToArray());
            Assert.Equal(new[] { "Remark: Number of Curves must be 1 or 2 Custom Curves " }, Session.Messages(q));
            Cells(Out(q), 1, 1, 9);
            var t = Solve("EscherTriA", "Ex", 1, "Ey", 1, "C", bumps);
            Assert.Equal(new[] { "Blank: Number of Curves must be 1,2 or 3 Custom Curves " }, Session.Messages(t));
            Cells(Out(t), 3, Math.Sqrt(3) / 4, 9);
        }

        [Fact]
        public void EscherQuadA_TurnedPlaneKeepsEveryCell()
        {
            // opposite edges of a turned cell differ in length by rounding only (once compared with ==, which dropped cells)
            var pl = new Plane(new Point3d(1, 2, 3), new Vector3d(0.6, 0.8, 0), new Vector3d(-0.8, 0.6, 0));
            var r = Out(Solve("EscherQuadA", "P", pl, "Ex", 3, "Ey", 3, "S", 0.3, "C", Poly(0, 0, 1.5, 0.4, 3, 0)));
            // S 0.3 gives cells of side 0.3, so each of the 3 by 3 cells has area 0.09.
            Cells(r, 9, 0.09, 9);
            // The first cell starts at the plane's origin (1,2,3); z 3 is taken off before x and y
            // are checked.
            At(r[0].PointAtStart - new Vector3d(0, 0, 3), 1, 2);
        }

        // the meta tilings' zig-zag edge: 0.3606 + 0.5657 + 0.3606 long on a chord of 1
        static readonly PolylineCurve Zig = Poly(0, 0, 0.3, 0.2, 0.7, -0.2, 1, 0);
        /// <summary>
        /// 2·√(0.3² + 0.2²) for the two outer pieces plus √(0.4² + 0.4²) for the middle one.
        /// </summary>
        static readonly double ZigLen = 2 * Math.Sqrt(0.13) + Math.Sqrt(0.32);

        /// <summary>
        /// Each set gets its own copy of Zig, so no solve works on the shared static curve.
        /// </summary>
        static List<Curve> Meta(string name, int sets, params object[] more) => Meta(name, sets, () => Zig.DuplicateCurve(), more);

        // each set Ci gets set(): one curve, or an object[] of curves
        static List<Curve> Meta(string name, int sets, Func<object> set, params object[] more)
        {
            var nv = new List<object>();
            // Inputs are named C1 to Csets and set() is called once for each, so every set gets
            // fresh curves; the pairs in more come after them.
            for (int i = 1; i <= sets; i++) { nv.Add("C" + i); nv.Add(set()); }
            return Out(Solve(name, nv.Concat(more).ToArray()));
        }

        [Fact]
        public void MetaEscherHexA_DefaultsGiveTwentyTwoZigZagHexagons()
        {
            var r = Meta("MetaEscherHexA", 3);
            Cells(r, 22, 1.5 * Math.Sqrt(3));
            // Every edge is one whole zig-zag, so a cell's outline is six of them long.
            Assert.All(r, k => Assert.Equal(6 * ZigLen, k.GetLength(), 4));
        }

        [Fact]
        public void MetaEscherHexA_SecondCurveIsBlendedByDistanceToMetaPoint()
        {
            // C1 = [zig-zag, half as deep]: set 1's edges (0 and 1 of each cell) blend between them by distance from the meta point
            var c = Solve("MetaEscherHexA", "C1", new object[] { Zig.DuplicateCurve(), Poly(0, 0, 0.3, 0.1, 0.7, -0.1, 1, 0) }, "C2", Zig.DuplicateCurve(), "C3", Zig.DuplicateCurve());
            var r = Out(c);
            Cells(r, 22, 1.5 * Math.Sqrt(3));
            // Length of the half-depth zig-zag: 2·√(0.3² + 0.1²) + √(0.4² + 0.2²).
            double half = 2 * Math.Sqrt(0.1) + Math.Sqrt(0.2);
            var len = r.Select(k => k.GetLength()).ToList();
            // Only edges 0 and 1 of a cell take set 1's blend, so a cell lies between four full
            // edges plus two half-depth ones and six full ones.
            Assert.All(len, l => Assert.InRange(l, 4 * ZigLen + 2 * half - 1e-6, 6 * ZigLen + 1e-6));
            // More than ten distinct lengths shows the blend changes from cell to cell instead of
            // picking one curve.
            Assert.True(len.Distinct().Count() > 10);
            // set 3's frame comes from its longest curve, as sets 1 and 2's do: a shorter curve bent the other way doesn't flip its edges
            object Arch() => Poly(0, 0, 0.5, 0.3, 1, 0);
            var one = Out(Solve("MetaEscherHexA", "C1", Arch(), "C2", Arch(), "C3", new object[] { Poly(0, 0, 0.5, -0.05, 1, 0), Arch() }, "Ex", 1, "Ey", 1)).Single();
            // With the same arch on every edge, the six edges are each 4/24 of the outline, so
            // 19/24 is three quarters along edge 4.
            Assert.InRange(one.PointAtNormalizedLength(19 / 24.0).X, -0.45, -0.4);
        }

        [Fact]
        public void MetaEscherHexB_DefaultsGiveTwelveHexagons() =>
            Cells(Meta("MetaEscherHexB", 3), 12, 1.5 * Math.Sqrt(3));

        [Fact]
        public void MetaEscherQuad_TwoByTwoUnitCells()
        {
            var r = Meta("MetaEscherQuad", 2, "Ex", 2, "Ey", 2);
            // Two sets, 2 by 2 cells of area 1, each outlined by four zig-zags.
            Cells(r, 4, 1);
            Assert.All(r, k => Assert.Equal(4 * ZigLen, k.GetLength(), 4));
            // Cell 3, the last of the 2 by 2, starts at (1,1).
            At(r[3].PointAtStart, 1, 1);
            // one cell, the meta point at its centre: every edge is as far, and takes the first curve
            var one = Out(Solve("MetaEscherQuad", "C1", Zig.DuplicateCurve(), "C2", Zig.DuplicateCurve(), "MP", new Point3d(0.5, 0.5, 0), "Ex", 1, "Ey", 1)).Single();
            Assert.Equal(4 * ZigLen, one.GetLength(), 4);
        }

        [Fact]
        public void MetaEscherQuad_KinkFreeCurveIsRebuiltAsOnePiece()
        {
            // a smooth curve has no kinks to split at: it is taken whole, divided and interpolated again
            var smooth = Curve.CreateInterpolatedCurve(new[] { new Point3d(0, 0, 0), new Point3d(0.3, 0.15, 0), new Point3d(0.7, -0.1, 0), new Point3d(1, 0, 0) }, 3);
            var r = Out(Solve("MetaEscherQuad", "C1", smooth.DuplicateCurve(), "C2", smooth.DuplicateCurve(), "Ex", 2, "Ey", 2));
            // Compared to three decimal places, as the rebuilt edges only approximate the smooth
            // curve.
            Cells(r, 4, 1, 3);
            Assert.All(r, k => Assert.InRange(k.GetLength() / (4 * smooth.GetLength()), 0.995, 1.01)); // re-interpolated through 7 points an edge
        }

        [Fact]
        public void MetaEscherTri_TwoByTwoGivesTenTriangles()
        {
            var r = Meta("MetaEscherTri", 3, "Ex", 2, "Ey", 2);
            Cells(r, 10, Math.Sqrt(3) / 4);
            Assert.All(r, k => Assert.Equal(3 * ZigLen, k.GetLength(), 4));
            // two curves a set, meta point on the row's axis x = 2: the lengths read the same from both ends
            // (a set's first and last curve were once scaled in place, changing every later blend)
            object[] Two() => new object[] { Poly(0, 0, 0.3, 0.02, 0.7, -0.02, 1, 0), Poly(0, 0, 0.3, 0.4, 0.7, -0.4, 1, 0) };
            var len = Out(Solve("MetaEscherTri", "C1", Two(), "C2", Two(), "C3", Two(), "MP", new Point3d(2, 0.1, 0), "Ex", 3, "Ey", 1)).Select(k => k.GetLength()).ToList();
            Assert.Equal(7, len.Count);
            // Cell i and cell 6 − i lie mirror-wise about x = 2, the meta point's x, so equal
            // distances must give equal blended lengths.
            for (int i = 0; i < 7; i++) Assert.Equal(len[i], len[6 - i], 6);
        }

        // seven curves a set: every pivot position from 0 to 1 is there (adding up 1/6 once lost the last)
        [Theory]
        [InlineData("MetaEscherHexA", 3, 9, 2.598076)]
        [InlineData("MetaEscherHexB", 3, 4, 2.598076)]
        [InlineData("MetaEscherQuad", 2, 4, 1)]
        [InlineData("MetaEscherTri", 3, 10, 0.433013)]
        public void MetaEscher_SevenCurvesASet(string name, int sets, int count, double area) =>
            Cells(Meta(name, sets, () => Enumerable.Range(1, 7).Select(a => (object)Poly(0, 0, 0.3, a / 100.0, 0.7, -a / 100.0, 1, 0)).ToArray(), "Ex", 2, "Ey", 2), count, area, 3);
    }
}
