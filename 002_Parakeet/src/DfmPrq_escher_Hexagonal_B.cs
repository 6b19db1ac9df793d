/*
 * Builds a grid of regular hexagons on a base plane and replaces each hexagon edge with a curve
 * blended from one of three curve lists, giving an Escher-style tiling whose edge shapes change
 * gradually across the grid. SolveInstance lays out the tiles and weights every edge by its summed
 * distance to the meta points, then normalises those weights to 0–1. TweenCurve turns each weight
 * into one blended curve from the list for that edge: C1 for segments 0 and 3, C2 for 1 and 4, C3
 * for 2 and 5. Each curve is rescaled to the cell size and moved onto its edge by a plane-to-plane
 * transform, and the six curves of a tile are joined into its outline. TweenCurve reverses and
 * reparameterises the curves it is given in place, so the lists change between calls.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using System.Linq;

// In order to load the result of this wizard, you will also need to
// add the output bin/ folder of this project to the list of loaded
// folder in Grasshopper.
// You can use the _GrasshopperDeveloperSettings Rhino command for that.

namespace Parakeet
{
    /// <summary>
    /// A Grasshopper component: the constructor sets its name, nickname, description, tab and
    /// panel, and the overrides register eight inputs and a single curve-list output.
    /// </summary>
    public class DfmPrq_escher_Hexagonal_B : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the DfmPrq_escher_Hexagonal_B class.
        /// </summary>
        public DfmPrq_escher_Hexagonal_B()
          : base("Meta Escher Hexagonal B", "MetaEscherHexB",
              "Generates a Heterogeneous Tiling (Deformation Parquet) of Custom Curves Based on a Hexagonal Grid [Best Known from Drawings of M.C.Escher (1898-1972)]",
              "Parakeet", "M.C.Escher Tilings")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // The default plane passes through the origin with its X and Y axes along world X and
            // Y, so it is the world XY plane.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddCurveParameter("#1 Curve(s)", "C1", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            pManager.AddCurveParameter("#2 Curve(s)", "C2", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            pManager.AddCurveParameter("#3 Curve(s)", "C3", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            var Point = new Point3d(0,0,0);
            var Points = new List<Point3d>(){ Point };
            // The default is a single point at the origin, so the weighting has a reference point
            // even when nothing is connected.
            pManager.AddPointParameter("Meta Points", "MP", "Point(s) to manipulate Pattern-Metamorphosis (Similar to Attractor Points)", GH_ParamAccess.list, Points);
            // Index 5. SolveInstance stores this value in extY, which counts tiles along the
            // plane's X axis.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 2);
            // Index 6. Stored in extX, which counts rows of tiles along the plane's Y axis.
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 6);
            // Side length of each hexagon, and also the chord length that every edge curve is
            // scaled to.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1.0);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Escherized! Network of Curves [Deformation Parquet]", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When the Time check fails, the component only posts that object's message as a
            // warning and sets no output.
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
            }
            else
            {
                // DECLARE PARAMETERS AS VARIABLES
                var plane = new Plane();
                // Placeholders. Each one is overwritten by the matching input read below.
                var size = 1.0;
                var extX = 5;
                var extY = 5;
                var ptIn = new List<Point3d>();
                var c1 = new List<Curve>();
                var c2 = new List<Curve>();
                var c3 = new List<Curve>();

                // RETRIEVE INPUT DATA FROM COMPONENT INPUT-PARAMETERS
                if (!DA.GetData(0, ref plane)) return;
                // Any failed read ends this solve with no output set.
                if (!DA.GetDataList(1, c1)) return;
                if (!DA.GetDataList(2, c2)) return;
                if (!DA.GetDataList(3, c3)) return;
                if (!DA.GetDataList(4, ptIn)) return;
                // Inputs 5 and 6 are read crosswise: the X input fills extY and the Y input fills
                // extX. This matches how the loops below use the two counts, with e stepping along
                // X and i along Y.
                if (!DA.GetData(5, ref extY)) return;
                if (!DA.GetData(6, ref extX)) return;
                if (!DA.GetData(7, ref size)) return;

                //
                /// Create Escher Hexagonal Tiles
                var meshes = new List<Curve>();
                var p = new Polyline[extX, extY, 3];
                // Tiles in creation order, row i then column e. The weight arrays and the output
                // loop index tiles by their position in this list.
                var allPolylines = new List<Polyline>();
                var plines = new Polyline[3];
                
                var pts = new Point3d[7];
                var pts1 = new Point3d[7];
                var pts2 = new Point3d[7];

                // Builds one regular hexagon anticlockwise from the origin, with each edge of
                // length size and turned 60° from the previous one. With size 1 on world XY, the
                // vertices are (0,0), (1,0), (1.5,0.866), (1,1.732), (0,1.732) and (-0.5,0.866).
                pts[0] = plane.Origin;
                pts[1] = plane.XAxis*size + pts[0];
                var vec1 = plane.XAxis;
                vec1.Rotate(Math.PI / 3, plane.ZAxis);
                pts[2] = pts[1] + (vec1 * size);
                var vec2 = plane.XAxis;
                vec2.Rotate(2 * Math.PI / 3, plane.ZAxis);
                pts[3] = pts[2] + (vec2 * size);
                var vec3 = plane.XAxis;
                vec3 *= -1;
                pts[4] = pts[3] + (vec3 * size);
                // vec3 points along -X; a copy turned by 60° gives the 240° direction of the fifth
                // edge.
                var vec4 = vec3;
                vec4.Rotate(Math.PI / 3, plane.ZAxis);
                pts[5] = pts[4] + (vec4 * size);
                // Repeating the first point closes the polyline, so GetSegments later yields six
                // edges. On the default plane these are 0 bottom, 1 lower right, 2 upper right, 3
                // top, 4 upper left and 5 lower left.
                pts[6] = pts[0];

                // The template tile. Each grid cell gets its own duplicate, so transforming one
                // tile never moves another.
                var poly = new Polyline(pts);
                plines[0] = poly;
                // Columns are 3·size apart and rows sin(60°)·size apart, which is half a hexagon
                // height. Odd rows also shift back by 1.5·size so they nest between even rows.
                // With size 1, tile (0,0) has its centre at (0.5,0.866) and tile (1,0) at
                // (-1,1.732). The centres are √3 apart, which is the spacing of edge-sharing
                // hexagons with side 1, so neighbouring tiles share edges.
                for (var i = 0; i < extX; i++)
                {
                    for (var e = 0; e < extY; e++)
                    {
                        if (i%2 == 0)
                        {
                            // Tiles two rows apart are one full hexagon height apart. The top edge
                            // (segment 3) of a tile therefore lies on the bottom edge (segment 0)
                            // of the tile two rows above.
                            var vec = (plane.XAxis*3*e*size) + (plane.YAxis*(Math.Sin(Math.PI / 3))*i*size);
                            p[i, e, 0] = poly.Duplicate();
                            var trans = Transform.Translation(vec);
                            p[i, e, 0].Transform(trans);

                            allPolylines.Add(p[i, e, 0]);
                        }
                        if (i%2 == 1)
                        {
                            var vec = (plane.XAxis*3*e*size) + (plane.YAxis*(Math.Sin(Math.PI / 3))*i*size) -
                                      (plane.XAxis*1.5*size);
                            p[i, e, 0] = poly.Duplicate();
                            var trans = Transform.Translation(vec);
                            p[i, e, 0].Transform(trans);

                            allPolylines.Add(p[i, e, 0]);
                        }
                    }
                }


                //
                // ENSURE THAT NUMBER OF PTS-INPUT IS NOT ZERO
                if (ptIn.Count < 1)
                {
                    // Guarantees at least one meta point, so every distance sum below has
                    // something to add up.
                    ptIn.Add(new Point3d(0, 0,0));
                }

                //
                // CONSTRUCT METAMORP. WEIGHTAGE-ARRAY
                double[,] sumOfDists = new double[allPolylines.Count, 6];
                double[,] sumOfDistsRemapped = new double[allPolylines.Count, 6];

                // For each tile and each of its six edges, adds the distances from every meta
                // point to the edge midpoint; a larger sum means the edge lies farther from the
                // points overall. Two tiles sharing an edge see the same midpoint, so they get the
                // same sum for that edge.
                for (var j = 0; j < allPolylines.Count; j++)
                {
                    for (var i = 0; i < 6; i++)
                    {
                        var sumOfDist = 0.0;
                        foreach (var pt in ptIn)
                        {
                            sumOfDist += pt.DistanceTo(allPolylines[j].GetSegments()[i].PointAt(0.5));
                        }

                        sumOfDists[j, i] = sumOfDist;
                    }
                }

                // Scans every sum for the global extremes. Seeding both from entry [0,0] requires
                // at least one tile.
                var max = sumOfDists[0, 0];
                var min = sumOfDists[0, 0];

                for (var j = 0; j < allPolylines.Count; j++)
                {
                    for (var i = 0; i < 6; i++)
                    {
                        if (sumOfDists[j, i] > max)
                        {
                            max = sumOfDists[j, i];
                        }
                        if (sumOfDists[j, i] < min)
                        {
                            min = sumOfDists[j, i];
                        }
                    }
                }
                var diff = max - min;

                for (var j = 0; j < allPolylines.Count; j++)
                {
                    for (var i = 0; i < 6; i++)
                    {
                        // Normalises each sum into [0, 1] over the whole grid: the closest edge
                        // gets 0 (first curve in each list) and the farthest gets 1 (last curve).
                        // For min = 2 and max = 10, a sum of 6 maps to 0.5. If every sum is equal,
                        // every edge gets 0.
                        sumOfDistsRemapped[j, i] = max == min ? 0 : (sumOfDists[j, i] - min)/(max - min);
                    }
                }

                //
                // ENSURE THAT INPUT CURVE-LISTS ARE NOT EMPTY
                if (c1.Count > 0 && c2.Count > 0 && c3.Count > 0)
                {
                    // Reached only when all three lists hold curves; otherwise the solve ends
                    // without setting output.
                    var newCurves = new List<Curve>();

                    //Length of a Grid Cell
                    var lgc = size;
                    
                    // A single curve is listed twice so TweenCurve always has two curves to blend.
                    // Both entries are the same object here, but the normalisation loop below
                    // gives each entry its own copy.
                    if (c1.Count == 1)
                    {
                        c1.Add(c1[0]);
                    }
                    if (c2.Count == 1)
                    {
                        c2.Add(c2[0]);
                    }
                    if (c3.Count == 1)
                    {
                        c3.Add(c3[0]);
                    }
                    // Number of Tween-Curves for each type of curve to be constructed
                    var crvA = 6;
                    
                    var cas = new List<Line>();
                    cas.AddRange(allPolylines[0].GetSegments());

                    #region ESCHER - ARABESQUE ROOFS
                    /// ORIENT-SCALE-ALIGN ALL INPUT CURVES LIST ///
                    ///#1 List
                    var c1New = new List<Curve>();
                    /// ORIENT-SCALE-ALIGN ALL INPUT CURVES LIST ///
                    foreach (var c1c in c1)
                    {
                        var holdcurve = new Curve[2];
                        // A degree-1 curve with three Greville points is a two-segment polyline.
                        // It is rebuilt with the midpoint of its first segment added, giving three
                        // segments. TweenCurve takes split parameters only from segments that
                        // touch neither curve end, and a two-segment polyline has no such segment.
                        if (c1c.Degree == 1 && c1c.ToNurbsCurve().GrevillePoints().Count == 3)
                        {
                            var p1 = c1c.ToNurbsCurve().GrevillePoints()[0];
                            var p2 = (c1c.ToNurbsCurve().GrevillePoints()[0] + c1c.ToNurbsCurve().GrevillePoints()[1]) / 2;
                            var p3 = c1c.ToNurbsCurve().GrevillePoints()[1];
                            var p4 = c1c.ToNurbsCurve().GrevillePoints()[2];
                            var ptss = new List<Point3d>() { p1, p2, p3, p4 };
                            var devCrv = new PolylineCurve(ptss);
                            holdcurve[0] = devCrv.ToNurbsCurve();
                        }
                        else
                        {
                            holdcurve[0] = c1c.DuplicateCurve();
                        }
                        // Scales each copy so its start-to-end distance equals size; a curve whose
                        // ends are 4 apart, with size 1, gets factor 0.25. The scale is centred on
                        // the world origin, which moves the curve, but placement is later set by
                        // plane-to-plane transforms from the curve's own start point.
                        var crvDist_Before_Modification = holdcurve[0].PointAtStart.DistanceTo(holdcurve[0].PointAtEnd);
                        var scaleFactor = lgc / crvDist_Before_Modification;
                        // Scale changes the curve in place; in the else branch that is a copy of
                        // the input curve.
                        holdcurve[0].Scale(scaleFactor);

                        c1New.Add(holdcurve[0]);
                    }
                    // The list is refilled with the scaled copies, so from here on c1 no longer
                    // refers to the input curves.
                    c1.Clear();
                    c1.AddRange(c1New);
                    c1New.Clear();

                    ///#2 List
                    var c2New = new List<Curve>();
                    /// ORIENT-SCALE-ALIGN ALL INPUT CURVES LIST ///
                    foreach (var c2c in c2)
                    {
                        var holdcurve = new Curve[1];
                        // Same normalisation as for the #1 list: a two-segment polyline gets an
                        // extra vertex, then the copy is scaled to a chord of size.
                        if (c2c.Degree == 1 && c2c.ToNurbsCurve().GrevillePoints().Count == 3)
                        {
                            var p1 = c2c.ToNurbsCurve().GrevillePoints()[0];
                            var p2 = (c2c.ToNurbsCurve().GrevillePoints()[0] + c2c.ToNurbsCurve().GrevillePoints()[1]) / 2;
                            var p3 = c2c.ToNurbsCurve().GrevillePoints()[1];
                            var p4 = c2c.ToNurbsCurve().GrevillePoints()[2];
                            var ptss = new List<Point3d>() { p1, p2, p3, p4 };
                            var devCrv = new PolylineCurve(ptss);
                            holdcurve[0] = devCrv.ToNurbsCurve();
                        }
                        else
                        {
                            holdcurve[0] = c2c.DuplicateCurve();
                        }
                        var crvDist_Before_Modification = holdcurve[0].PointAtStart.DistanceTo(holdcurve[0].PointAtEnd);
                        var scaleFactor = lgc / crvDist_Before_Modification;
                        holdcurve[0].Scale(scaleFactor);

                        c2New.Add(holdcurve[0]);
                    }
                    c2.Clear();
                    c2.AddRange(c2New);
                    c2New.Clear();

                    ///#3 List
                    var c3New = new List<Curve>();
                    /// ORIENT-SCALE-ALIGN ALL INPUT CURVES LIST ///
                    foreach (var c3c in c3)
                    {
                        var holdcurve = new Curve[1];
                        // Same normalisation again, for the #3 list.
                        if (c3c.Degree == 1 && c3c.ToNurbsCurve().GrevillePoints().Count == 3)
                        {
                            var p1 = c3c.ToNurbsCurve().GrevillePoints()[0];
                            var p2 = (c3c.ToNurbsCurve().GrevillePoints()[0] + c3c.ToNurbsCurve().GrevillePoints()[1]) / 2;
                            var p3 = c3c.ToNurbsCurve().GrevillePoints()[1];
                            var p4 = c3c.ToNurbsCurve().GrevillePoints()[2];
                            var ptss = new List<Point3d>() { p1, p2, p3, p4 };
                            var devCrv = new PolylineCurve(ptss);
                            holdcurve[0] = devCrv.ToNurbsCurve();
                        }
                        else
                        {
                            holdcurve[0] = c3c.DuplicateCurve();
                        }
                        var crvDist_Before_Modification = holdcurve[0].PointAtStart.DistanceTo(holdcurve[0].PointAtEnd);
                        var scaleFactor = lgc / crvDist_Before_Modification;
                        holdcurve[0].Scale(scaleFactor);

                        c3New.Add(holdcurve[0]);
                    }
                    c3.Clear();
                    c3.AddRange(c3New);
                    c3New.Clear();

                    //
                    //CREATE FACE-ALIGNING BASE PLANES
                    //PLANE-A (TYPE-1)
                    var crvAlign = new double[c1.Count];
                    // Finds the longest curve of each list and takes the plane it lies in. That
                    // plane's normal is the axis used below to build the side direction of each
                    // tween curve from the list.
                    for (int i = 0; i < c1.Count; i++)
                    {
                        crvAlign[i] = c1[i].GetLength();
                    }

                    var crvNew = c1.ToArray();

                    // Array.Sort with a key array reorders crvNew by the matching lengths in
                    // ascending order, so the last entry is the longest curve.
                    Array.Sort(crvAlign, crvNew);

                    var alignCrvIndex = c1.Count - 1;
                    var basePlaneX0 = new Plane();
                    crvNew[alignCrvIndex].ToNurbsCurve().TryGetPlane(out basePlaneX0);

                    var crvAlignX = new double[c2.Count];
                    for (int i = 0; i < c2.Count; i++)
                    {
                        crvAlignX[i] = c2[i].GetLength();
                    }

                    var crvNewX = c2.ToArray();

                    Array.Sort(crvAlignX, crvNewX);

                    var alignCrvIndexX = c2.Count - 1;
                    var basePlaneY0 = new Plane();
                    crvNewX[alignCrvIndexX].ToNurbsCurve().TryGetPlane(out basePlaneY0);

                    //PLANE-C (TYPE-2)
                    var crvAlignT = new double[c3.Count];
                    for (int i = 0; i < c3.Count; i++)
                    {
                        crvAlignT[i] = c3[i].GetLength();
                    }

                    var crvNewT = c3.ToArray();

                    Array.Sort(crvAlignT, crvNewT);

                    var alignCrvIndexT = c3.Count - 1;
                    var basePlaneX1 = new Plane();
                    crvNewT[alignCrvIndexT].ToNurbsCurve().TryGetPlane(out basePlaneX1);

                    var curvesEscherx = new List<Curve>();
                    // One pass per tile: builds the six edge curves in the tile's segment order
                    // and joins them into the tile's outline.
                    for (int z = 0; z < allPolylines.Count; z++)
                    {

                        var curveEscher = new List<Line>();
                        var crvGen = new List<Curve>();

                        curveEscher.AddRange(allPolylines[z].GetSegments());

                        #region WEIGHTAGE-CURVE-ALGO-TRANSFORM
                        #region segment-0,TWEEN-TYPE-1

                        // Segment-0
                        var upCrv0 = TweenCurve(c1, sumOfDistsRemapped[z, 0], 6, 3);

                        // TweenCurve's blended result need not have a chord of size, so it is
                        // rescaled here. When the weight is exactly 0 or 1, the returned object is
                        // an entry of c1 itself and this Scale acts on that entry. Its chord was
                        // already scaled to size, so the factor is about 1.
                        var crvDist_Before_Modification0 = upCrv0.PointAtStart.DistanceTo(upCrv0.PointAtEnd);
                        var scaleFactor0 = lgc / crvDist_Before_Modification0;
                        upCrv0.Scale(scaleFactor0);

                        // Source plane: origin at the curve start, X along the chord, and Y the
                        // chord turned 90° about the normal of the longest C1 curve's plane. This
                        // fixes which side of the chord the curve bulges to once it is mapped.
                        var vfx0 = new Vector3d(upCrv0.PointAtEnd - upCrv0.PointAtStart);
                        var vfy0 = vfx0;
                        vfy0.Rotate(Math.PI / 2, basePlaneX0.ZAxis);
                        var base1X = new Plane(upCrv0.PointAtStart, vfx0, vfy0);

                        // Target plane on segment 0: origin at the segment start, X along the
                        // segment, and Y turned 90° about the base plane normal. Both chords have
                        // length size, so PlaneToPlane lays the curve's chord exactly on the
                        // segment.
                        var vtx0 = new Vector3d(curveEscher[0].To - curveEscher[0].From);
                        var vty0 = vtx0;
                        vty0.Rotate(Math.PI / 2, plane.ZAxis);
                        var base1 = new Plane(curveEscher[0].From, vtx0, vty0);

                        var crv0 = upCrv0.DuplicateCurve();
                        var xform0 = Transform.PlaneToPlane(base1X, base1);
                        crv0.Transform(xform0);
                        crvGen.Add(crv0);
                        curvesEscherx.Add(crv0);
                        #endregion
                        #region segment-3, TWEEN-TYPE-1

                        //segment-3
                        var lwCrv3 = TweenCurve(c1, sumOfDistsRemapped[z, 3], 6, 3);

                        var crvDist_Before_Modification3 = lwCrv3.PointAtStart.DistanceTo(lwCrv3.PointAtEnd);
                        var scaleFactor3 = lgc / crvDist_Before_Modification3;
                        lwCrv3.Scale(scaleFactor3);

                        var vfx3 = new Vector3d(lwCrv3.PointAtEnd - lwCrv3.PointAtStart);
                        var vfy3 = vfx3;
                        vfy3.Rotate(Math.PI / 2, basePlaneX0.ZAxis);
                        var base2X = new Plane(lwCrv3.PointAtStart, vfx3, vfy3);

                        // Segment 3 is used backwards: the target origin is its end point, and X
                        // points back towards its start. Because the hexagon runs anticlockwise,
                        // the curve then runs the same way as on the parallel segment 0. The tile
                        // two rows above has its segment 0 on this edge with the same weight and
                        // list, so it places the same curve and the shared edges match.
                        var vtx3 = new Vector3d(curveEscher[3].From - curveEscher[3].To);
                        var vty3 = vtx3;
                        vty3.Rotate(Math.PI / 2, plane.ZAxis);
                        var base2 = new Plane(curveEscher[3].To, vtx3, vty3);

                        var crv3 = lwCrv3.DuplicateCurve();
                        var xform3 = Transform.PlaneToPlane(base2X, base2);
                        crv3.Transform(xform3);
                        crvGen.Add(crv3);
                        #endregion

                        #region segment 1, TWEEN-TYPE-2

                        //segment-1

                        var upCrv1 = TweenCurve(c2, sumOfDistsRemapped[z, 1], crvA, 3);

                        // Segments 1 and 4 take their shape from C2 and use the C2 plane's normal
                        // for the side direction. The steps otherwise match segment 0.
                        var crvDist_Before_Modification1 = upCrv1.PointAtStart.DistanceTo(upCrv1.PointAtEnd);
                        var scaleFactor1 = lgc / crvDist_Before_Modification1;
                        upCrv1.Scale(scaleFactor1);

                        var vfx1 = new Vector3d(upCrv1.PointAtEnd - upCrv1.PointAtStart);
                        var vfy1 = vfx1;
                        vfy1.Rotate(Math.PI / 2, basePlaneY0.ZAxis);
                        var base1Y = new Plane(upCrv1.PointAtStart, vfx1, vfy1);

                        var vtx1 = new Vector3d(curveEscher[1].To - curveEscher[1].From);
                        var vty1 = vtx1;
                        vty1.Rotate(Math.PI / 2, plane.ZAxis);
                        var base3 = new Plane(curveEscher[1].From, vtx1, vty1);

                        var crv1 = upCrv1.DuplicateCurve();
                        var xform1 = Transform.PlaneToPlane(base1Y, base3);
                        crv1.Transform(xform1);
                        crvGen.Add(crv1);
                        curvesEscherx.Add(crv1);
                        #endregion
                        #region segment 4, TWEEN-TYPE-2

                        //segment-4 

                        var lwCrv4 = TweenCurve(c2, sumOfDistsRemapped[z, 4], crvA, 3);

                        var crvDist_Before_Modification4 = lwCrv4.PointAtStart.DistanceTo(lwCrv4.PointAtEnd);
                        var scaleFactor4 = lgc / crvDist_Before_Modification4;
                        lwCrv4.Scale(scaleFactor4);

                        var vfx4 = new Vector3d(lwCrv4.PointAtEnd - lwCrv4.PointAtStart);
                        var vfy4 = vfx4;
                        vfy4.Rotate(Math.PI / 2, basePlaneY0.ZAxis);
                        var base4Y = new Plane(lwCrv4.PointAtStart, vfx4, vfy4);

                        // Reversed in the same way as segment 3, so curves on the parallel
                        // segments 1 and 4 run the same way.
                        var vtx4 = new Vector3d(curveEscher[4].From - curveEscher[4].To);
                        var vty4 = vtx4;
                        vty4.Rotate(Math.PI / 2, plane.ZAxis);
                        var base4 = new Plane(curveEscher[4].To, vtx4, vty4);

                        var crv4 = lwCrv4.DuplicateCurve();
                        var xform4 = Transform.PlaneToPlane(base4Y, base4);
                        crv4.Transform(xform4);
                        crvGen.Add(crv4);
                        #endregion
                        #region segment-2,TWEEN-TYPE-3

                        //segment-2
                        var upCrv2 = TweenCurve(c3, sumOfDistsRemapped[z, 2], crvA, 3);

                        // Segments 2 and 5 draw from C3 and use the C3 plane's normal; segment 5
                        // below is reversed like segments 3 and 4.
                        var crvDist_Before_Modification2 = upCrv2.PointAtStart.DistanceTo(upCrv2.PointAtEnd);
                        var scaleFactor2 = lgc / crvDist_Before_Modification2;
                        upCrv2.Scale(scaleFactor2);

                        var vfx2 = new Vector3d(upCrv2.PointAtEnd - upCrv2.PointAtStart);
                        var vfy2 = vfx2;
                        vfy2.Rotate(Math.PI / 2, basePlaneX1.ZAxis);
                        var base1X2 = new Plane(upCrv2.PointAtStart, vfx2, vfy2);

                        var vtx2 = new Vector3d(curveEscher[2].To - curveEscher[2].From);
                        var vty2 = vtx2;
                        vty2.Rotate(Math.PI / 2, plane.ZAxis);
                        var base5 = new Plane(curveEscher[2].From, vtx2, vty2);

                        var crv2 = upCrv2.DuplicateCurve();
                        var xform2 = Transform.PlaneToPlane(base1X2, base5);
                        crv2.Transform(xform2);
                        crvGen.Add(crv2);
                        curvesEscherx.Add(crv2);
                        #endregion
                        #region segment-5, TWEEN-TYPE-3

                        //segment-5
                        var lwCrv5 = TweenCurve(c3, sumOfDistsRemapped[z, 5], crvA, 3);

                        var crvDist_Before_Modification5 = lwCrv5.PointAtStart.DistanceTo(lwCrv5.PointAtEnd);
                        var scaleFactor5 = lgc / crvDist_Before_Modification5;
                        lwCrv5.Scale(scaleFactor5);

                        var vfx5 = new Vector3d(lwCrv5.PointAtEnd - lwCrv5.PointAtStart);
                        var vfy5 = vfx5;
                        vfy5.Rotate(Math.PI / 2, basePlaneX1.ZAxis);
                        var base2X2 = new Plane(lwCrv5.PointAtStart, vfx5, vfy5);

                        var vtx5 = new Vector3d(curveEscher[5].From - curveEscher[5].To);
                        var vty5 = vtx5;
                        vty5.Rotate(Math.PI / 2, plane.ZAxis);
                        var base6 = new Plane(curveEscher[5].To, vtx5, vty5);

                        var crv5 = lwCrv5.DuplicateCurve();
                        var xform5 = Transform.PlaneToPlane(base2X2, base6);
                        crv5.Transform(xform5);
                        crvGen.Add(crv5);
                        #endregion
                        #endregion

                        // Joins the six placed curves. When their end points meet, this gives one
                        // closed outline for the tile. Every curve returned by the join is added
                        // to the output.
                        meshes.AddRange(Curve.JoinCurves(crvGen));

                        crvGen.Clear();
                        curveEscher.Clear();
                    }

                    // The output is set once, after every tile has been processed.
                    DA.SetDataList(0, meshes);
                    #endregion
                }
            }
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                // The icon bitmap comes from the project's resources.
                return Parakeet.Properties.Resources.DEF_ESH04;
            }
        }

        /// <summary>
        /// Splits a curve at its self-intersections and keeps only the open pieces, joined back
        /// together. With one crossing at parameters A and B, the pieces are [0,A], [A,B] and
        /// [B,1]. The middle piece runs around the loop between the two hits; when it comes out
        /// closed it is dropped, and the tails are joined. The given curve's domain is reset to 0–1
        /// in place.
        /// </summary>
        public List<Curve> SelfCrv(Curve x)
        {
            x.Domain = new Interval(0,1);
            var paramA = new List<double>();
            var splitCurves = new List<Curve>();
            var lineSegments = new List<Curve>();
            var resultx = new List<Curve>();
            // Self-intersections are found with a tolerance of 0.01. Each event adds both of its
            // parameters, so the list holds 0, then A and B of each event in the order reported,
            // then 1. Trimming takes consecutive entries of this list.
            var intx1Detailed = Intersection.CurveSelf(x, 0.01);
            paramA.Add(0.0);
            for (int i = 0; i < intx1Detailed.Count; i++)
            {
                paramA.Add(intx1Detailed[i].ParameterA);
                paramA.Add(intx1Detailed[i].ParameterB);
            }
            paramA.Add(1.0);

            for (int i = 0; i < paramA.Count - 1; i++)
            {
                splitCurves.Add(x.Trim(paramA[i], paramA[i + 1]));
            }
            for (int i = 0; i < splitCurves.Count; i++)
            {
                if (!splitCurves[i].IsClosed)
                {
                    lineSegments.Add(splitCurves[i]);
                }
            }
            resultx.AddRange(Curve.JoinCurves(lineSegments));

            return resultx;
        }

        /// <summary>
        /// Rounds Number to the nearest multiple of Scope: 7.3 with Scope 0.5 gives 14.6, rounded
        /// to 15, result 7.5. Math.Round sends halves to the even neighbour, so 0.25 with Scope 0.5
        /// gives 0.
        /// </summary>
        public double Round(double Number, double Scope)
        {
            double Roundednumber = 0.00;
            Roundednumber = Number / Scope;
            Roundednumber = Math.Round(Roundednumber);
            return Scope * Roundednumber;
        }

        /// <summary>
        /// Linear blend of two points: t = 0 gives a, t = 1 gives b, and t = 0.25 gives 0.75a +
        /// 0.25b. A t outside 0–1 extrapolates along the line through them.
        /// </summary>
        public Point3d Av(Point3d a, Point3d b, double t)
        {
            var c = (1 - t) * a + t * b;
            return c;
        }

        /// <summary>
        /// Blends a list of curves into one curve at t in 0–1, with the curves spaced evenly along
        /// t. Each curve is cut into matching pieces, and each piece is divided into Div
        /// equal-length parts. Matching division points of the two curves around t are blended, and
        /// each piece's blended points are interpolated with degree Deg. The pieces are joined and
        /// the first joined curve is returned; at t exactly 0 or 1, the first or last curve itself
        /// is returned.
        /// </summary>
        public Curve TweenCurve(List<Curve> InputCurves, double t, int Div, int Deg)
        {
            //ORIENT CURVES BASED ON PROXIMITY AND PREP THEM TO CREATE INTERPOLATED CURVE
            var normalizedCurves = new List<Curve>();
            // Reverses any curve whose end is nearer to the first curve's start than its own start
            // is, so every curve starts near the same point and blending pairs matching ends. The
            // reversal acts on the caller's curve objects.
            for (int i = 0; i < InputCurves.Count; i++)
            {
                if (InputCurves[0].PointAtStart.DistanceTo(InputCurves[i].PointAtStart) > InputCurves[0].PointAtStart.DistanceTo(InputCurves[i].PointAtEnd))
                {
                    var reor = InputCurves[i];
                    reor.Reverse();
                    normalizedCurves.Add(reor);
                }
                else
                {
                    normalizedCurves.Add(InputCurves[i]);
                }
            }

            //U-PARAMETERS BETWEEN 0 AND 1
            InputCurves.Clear();
            InputCurves.AddRange(normalizedCurves);
            normalizedCurves.Clear();
            var nCurves = new List<Curve>();
            foreach (var crv in InputCurves)
            {
                // Setting the domain also changes the caller's curves. With every domain at 0–1,
                // split parameters found on one curve can be applied to all of them.
                crv.Domain = new Interval(0, 1);
                nCurves.Add(crv);
            }

            //SPLIT GUARDING-CURVES
            //SPLIT PARAMETER GENERATION
            var parameterHashSet = new HashSet<double>();
            var parameterList = new List<double>();

            // Collects split parameters from each curve: the end points of every segment that
            // touches neither curve end, projected onto that curve's parameter. For the four-point
            // polylines built in SolveInstance, the middle segment supplies the two inner
            // vertices. Parameters from all curves are pooled, exact duplicates removed, and then
            // sorted.
            foreach (var crv in nCurves)
            {
                var listCrv = new List<Curve>();
                listCrv.AddRange(crv.DuplicateSegments());
                var pts = new HashSet<Point3d>();
                foreach (var seg in listCrv)
                {
                    if (seg.PointAtStart != crv.PointAtStart && seg.PointAtEnd != crv.PointAtStart && seg.PointAtStart != crv.PointAtEnd && seg.PointAtEnd != crv.PointAtEnd)
                    {
                        pts.Add(seg.PointAtStart);
                        pts.Add(seg.PointAtEnd);
                    }
                }
                foreach (var pt in pts)
                {
                    double t1;
                    crv.ClosestPoint(pt, out t1);
                    parameterHashSet.Add(t1);
                }
                listCrv.Clear();
                pts.Clear();
            }

            parameterList.AddRange(parameterHashSet);
            var parameterArray = parameterList.ToArray();
            Array.Sort(parameterArray);

            //SPLIT CURVES AT CONSTRUCTED PARAMETERS
            var crvArray = new Curve[nCurves.Count, parameterArray.Length + 1];

            var normalParameterList = new List<double>();
            // Even parameters in steps of 1/(n+1), where n is the number of pooled split
            // parameters; with n = 2, the steps are one third. Single-segment curves are cut at
            // these instead, so they yield as many pieces as the split multi-segment curves.
            for (double param = 0.0; param <= 1.00; param += (1.0 / (parameterArray.Length + 1)))
            {
                normalParameterList.Add(param);
            }

            for (int i = 0; i < nCurves.Count; i++)
            {
                var crvSplit = new List<Curve>();
                // Curves with more than one segment are split at the pooled parameters, and their
                // pieces fill row i of crvArray in order.
                if (nCurves[i].DuplicateSegments().Length > 1)
                {
                    crvSplit.AddRange(nCurves[i].Split(parameterArray));
                    for (var e = 0; e < crvSplit.Count; e++)
                    {
                        crvArray[i, e] = crvSplit[e];
                    }
                }
                else
                {
                    crvSplit.AddRange(nCurves[i].Split(normalParameterList));
                    for (var e = 0; e < crvSplit.Count; e++)
                    {
                        crvArray[i, e] = crvSplit[e];
                    }
                }
                crvSplit.Clear();
            }

            //GENERATE DIVISION-POINTS ON SPLIT-CURVES
            var ptsArray = new Point3d[nCurves.Count, parameterArray.Length + 1, Div + 1];
            for (var i = 0; i < nCurves.Count; i++)
            {
                var lenn = 0;
                // A closed curve split at n parameters yields n pieces instead of n + 1, so its
                // last column is skipped.
                if (nCurves[i].IsClosed)
                {
                    lenn = parameterArray.Length - 1;
                }
                else
                {
                    lenn = parameterArray.Length;
                }

                for (var h = 0; h <= lenn; h++)
                {
                    var ptArray = new Point3d[Div + 1];
                    // Div equal-length parts give Div + 1 points per piece, ends included. They
                    // are stored by curve, piece and point index.
                    crvArray[i, h].DivideByCount(Div, true, out ptArray);

                    for (var g = 0; g <= Div; g++)
                    {
                        ptsArray[i, h, g] = ptArray[g];
                    }
                }
            }

            var normalParameterList2 = new List<double>();
            // Positions of the input curves along t: with 3 curves they sit at 0, 0.5 and 1.
            var numDUValue = InputCurves.Count - 1.0;

            for (var param = 0; param <= numDUValue; param++)
            {
                normalParameterList2.Add(param / numDUValue);
            }

            //GENERATE INTER-CURVES
            var interPoints = new List<Point3d>();
            var interCrv = new List<Curve>();
            //... Outer-Loop: one interpolated curve per split-segment
            //... Inner-Loop: blend the division points of the neighbouring input curves at "t"
            for (var h = 0; h <= parameterArray.Length; h++)
            {
                var g = 0;
                while (g <= Div)
                {
                    // Finds the pair of neighbouring curves whose positions bracket t and blends
                    // their points at the local fraction. With three curves at 0, 0.5 and 1 and t
                    // = 0.75, the pair is curves 1 and 2, with fraction (0.75 − 0.5)/0.5 = 0.5,
                    // the midpoint between them. A t lying exactly on a shared position such as
                    // 0.5 takes the first pair that fits.
                    for (var f = 0; f < InputCurves.Count; f++)
                    {
                        if (t >= normalParameterList2[f] && t <= normalParameterList2[f + 1])
                        {
                            var tt = (t - normalParameterList2[f]) / (normalParameterList2[f + 1] - normalParameterList2[f]);
                            interPoints.Add(Av(ptsArray[f, h, g], ptsArray[f + 1, h, g], tt));
                            break;
                        }
                    }
                    g += 1;
                }
                // One interpolated curve per piece, through its Div + 1 blended points. The point
                // list is then cleared for the next piece.
                interCrv.Add(Curve.CreateInterpolatedCurve(interPoints, Deg));
                interPoints.Clear();
            }

            // Neighbouring pieces end at the same blended points, since matching division points
            // include each piece's ends. The pieces are joined here, and the first joined curve is
            // the blended result.
            var crvs = Curve.JoinCurves(interCrv);

            // Exact 0 and 1 skip the blend and return the list entries themselves, not copies, so
            // a caller that changes the result changes the list.
            if (t == 0.0)
            {
                return InputCurves[0];
            }
            else
            {
                if (t == 1.0)
                {
                    return InputCurves[nCurves.Count - 1];

                }
                else
                {
                    return crvs[0];
                }
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            // Grasshopper identifies the component by this fixed id.
            get { return new Guid("d90a72e6-1a64-4d8f-971d-84e555e52aca"); }
        }

        /// <summary>
        /// Gets the exposure for this component.
        /// </summary>
        public override GH_Exposure Exposure
        {
            // Secondary exposure places the component in the second group of its panel.
            get { return GH_Exposure.secondary; }
        }
    }
}
