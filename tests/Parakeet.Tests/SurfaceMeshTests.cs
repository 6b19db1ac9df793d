/*
 * Tests surface, primitive and mesh components. Inputs are built from the text forms GhRun reads
 * on its command line through ValueReader (planar squares, boxes, circles and mesh shorthands),
 * then solved by component name with nickname–value pairs. Out reads an output by its index, so a
 * test can ignore output nicknames. Counts and Branch read data-tree branches for the topology
 * components, and Corners gives a surface's four domain corners so the direction of u and v can be
 * checked. Expected values are worked from 10-unit squares and boxes, so most areas and volumes
 * are whole numbers.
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
    // Surface, Primitive and Mesh jobs.
    public class SurfaceMeshTests
    {
        // Values written as on GhRun's command line.
        static object V(string type, string text) => ValueReader.Read(type, text);
        /// <summary>
        /// A flat rectangle at z = 0 from its four corners in the command-line Brep form;
        /// Sq(0,0,10,10) has area 100.
        /// </summary>
        static Brep Sq(double x0, double y0, double x1, double y1) => (Brep)V("Brep", $"{x0},{y0},0;{x1},{y0},0;{x1},{y1},0;{x0},{y1},0");
        /// <summary>
        /// An axis-aligned box from (x0,0,0) to (x1,s,s); BoxB(0,10) is a 10-unit cube with volume
        /// 1000 and area 600.
        /// </summary>
        static Brep BoxB(double x0, double x1, double s = 10) => (Brep)V("Brep", $"box:{x0},0,0;{x1},{s},{s}");
        /// <summary>
        /// Looks up output i's nickname first, since Session reads outputs by nickname.
        /// </summary>
        static List<T> Out<T>(GH_Component c, int i = 0) => Session.Values<T>(c, c.Params.Output[i].NickName);
        static double Area(Brep b) => AreaMassProperties.Compute(b).Area;
        static double Area(Mesh m) => AreaMassProperties.Compute(m).Area;
        /// <summary>
        /// Item count of every branch in the tree's path order; topology tests compare it with a
        /// repeated count such as 8 branches of 3.
        /// </summary>
        static int[] Counts(GH_Component c, string nick)
        {
            var t = Session.Output(c, nick).VolatileData;
            return t.Paths.Select(p => t.get_Branch(p).Count).ToArray();
        }
        /// <summary>
        /// Integer items of branch {i}; the cast to GH_Integer means it only suits integer outputs.
        /// </summary>
        static List<int> Branch(GH_Component c, string nick, int i) =>
            Session.Output(c, nick).VolatileData.get_Branch(new Grasshopper.Kernel.Data.GH_Path(i)).Cast<Grasshopper.Kernel.Types.GH_Integer>().Select(g => g.Value).ToList();
        /// <summary>
        /// Corners in the order (u0,v0), (u1,v0), (u1,v1), (u0,v1), so a reversed or transposed
        /// surface shows up as corners moved within this list.
        /// </summary>
        static Point3d[] Corners(Surface s)
        {
            Interval u = s.Domain(0), v = s.Domain(1);
            return new[] { s.PointAt(u.T0, v.T0), s.PointAt(u.T1, v.T0), s.PointAt(u.T1, v.T1), s.PointAt(u.T0, v.T1) };
        }

        // ---- Surface ----

        [Fact]
        public void BooleanSplit_PlainBooleansGiveSolidsOfAThenB()
        {
            // Solid booleans are plain in the stand-in: differences are copies of the first set, the intersection empty.
            var c = Solve("BooleanSplit", "A", new object[] { BoxB(0, 10), Sq(0, 0, 1, 1), BoxB(20, 30) }, "B", BoxB(5, 15));
            var r = Out<Brep>(c);
            Assert.Equal(3, r.Count);   // the open square is dropped
            // The results come as A's solids first, from x = 0 and x = 20, then B's box from x =
            // 5; each has volume 1000.
            Assert.Equal(new[] { 0.0, 20, 5 }, r.Select(b => b.GetBoundingBox(true).Min.X));
            Assert.All(r, b => Assert.Equal(1000, b.GetVolume(), 6));
        }

        [Fact]
        public void BrepRemoveHoles_SquareWithCircularHoleFilled()
        {
            // A 10 by 10 planar face with a radius-2 circular hole: area 100 − 4π ≈ 87.43.
            var holed = (Brep)V("Brep", "planar:0,0,0;10,0,0;10,10,0;0,10,0;0,0,0|circle:5,5,0,2");
            Assert.Equal(100 - Math.PI * 4, Area(holed), 2);
            var r = Out<Brep>(Solve("Brep Remove Holes", "B", holed, "T", 0.01)).Single();
            // The filled face keeps only its four outer edges, the hole's edge gone, and its area
            // returns to 100.
            Assert.Equal(1, r.Faces.Count);
            Assert.Equal(4, r.Edges.Count);
            Assert.Equal(100, Area(r), 9);
        }

        [Fact]
        public void BrepTopology_UnitBox()
        {
            // A unit cube: 8 vertices, 12 edges each 1 long, 6 faces.
            var c = Solve("Brep Topology", "B", BoxB(0, 1, 1));
            Assert.Equal(8, Out<Point3d>(c).Count);
            Assert.All(Out<Line>(c, 1), l => Assert.Equal(1, l.Length, 9));
            Assert.Equal(12, Out<Line>(c, 1).Count);
            Assert.Equal(6, Out<Brep>(c, 2).Count);
            // Each tuple is an output nickname, its number of branches and the items in every
            // branch; e.g. PP has 8 branches of 3, the neighbours of each cube vertex, and LL 12
            // branches of 4, the two other edges at each end of an edge.
            Assert.All(new[] { ("PP", 8, 3), ("PL", 8, 3), ("LP", 12, 2), ("LL", 12, 4), ("LF", 12, 2), ("FL", 6, 4), ("FF", 6, 4),
                ("PF", 8, 6), ("FP", 6, 8) },   // PF/FP: every box vertex projects onto a corner of every face's surface
                x => Assert.Equal(Enumerable.Repeat(x.Item3, x.Item2), Counts(c, x.Item1)));
            // edge 0 runs from vertex 0 to vertex 1; the faces on it list it
            Assert.Equal(new[] { 0, 1 }, Branch(c, "LP", 0));
            // Every face listed for edge 0 in LF has edge 0 among its own edges in FL, so the two
            // listings agree.
            Assert.All(Branch(c, "LF", 0), f => Assert.Contains(0, Branch(c, "FL", f)));
        }

        [Fact]
        public void BrepJoinPlus_TouchingSquaresJoinOthersStay()
        {
            // The first and third squares share the edge x = 10 and join; the second, 10 units
            // off, stays alone.
            var r = Out<Brep>(Solve("Brep join plus", "B", new object[] { Sq(0, 0, 10, 10), Sq(30, 0, 40, 10), Sq(10, 0, 20, 10) }, "T", 0.01));
            Assert.Equal(2, r.Count);
            // The joined brep comes first with 2 faces, then the lone square with 1.
            Assert.Equal(new[] { 2, 1 }, r.Select(b => b.Faces.Count));
            Assert.Equal(7, r[0].Edges.Count);   // the shared edge counted once
            Assert.Equal(200, Area(r[0]), 9);
        }

        [Fact]
        public void CreateSolid_SixSquaresMakeTheCube_OneSquareNothing()
        {
            Brep F(string s) => (Brep)V("Brep", s);
            // The six faces of the cube from (0,0,0) to (10,10,10): bottom, top, front, back,
            // left, right.
            var sides = new object[] { F("0,0,0;10,0,0;10,10,0;0,10,0"), F("0,0,10;10,0,10;10,10,10;0,10,10"), F("0,0,0;10,0,0;10,0,10;0,0,10"),
                F("0,10,0;10,10,0;10,10,10;0,10,10"), F("0,0,0;0,10,0;0,10,10;0,0,10"), F("10,0,0;10,10,0;10,10,10;10,0,10") };
            var r = Out<Brep>(Solve("CreateSolid", "S", sides)).Single();
            Assert.True(r.IsSolid);
            Assert.Equal(1000, r.GetVolume(), 6);
            // One square alone encloses nothing, so no solid comes out.
            Assert.Empty(Out<Brep>(Solve("CreateSolid", "S", sides[0])));
        }

        [Fact]
        public void ExtendSurface_IndexZeroIsEast_AllFourSides_BadIndexSkipped()
        {
            // Index 0 extends the east side, x = 10, by D = 2, so the surface's (u1,v1) corner
            // moves to (12,10).
            var east = Out<Surface>(Solve("Extend Surface", "B", Sq(0, 0, 10, 10), "i", 0, "D", 2.0)).Single();
            At(Corners(east)[2], 12, 10, 0);
            // Indices 0 to 3 extend every side and 7 is skipped: the square grows to 14 by 14 =
            // 196 with its low corner at (−2,−2).
            var all = Out<Brep>(Solve("Extend Surface", "B", Sq(0, 0, 10, 10), "i", new object[] { 0, 1, 2, 3, 7 }, "D", 2.0)).Single();
            Assert.Equal(196, Area(all), 6);
            At(all.GetBoundingBox(true).Min, -2, -2, 0);
        }

        [Fact]
        public void MapToSurface_SquareMappedIntoFourPatches()
        {
            var src = Sq(0, 0, 10, 10);
            // Source and target are the same square and U = V = 2 split the target into four 5 by
            // 5 patches; the 6-wide curve is scaled by half into each.
            var c = Solve("Map To Surface", "C", V("Curve", "2,2,0;8,2,0;8,8,0;2,8,0;2,2,0"), "S", src, "T", Sq(0, 0, 10, 10), "U", 2, "V", 2);
            var r = Out<Curve>(c).Select(Pl).ToList();
            Assert.Equal(4, r.Count);
            double[][] at = { new[] { 1.0, 1 }, new[] { 1.0, 6 }, new[] { 6.0, 1 }, new[] { 6.0, 6 } };   // U outer, V inner
            for (int k = 0; k < 4; k++)
            {
                Assert.Equal(5, r[k].Count);
                // The curve's start (2,2) maps to (1,1) within a patch, offset by the patch's
                // 5-unit position; its third point (8,8) lands 3 further on in x and y.
                At(r[k][0], at[k][0], at[k][1], 0);
                At(r[k][2], at[k][0] + 3, at[k][1] + 3, 0);
            }
            Assert.Equal(101, Out<Curve>(Solve("Map To Surface", "C", V("Curve", "2,2,0;8,2,0"), "S", src, "T", Sq(0, 0, 10, 10), "U", 101, "V", 1)).Count);   // no patch past the domain
        }

        [Fact]
        public void MapToSurface_CurveOnSlopedTargetFollowsIt()
        {
            // target z = x/4; a circle (not a polyline) goes through InterpolatedCurveOnSurface
            var c = Solve("Map To Surface", "C", V("Curve", "circle:5,5,0,2"), "S", Sq(0, 0, 10, 10),
                "T", V("Surface", "0,0,0;20,0,5;20,10,5;0,10,0"), "U", 2, "V", 1);
            var r = Out<Curve>(c);
            Assert.Equal(2, r.Count);
            // The target runs 20 along x on z = x/4 and U = 2 gives two 10-unit patches; the
            // circle's start (7,5) keeps its place in the first, at z = 7/4 = 1.75, and moves 10
            // along in the second, at z = 17/4 = 4.25.
            At(r[0].PointAtStart, 7, 5, 1.75, 4);
            At(r[1].PointAtStart, 17, 5, 4.25, 4);
            // Nine samples along the second copy check that the whole curve stays on the slope,
            // not just its start.
            for (int i = 0; i <= 8; i++) { var p = r[1].PointAt(r[1].Domain.ParameterAt(i / 8.0)); Assert.Equal(p.X / 4, p.Z, 3); }
        }

        [Fact]
        public void OffsetBrep_SquareMovesUp_SolidBoxKeptWithOffset_BothSides()
        {
            // The default offset lifts the square so its lowest point is at z = 1, with the area
            // unchanged.
            var r = Out<Brep>(Solve("Offset Brep", "B", Sq(0, 0, 10, 10))).Single();
            Assert.Equal(1, r.GetBoundingBox(true).Min.Z, 9);
            Assert.Equal(100, Area(r), 9);
            var box = Out<Brep>(Solve("Offset Brep", "B", BoxB(0, 10), "S", true));
            Assert.Equal(new[] { 600.0, 864 }, box.Select(b => Math.Round(Area(b), 6)));   // input first, then 12x12x12
            // "Both Sides" shares the nickname B with the brep input: fed by its name
            var both = Out<Brep>(Solve("Offset Brep", "B", BoxB(0, 10), "Both Sides", true));
            // 864 is the 12-unit outer box and 384 = 6·8·8 the inner 8-unit box, each 1 from the
            // input.
            Assert.Equal(new[] { 864.0, 384 }, both.Select(b => Math.Round(Area(b), 6)));
        }

        [Fact]
        public void PanelizedSumSurface_LineAndCircleGiveTranslationPanels()
        {
            // A 10-unit line and a radius-5 circle with U = 2 and V = 3 give 2·3 = 6 panels.
            var r = Out<Surface>(Solve("Panelized Sum Surface", "A", V("Curve", "0,0,0;10,0,0"), "B", V("Curve", "circle:0,0,0,5"), "U", 2, "V", 3));
            Assert.Equal(6, r.Count);
            // h is the y of the circle points at 120 and 240 degrees, 5·sin 60°.
            double h = 5 * Math.Sqrt(3) / 2;
            var c = Corners(r[1]);   // i = 0, j = 1: circle points at 120 and 240 degrees
            At(c[0], -7.5, h, 0); At(c[1], -7.5, -h, 0); At(c[2], -2.5, -h, 0);
            // Each panel is a parallelogram of a 5-unit line piece and one circle chord, so its
            // area is 5 times the chord's y span: h, 2h and h for the chords 0–120, 120–240 and
            // 240–360 degrees, repeated for i = 1.
            Assert.Equal(new[] { 5 * h, 10 * h, 5 * h, 5 * h, 10 * h, 5 * h }.Select(a => Math.Round(a, 6)),
                r.Select(s => Math.Round(Area(Brep.CreateFromSurface(s)), 6)));
        }

        [Fact]
        public void RemoveDuplicateSurface_CopyDropped_NeighbourSharingACornerKept()
        {
            var c = Solve("RemoveDuplicateSurface", "S", new object[] { Sq(0, 0, 10, 10), Sq(0, 0, 10, 10), Sq(20, 0, 30, 10) });
            // The second square is an exact copy of the first and is dropped, so the kept indices
            // are 0 and 2.
            Assert.Equal(new[] { 0, 2 }, Out<int>(c, 1));
            Assert.Equal(20, Out<Brep>(c)[1].GetBoundingBox(true).Min.X, 9);
            // D's PointAt(0,0) equals A's PointAt(1,1), but its other sample points differ, so D is kept
            Assert.Equal(new[] { 0, 1 }, Out<int>(Solve("RemoveDuplicateSurface", "S", new object[] { Sq(0, 0, 10, 10), Sq(10, 10, 20, 20) }), 1));
        }

        [Fact]
        public void ReverseSurface_ModesAndMissingMode()
        {
            // R solves with mode m; Nz reads the normal's z at the domain middle, +1 for the
            // original upward normal and −1 once it flips.
            Surface R(int m) => Out<Surface>(Solve("Reverse Surface", "S", Sq(0, 0, 10, 10), "R", m)).Single();
            double Nz(Surface s) => s.NormalAt(s.Domain(0).Mid, s.Domain(1).Mid).Z;
            // Modes −1 and 3 leave the normal up, mode 3 reversing both directions; modes 1, 2, 4
            // and 9 turn it down.
            Assert.Equal(new[] { 1.0, -1, -1, 1, -1, -1 }, new[] { -1, 1, 2, 3, 4, 9 }.Select(m => Math.Round(Nz(R(m)), 9)));
            // Mode 1 reverses u, so the (u0,v0) corner moves from (0,0) to (10,0).
            At(Corners(R(1))[0], 10, 0, 0);
            // Mode 3 reverses both directions, putting (10,10) first.
            At(Corners(R(3))[0], 10, 10, 0);
            At(Corners(R(4))[1], 0, 10, 0);   // u runs along y after the transpose
            var none = Solve("Reverse Surface", "S", Sq(0, 0, 10, 10));
            Assert.Empty(Out<Surface>(none));
            // Without R the component reports the uncollected input and outputs nothing.
            Assert.Contains("Warning: Input parameter R failed to collect data", Session.Messages(none));
        }

        [Fact]
        public void UnjoinBrepFaces_AllEdgesGiveSixSquares_BottomEdgesFreeOneFace()
        {
            // Unjoining all 12 edges separates the six faces, each a single 10 by 10 square.
            var all = Out<Brep>(Solve("Unjoin Brep Faces", "B", BoxB(0, 10), "EI", Enumerable.Range(0, 12).Cast<object>().ToArray()));
            Assert.Equal(6, all.Count);
            Assert.All(all, b => { Assert.Equal(1, b.Faces.Count); Assert.Equal(100, Area(b), 9); });
            var some = Out<Brep>(Solve("Unjoin Brep Faces", "B", BoxB(0, 10), "EI", new object[] { 0, 1, 2, 3, 99 }));
            // Edges 0 to 3 free one face, listed first, while the other five stay joined; index 99
            // has no effect.
            Assert.Equal(new[] { 1, 5 }, some.Select(b => b.Faces.Count));
        }

        [Fact]
        public void VoronoiOnSurface_TwoPointsHalveTheSquare()
        {
            // Sites at (2.5,5) and (7.5,5) are split by the line x = 5.
            var r = Out<Curve>(Solve("Voronoi On Surface", "P", new object[] { new Point3d(2.5, 5, 0), new Point3d(7.5, 5, 0) }, "S", Sq(0, 0, 10, 10)));
            Assert.Equal(2, r.Count);
            for (int k = 0; k < 2; k++)
            {
                Assert.True(r[k].IsClosed);
                // Each cell is a 5 by 10 rectangle: perimeter 30, bounding box from (5k,0) to
                // (5k+5,10).
                Assert.Equal(30, r[k].GetLength(), 9);
                var bb = r[k].GetBoundingBox(true);
                At(bb.Min, 5 * k, 0, 0); At(bb.Max, 5 * k + 5, 10, 0);
            }
        }

        // ---- Primitive ----

        [Fact]
        public void GeodesicDome_FrequencyZeroSplitsOnce()
        {
            // Frequency 0 still splits each of the icosahedron's 20 faces once, into 4: 80 faces.
            var c = Solve("Geodesic Dome", "B", new Point3d(1, 2, 3), "R", 10.0, "F", 0);
            var dome = Out<Mesh>(c).Single();
            Assert.Equal(80, dome.Faces.Count);
            Assert.Equal(72, dome.Vertices.Count);   // 12 corners + 3 midpoints per face
            // Every vertex sits on the sphere of radius 10 about the base point.
            Assert.All(dome.Vertices.ToPoint3dArray(), p => Assert.Equal(10, p.DistanceTo(new Point3d(1, 2, 3)), 5));
            Assert.All(Enumerable.Range(0, 80), f => Assert.True((Vector3d)dome.FaceNormals[f] * (dome.Vertices[dome.Faces[f].A] - new Point3d(1, 2, 3)) > 0));   // unified, then flipped outwards
            // For circumradius R the icosahedron's edge is 2R/√(φ²+1); with R = 10 that is a ≈
            // 10.51, and its 20 equilateral faces total 20·(√3/4)·a².
            double phi = (1 + Math.Sqrt(5)) / 2, a = 20 / Math.Sqrt(phi * phi + 1);
            Assert.Equal(20 * Math.Sqrt(3) / 4 * a * a, Area(Out<Mesh>(c, 1).Single()), 3);   // icosahedron area (float vertices)
            // Outputs 2 and 3 hold the 12 icosahedron corners and one curve per dome face.
            Assert.Equal(12, Out<Point3d>(c, 2).Count);
            Assert.Equal(80, Out<Curve>(c, 3).Count);
            // Frequency 1 splits once more: 80·4 = 320.
            Assert.Equal(320, Out<Mesh>(Solve("Geodesic Dome", "F", 1)).Single().Faces.Count);
        }

        [Fact]
        public void KleinBottle_Defaults()
        {
            var c = Solve("Klein Bottle");
            var p = Out<Point3d>(c, 1);
            // 301 by 51 sample points, with u as the outer index.
            Assert.Equal(301 * 51, p.Count);
            At(p[0], 7.5, 0, 0);
            At(p[75 * 51], 0, 25, 0, 9);   // u = pi/2, v = 0: (0, Y + R, 0)
            At(p[p.Count - 1], 2.5, 0, 0);
            var s = Out<Surface>(c).Single();
            // The surface corners at (u0,v0) and (u1,v0) are (7.5,0,0) and (2.5,0,0), the same as
            // the first and last sample points.
            At(Corners(s)[0], 7.5, 0, 0);
            At(Corners(s)[1], 2.5, 0, 0);
            Assert.True(Out<Mesh>(c, 2).Single().Faces.Count > 0);
            // A U division of 0 is rejected with an error.
            Assert.Contains("Error: U Division must be at least 1", Session.Messages(Solve("Klein Bottle", "U", 0)));
        }

        [Fact]
        public void KleinSurface_DefaultsAndOwnRadii()
        {
            var p = Out<Point3d>(Solve("Klein Surface"), 1);
            // 101 by 101 samples; index 25 in each direction is a quarter turn, so 100 steps span
            // the full turn.
            Assert.Equal(101 * 101, p.Count);
            At(p[0], 2, 0, 0);
            At(p[25 * 101 + 25], 0, 2 + Math.Sqrt(0.5), Math.Sqrt(0.5), 9);   // u = v = pi/2
            var c = Solve("Klein Surface", "U", 20, "R1", 3.0, "R2", 1.0);
            // U = 20 changes one sample count to 21 while the other stays 101; R1 = 3 moves the
            // first point to (3,0,0).
            Assert.Equal(101 * 21, Out<Point3d>(c, 1).Count);
            At(Out<Point3d>(c, 1)[0], 3, 0, 0);
            Assert.True(Out<Mesh>(c, 2).Single().Vertices.Count > 0);
            Assert.Contains("Error: U Division must be at least 1", Session.Messages(Solve("Klein Surface", "U", 0)));
        }

        [Fact]
        public void Mobius_BandClosesWithHalfTurn_NoOutputForZeroRadius()
        {
            var c = Solve("Mobius Surface");
            var pl = Out<Plane>(c, 1);
            // 200 section planes, the first at distance 1 from the origin.
            Assert.Equal(200, pl.Count);
            At(pl[0].Origin, 1, 0, 0);
            var k = Corners(Out<Surface>(c).Single());
            Assert.Equal(0, k[0].DistanceTo(k[2]), 9);   // the last section is the first one turned by pi
            Assert.Equal(0, k[1].DistanceTo(k[3]), 9);
            // The band is 1 wide across its first section.
            Assert.Equal(1, k[0].DistanceTo(k[3]), 9);
            var lifted = Corners(Out<Surface>(Solve("Mobius Surface", "P", new Plane(new Point3d(0, 0, 5), Vector3d.ZAxis))).Single());
            // Moving the base plane up 5 lifts the surface by the same 5.
            Assert.Equal(k[0].Z + 5, lifted[0].Z, 9);
            // A radius of 0 gives neither surface nor planes.
            var none = Solve("Mobius Surface", "R", 0.0);
            Assert.Empty(Out<Surface>(none));
            Assert.Empty(Out<Plane>(none, 1));
        }

        [Fact]
        public void PlukerSurface_PointPairs_RadiusClampedToOne()
        {
            var c = Solve("PlukerSurface");
            var p = Out<Point3d>(c, 1);
            // 102 points come in axis–rim pairs, as items 10, 11 and 100, 101 show: one on the z
            // axis, one at radius 10, both at the same height.
            Assert.Equal(102, p.Count);
            // z5 = 10·cos(0.3π)·sin(0.3π) ≈ 4.76 is the height of pair 5, whose rim point lies at
            // angle 0.2π.
            double z5 = 10 * Math.Cos(0.3 * Math.PI) * Math.Sin(0.3 * Math.PI);
            At(p[10], 0, 0, z5);
            At(p[11], 10 * Math.Cos(0.2 * Math.PI), 10 * Math.Sin(0.2 * Math.PI), z5);
            At(p[100], 0, 0, 0); At(p[101], 10, 0, 0);
            Assert.NotNull(Out<Surface>(c).Single());
            Assert.True(Out<Mesh>(c, 2).Single().Faces.Count > 0);
            // R = 0.5 is held at 1, so the first rim point is (1,0,0).
            At(Out<Point3d>(Solve("PlukerSurface", "R", 0.5), 1)[1], 1, 0, 0);
            var u3 = Solve("PlukerSurface", "U", 3); // held at 4 steps, like U = 4
            // U = 3 gives 10 points, five pairs, and the same surface as U = 4.
            Assert.Equal(10, Out<Point3d>(u3, 1).Count);
            Assert.Equal(Out<Surface>(Solve("PlukerSurface", "U", 4)).Single().PointAt(0.3, 0.5), Out<Surface>(u3).Single().PointAt(0.3, 0.5));
        }

        // ---- Mesh ----

        [Fact]
        public void AngleSplitMesh_BoxSidesApart_GentleFoldStays()
        {
            // The box's faces meet at 90°, above the 30° limit, so each face becomes its own
            // 4-vertex mesh of area 100.
            var r = Out<Mesh>(Solve("Angle Split Mesh", "M", V("Mesh", "box:0,0,0;10,10,10"), "A", 30));
            Assert.Equal(6, r.Count);
            Assert.All(r, m => { Assert.Equal(4, m.Vertices.Count); Assert.Equal(100, Area(m), 9); });
            var fold = new Mesh();   // two unit squares folded by 20 degrees along x = 1
            // 0.349066 rad is 20°; the second square rises from the edge x = 1 at that angle.
            foreach (var q in new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 0), new Point3d(0, 1, 0),
                new Point3d(1 + Math.Cos(0.349066), 0, Math.Sin(0.349066)), new Point3d(1 + Math.Cos(0.349066), 1, Math.Sin(0.349066)) }) fold.Vertices.Add(q);
            fold.Faces.AddFace(0, 1, 2, 3); fold.Faces.AddFace(1, 4, 5, 2);
            // A 20° fold is below 30° and keeps one piece; with a 10° limit it splits in two.
            Assert.Single(Out<Mesh>(Solve("Angle Split Mesh", "M", fold, "A", 30)));
            Assert.Equal(2, Out<Mesh>(Solve("Angle Split Mesh", "M", fold, "A", 10)).Count);
        }

        [Fact]
        public void MeshCentroid_BoxCentreAndOnMesh_EmptyMeshUnset()
        {
            var box = V("Mesh", "box:0,0,0;10,10,10");
            // The box mesh's centroid is its centre (5,5,5).
            At(Out<Point3d>(Solve("Mesh Centroid", "M", box)).Single(), 5, 5, 5);
            var on = Out<Point3d>(Solve("Mesh Centroid", "M", box, "OM", true)).Single();
            Assert.Equal(5, on.DistanceTo(new Point3d(5, 5, 5)), 9);
            // With OM the point moves onto the mesh, 5 from the centre with two coordinates at 5:
            // a face centre.
            Assert.Equal(2, new[] { on.X, on.Y, on.Z }.Count(x => Math.Abs(x - 5) < 1e-9));   // a face centre
            // An empty mesh gives an invalid point rather than no item.
            Assert.False(Out<Point3d>(Solve("Mesh Centroid", "M", new Mesh())).Single().IsValid);
        }

        [Fact]
        public void MeshSurfaceVariable_SeedGridAndRefinedSaddle()
        {
            // I = 0 keeps the seed grid: 4 by 4 vertices and 3 by 3 quads, area 100.
            var flat = Out<Mesh>(Solve("MeshSrfVar", "S", Sq(0, 0, 10, 10), "I", 0)).Single();
            Assert.Equal(new[] { 16, 9 }, new[] { flat.Vertices.Count, flat.Faces.Count });
            Assert.Equal(100, Area(flat), 9);
            // By default the 9 quads become 18 triangles on the same 16 vertices.
            var tri = Out<Mesh>(Solve("MeshSrfVar", "S", Sq(0, 0, 10, 10))).Single();
            Assert.Equal(new[] { 16, 18 }, new[] { tri.Vertices.Count, tri.Faces.Count });   // flat: nothing added
            // z = xy/20: faces off the surface by more than T get a new vertex; area of the saddle is 107.904
            var saddle = Out<Mesh>(Solve("MeshSrfVar", "S", V("Surface", "0,0,0;10,0,0;10,10,5;0,10,0"), "T", 0.01, "I", 3)).Single();
            Assert.True(saddle.Vertices.Count > 16);
            // The area is checked to whole units only, 108.
            Assert.Equal(107.904, Area(saddle), 0);
            // The corner heights 0, 0, 5, 0 give the bilinear z = 5xy/100 = xy/20, and every
            // vertex, seed or added, lies on it.
            Assert.All(saddle.Vertices.ToPoint3dArray(), p => Assert.Equal(p.X * p.Y / 20, p.Z, 5));
        }

        [Fact]
        public void MeshTopology_TwoQuads()
        {
            var c = Solve("Mesh Topology", "M", V("Mesh", "grid:2,1,2,1"));
            // Two unit quads side by side: 6 vertices and 7 edges, the middle edge shared.
            Assert.Equal(6, Out<Point3d>(c).Count);
            Assert.Equal(7, Out<Line>(c, 1).Count);
            Assert.Equal(new[] { 4, 4 }, Out<Mesh>(c, 2).Select(m => m.Vertices.Count));
            Assert.Equal(new[] { 1 }, Branch(c, "FF", 0));
            // Face 0's corners by vertex index: 0, 1, 4, 3, with rows of three vertices.
            Assert.Equal(new[] { 0, 1, 4, 3 }, Branch(c, "FP", 0));
            // Only edge 1, the shared one, has two faces; vertices 1 and 4 each touch both faces.
            Assert.Equal(new[] { 1, 2, 1, 1, 1, 1, 1 }, Counts(c, "LF"));
            Assert.Equal(new[] { 1, 2, 1, 1, 2, 1 }, Counts(c, "PF"));
            // Vertex 4 links to 1, 3 and 5; the order is not fixed, so they are sorted before
            // comparing.
            Assert.Equal(new[] { 1, 3, 5 }, Branch(c, "PP", 4).OrderBy(i => i));
            // each quad with its own copies of the shared corners: vertex 4 lies on vertex 1, vertex 7 on vertex 2
            var m = new Mesh();
            // Each quad gets its own four vertices at x and x + 1, so the shared edge's corners
            // appear twice.
            foreach (var x in new[] { 0, 1 }) { m.Vertices.Add(x, 0, 0); m.Vertices.Add(x + 1, 0, 0); m.Vertices.Add(x + 1, 1, 0); m.Vertices.Add(x, 1, 0); m.Faces.AddFace(4 * x, 4 * x + 1, 4 * x + 2, 4 * x + 3); }
            c = Solve("Mesh Topology", "M", m);
            // Coincident vertices share the same edge lists.
            Assert.Equal(Branch(c, "PL", 1), Branch(c, "PL", 4));
            Assert.Equal(Branch(c, "PL", 2), Branch(c, "PL", 7));
            // LP and FP index the Vertices output: each edge's ends, each face's corners
            List<Point3d> v = Out<Point3d>(c); List<Line> e = Out<Line>(c, 1);
            for (int j = 0; j < e.Count; j++) Assert.Equal(new[] { e[j].From, e[j].To }, Branch(c, "LP", j).Select(k => v[k]));
            // Face 1's corners, in Vertices output numbering, are 1, 5, 6, 2.
            Assert.Equal(new[] { 1, 5, 6, 2 }, Branch(c, "FP", 1));
        }

        [Fact]
        public void MeshCap_OpenBoxClosed_GridGetsBackCap()
        {
            var box = (Mesh)V("Mesh", "openbox:0,0,0;10,10,10");
            // The input box mesh is checked to be open before capping.
            Assert.False(box.IsClosed);
            var r = Out<Mesh>(Solve("MeshCap", "M", new object[] { box, V("Mesh", "grid:10,10,2,2") }));
            // Both come out closed: the box at 600, the full cube's area, and the 10 by 10 grid at
            // 200, front and back.
            Assert.Equal(2, r.Count);
            Assert.True(r[0].IsClosed);
            Assert.Equal(600, Area(r[0]), 9);
            Assert.True(r[1].IsClosed);
            Assert.Equal(200, Area(r[1]), 9);
        }

        [Fact]
        public void PolylineToMesh_FlatSquare_ExtrudedTriangle_CircleSkipped()
        {
            // T = 2 thickens each closed polyline; the circle is not a polyline and is skipped.
            var c = Solve("Polyline To Mesh", "P", new object[] { V("Curve", "0,0,0;10,0,0;10,10,0;0,10,0;0,0,0"), V("Curve", "20,0,0;30,0,0;25,5,0;20,0,0"), V("Curve", "circle:0,0,0,1") }, "T", 2.0);
            var r = Out<Mesh>(c);
            Assert.Equal(2, r.Count);
            Assert.Equal(6, r[0].Faces.Count);
            // The square becomes a 10 by 10 by 2 slab with 6 faces: 2·100 + 4·(10·2) = 280.
            Assert.Equal(2 * 100 + 4 * 20, Area(r[0]), 9);
            // The triangle (20,0), (30,0), (25,5) has area 25 and sides 10, √50, √50: two caps
            // plus walls 2 high.
            Assert.Equal(2 * 25 + 2 * 10 + 2 * 2 * Math.Sqrt(50), Area(r[1]), 9);
            var bb = r[1].GetBoundingBox(true);
            // The thickness goes downward: z from −2 to 0.
            At(bb.Min, 20, 0, -2); At(bb.Max, 30, 5, 0);
            // Without T the square gives a flat mesh of area 100.
            Assert.Equal(100, Area(Out<Mesh>(Solve("Polyline To Mesh", "P", V("Curve", "0,0,0;10,0,0;10,10,0;0,10,0;0,0,0"))).Single()), 9);
        }
    }
}
