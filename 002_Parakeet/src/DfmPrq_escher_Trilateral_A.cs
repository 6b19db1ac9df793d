/*
 * Builds a Grasshopper component that lays equilateral triangles of side S in rows on a base
 * plane. It cuts every triangle edge into two half-edges and replaces each half-edge with a curve
 * blended from the user's curve lists. Each half-edge gets a weight from 0 to 1 from its summed
 * distance to the meta points, and TweenCurve uses that weight to blend between neighbouring
 * curves of one list, so the pattern morphs across the grid. List C1 serves edges parallel to the
 * plane's X axis, C2 the edges at 120 degrees and C3 the edges at 60 degrees, so both triangles on
 * a shared edge draw the same curve there. Output is written only when all three curve lists hold
 * at least one curve.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using Grasshopper.Kernel.Data;
using System.Collections.Generic;
using Rhino;
using Rhino.Geometry.Intersect;
using Rhino.Collections;

namespace Parakeet
{
    /// <summary>
    /// The six-half-edge loop in SolveInstance relies on every polyline in pls being a closed
    /// triangle with three segments: segment 0 along plane X, segment 1 along the 120-degree
    /// direction and segment 2 along the 60-degree direction.
    /// </summary>
    public class DfmPrq_escher_Trilateral_A : GH_Component
    {
        /// <summary>
        /// Passes the display name, nickname, description, tab and panel under which Grasshopper
        /// lists the component.
        /// </summary>
        public DfmPrq_escher_Trilateral_A()
          : base("Meta Escher Trilateral ", "MetaEscherTri", "Generates a Heterogeneous Tiling (Deformation Parquet) of Custom Curves Based on a Trilateral (Triangular) Grid [Best Known from Drawings of M.C.Escher (1898-1972)]", "Parakeet", "M.C.Escher Tilings")
        {
        }

        /// <summary>
        /// SolveInstance fetches inputs by position, so this order fixes indices 0 to 7: plane, the
        /// three curve lists, meta points, Ex, Ey and S. Reordering them means changing the GetData
        /// calls to match.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // The default plane goes through the world origin with X and Y along the world axes,
            // which is the world XY plane.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddCurveParameter("#1 Curve(s)", "C1", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            pManager.AddCurveParameter("#2 Curve(s)", "C2", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            pManager.AddCurveParameter("#3 Curve(s)", "C3", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            // With this default meta point at the origin, the weights still vary across the grid
            // when nothing is connected.
            pManager.AddPointParameter("Meta Points", "MP", "Point(s) to manipulate Pattern-Metamorphosis (Similar to Attractor Points)", GH_ParamAccess.list, new List<Point3d> { new Point3d(0, 0, 0) });
            // Each row of the tiling holds 2*Ex+1 triangles, as the grid loop below shows.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 6);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 7);
            // S is the side length of every triangle; each placed curve ends up with a chord of
            // S/2, the length of one half-edge.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            // Receives the joined curves of every triangle, in the order the triangles were
            // placed.
            pManager.AddCurveParameter("Curves", "C", "Escherized! Network of Curves [Deformation Parquet]", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            #region Check
            // Time and TimeChecking come from ArabesquePattern. When the check fails, the returned
            // message is shown as a warning and the solve stops before reading inputs, so no
            // output is set.
            Time timeCheck = new ArabesquePattern.Time();
            if (!timeCheck.TimeChecking())
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timeCheck.GetMessage());
                return;
            }
            #endregion

            #region Input Variables

            // These starting values are overwritten by GetData; the values used for unconnected
            // inputs come from the defaults in RegisterInputParams.
            Plane plane = new Plane();
            double S = 1;

            int Ex = 5;
            int Ey = 5;

            List<Point3d> pts = new List<Point3d>();

            List<Curve> inputCurve1 = new List<Curve>(), inputCurve2 = new List<Curve>(), inputCurve3 = new List<Curve>();

            // Any fetch that returns false ends the solve with no output set.
            if (!DA.GetData(0, ref plane)) { return; }
            if (!DA.GetDataList(1, inputCurve1)) { return; }
            if (!DA.GetDataList(2, inputCurve2)) { return; }
            if (!DA.GetDataList(3, inputCurve3)) { return; }
            if (!DA.GetDataList(4, pts)) { return; }
            if (!DA.GetData(5, ref Ex)) { return; }
            if (!DA.GetData(6, ref Ey)) { return; }
            if (!DA.GetData(7, ref S)) { return; }
            #endregion


            //All the points and Polylines for the customized Escher Trilateral tile
            List<Curve> output = new List<Curve>();
            // An end-cap triangle overwrites its plList slot. pls keeps every placed triangle in
            // order, so the later stages read pls.
            Polyline[,,] plList = new Polyline[Ey, Ex, 2];
            List<Polyline> pls = new List<Polyline>();

            Polyline[] shape = new Polyline[2];

            Point3d[] ptA = new Point3d[4]; //Origin-based triangle
            Point3d[] ptB = new Point3d[4]; //Duplicate Rotated at Particular Angle

            #region Trilateral Grid Points
            // Worked with S = 1 on the world XY plane: ptA is (0,0), (1,0), (0.5, 0.866) and back
            // to (0,0), an upward triangle. Repeating the first point closes the polyline so it
            // has three segments.
            ptA[0] = plane.Origin;
            ptA[1] = plane.XAxis * S + ptA[0];
            Vector3d targetA = plane.XAxis;
            // Vector3d.Rotate turns targetA in place; X rotated by 120 degrees about the plane
            // normal is (-0.5, 0.866), which puts ptA[2] above the middle of the base.
            targetA.Rotate((Math.PI * 120) / 180, plane.ZAxis);
            ptA[2] = ptA[1] + targetA * S;
            ptA[3] = ptA[0];

            // With S = 1, ptB is the downward triangle (1.5, 0.866), (0.5, 0.866), (1, 0). Its
            // segment 1 runs over pA's segment 1 in the opposite direction, and its segment 0 is
            // the top edge along X.
            Vector3d targetB = plane.XAxis;
            targetB.Rotate((Math.PI * 60) / 180, plane.ZAxis);
            ptB[0] = ptA[1] + targetB * S;
            ptB[1] = ptA[2];
            ptB[2] = ptA[1];
            ptB[3] = ptA[1] + targetB * S;

            //The first two trilateral tiles
            Polyline pA = new Polyline(ptA);
            Polyline pB = new Polyline(ptB);

            shape[0] = pA;
            shape[1] = pB;
            #endregion

            #region 2D Tiling Matrix (All the Points for the Entire Tiling Network)
            // Rows step by S*sin 60 (0.866*S) along plane Y, and odd rows shift by S/2 along X so
            // their triangles interlock with the row below. Each row gives 2*Ex+1 triangles, so Ex
            // = 6 and Ey = 7 place 7*13 = 91.
            for (int i = 0; i < Ey; i++)
            {
                for (int j = 0; j < Ex; j++)
                {
                    if (i % 2 == 0)
                    {
                        // In even rows, cell j starts j*S along X, and its pA and pB together form
                        // a rhombus.
                        Vector3d move = plane.XAxis * j * S + plane.YAxis * Math.Sin(Math.PI * 60 / 180) * i * S;

                        plList[i, j, 0] = shape[0].Duplicate();
                        Transform transform0 = Transform.Translation(move);
                        plList[i, j, 0].Transform(transform0);
                        pls.Add(plList[i, j, 0]);

                        plList[i, j, 1] = shape[1].Duplicate();
                        Transform transform1 = Transform.Translation(move);
                        plList[i, j, 1].Transform(transform1);
                        pls.Add(plList[i, j, 1]);

                        // The last pB of an even row leaves a notch at the right end, so one more
                        // upward triangle is placed a step further right.
                        if (j == Ex - 1)
                        {
                            Vector3d moveEnd = move + plane.XAxis * S;
                            plList[i, j, 0] = shape[0].Duplicate();
                            Transform transform0End = Transform.Translation(moveEnd);
                            plList[i, j, 0].Transform(transform0End);
                            pls.Add(plList[i, j, 0]);
                        }
                    }
                    if (i % 2 == 1)
                    {
                        Vector3d move = plane.XAxis * j * S + plane.XAxis * 0.5 * S + plane.YAxis * Math.Sin(Math.PI * 60 / 180) * i * S;
                        // The half-step shift leaves a gap at the left end of odd rows, so a
                        // downward triangle is placed one step further left before the first pair.
                        if (j == 0)
                        {
                            Vector3d moveEnd = move + plane.XAxis * -S;
                            plList[i, j, 0] = shape[1].Duplicate();
                            Transform transform0End = Transform.Translation(moveEnd);
                            plList[i, j, 0].Transform(transform0End);
                            pls.Add(plList[i, j, 0]);

                        }
                        plList[i, j, 0] = shape[0].Duplicate();
                        Transform transform0 = Transform.Translation(move);
                        plList[i, j, 0].Transform(transform0);
                        pls.Add(plList[i, j, 0]);

                        plList[i, j, 1] = shape[1].Duplicate();
                        Transform transform1 = Transform.Translation(move);
                        plList[i, j, 1].Transform(transform1);
                        pls.Add(plList[i, j, 1]);
                    }
                }
            }
            #endregion

            #region Preparation for Metamorphosis

            // Each triangle's three segments are halved, giving six half-edges per triangle in
            // polyline order: 0 and 1 on segment 0, 2 and 3 on segment 1, 4 and 5 on segment 2.
            // Line.PointAt takes a normalized parameter, so 0.5 is the segment midpoint. A shared
            // edge appears twice, once for each neighbouring triangle, running in opposite
            // directions.
            Line[,] grids = new Line[pls.Count, 6];

            for (int i = 0; i < pls.Count; i++)
            {
                grids[i, 0] = new Line(pls[i].GetSegments()[0].PointAt(0), pls[i].GetSegments()[0].PointAt(0.5));
                grids[i, 1] = new Line(pls[i].GetSegments()[0].PointAt(0.5), pls[i].GetSegments()[0].PointAt(1));
                grids[i, 2] = new Line(pls[i].GetSegments()[1].PointAt(0), pls[i].GetSegments()[1].PointAt(0.5));
                grids[i, 3] = new Line(pls[i].GetSegments()[1].PointAt(0.5), pls[i].GetSegments()[1].PointAt(1));
                grids[i, 4] = new Line(pls[i].GetSegments()[2].PointAt(0), pls[i].GetSegments()[2].PointAt(0.5));
                grids[i, 5] = new Line(pls[i].GetSegments()[2].PointAt(0.5), pls[i].GetSegments()[2].PointAt(1));
            }

            #endregion

            #region Attractor Points, Distance, t-Parameter

            //If Meta Points list is Empty, Make one at the World Origin
            if (pts.Count < 1)
            {
                pts.Add(new Point3d(0, 0, 0));
            }

            // distance holds, for each half-edge, the sum of distances from every meta point to
            // the half-edge's midpoint. distancePercent holds that sum rescaled to 0..1, and it
            // becomes the tween parameter.
            double[,] distance = new double[pls.Count, 6];
            double[,] distancePercent = new double[pls.Count, 6];

            #region Distance
            for (int n = 0; n < pls.Count; n++)
            {
                for (int m = 0; m < 6; m++)
                {
                    double tmpDist = 0;
                    foreach (Point3d pt in pts)
                    {
                        // Summing means a half-edge close to the meta points gets a small sum and
                        // so a weight near 0, which selects the start of each curve list. With
                        // points at (0,0) and (4,0), a midpoint at (2,0) gets 2+2 = 4 and one at
                        // (0,3) gets 3+5 = 8.
                        tmpDist += pt.DistanceTo(grids[n, m].PointAt(0.5));
                    }
                    distance[n, m] = tmpDist;
                }
            }
            #endregion

            #region Search MaxValue and MinValue in Distance
            // Min and max start from the first half-edge and are then updated over all pls.Count*6
            // values.
            double maxDist = distance[0, 0];
            double minDist = distance[0, 0];

            for (int i = 0; i < pls.Count; i++)
            {
                for (int j = 0; j < 6; j++)
                {
                    if (distance[i, j] > maxDist)
                    {
                        maxDist = distance[i, j];
                    }
                    if (distance[i, j] < minDist)
                    {
                        minDist = distance[i, j];
                    }
                }
            }
            #endregion

            #region Normalize Distance (0~1)
            double totalDist = maxDist - minDist;

            for (int i = 0; i < pls.Count; i++)
            {
                for (int j = 0; j < 6; j++)
                {
                    // Maps the nearest half-edge to 0 and the farthest to 1; for distances 2, 5
                    // and 8 the results are 0, 0.5 and 1. When every distance is equal, all get 0.
                    distancePercent[i, j] = maxDist == minDist ? 0 : (distance[i, j] - minDist) / (maxDist - minDist);
                }
            }
            #endregion

            #endregion

            #region Metamorphosis
            // Unless every list has at least one curve, nothing is written and the Curves output
            // stays empty.
            if (inputCurve1.Count > 0 && inputCurve2.Count > 0 && inputCurve3.Count > 0)
            {
                List<Curve> crvA = new List<Curve>();
                List<Curve> crvB = new List<Curve>();

                // TweenCurve blends between neighbouring curves and needs at least two. A single
                // curve is listed twice, so every weight gives that same curve shape.
                if (inputCurve1.Count == 1)
                {
                    inputCurve1.Add(inputCurve1[0]);
                }
                if (inputCurve2.Count == 1)
                {
                    inputCurve2.Add(inputCurve2[0]);
                }
                if (inputCurve3.Count == 1)
                {
                    inputCurve3.Add(inputCurve3[0]);
                }

                #region Align Each Curves to Target Position

                #region Curve1 Loading
                // Each curve is copied or rebuilt, then scaled so its start-to-end chord equals S.
                // The copies replace the list contents, so the reversal and domain changes
                // TweenCurve makes never reach the user's input curves.
                foreach (Curve crv in inputCurve1)
                {
                    Curve[] cur = new Curve[2];
                    //Check Whether Input Curves are line with 3 nodes -> Turn them into PolyLine with 4 nodes (Because Polyline Actually has 4 points on it)
                    if (crv.Degree == 1 && crv.ToNurbsCurve().GrevillePoints().Count == 3)
                    {
                        // TweenCurve collects only the end points of segments that touch neither
                        // end of a curve. A two-segment polyline a-b-c has no such segment. The
                        // rebuilt a-mid-b-c has the middle segment from the new midpoint to the
                        // original middle vertex, and both of those points become split
                        // parameters.
                        Point3d a = crv.ToNurbsCurve().GrevillePoints()[0];
                        Point3d b = (crv.ToNurbsCurve().GrevillePoints()[0] + crv.ToNurbsCurve().GrevillePoints()[1]) / 2;
                        Point3d c = crv.ToNurbsCurve().GrevillePoints()[1];
                        Point3d d = crv.ToNurbsCurve().GrevillePoints()[2];

                        List<Point3d> nodes = new List<Point3d>() { a, b, c, d };
                        PolylineCurve pl = new PolylineCurve(nodes);
                        cur[0] = pl.ToNurbsCurve();
                    }
                    else
                    {
                        cur[0] = crv.DuplicateCurve();
                    }

                    // Example: ends 4 apart with S = 1 give factor 0.25, so the chord becomes 1.
                    double length = cur[0].PointAtStart.DistanceTo(cur[0].PointAtEnd);
                    double factor = S / length;
                    // Scaling is done about the world origin and changes a copy of the input
                    // curve when it is not replaced by the polyline rebuild.
                    cur[0].Scale(factor);
                    crvA.Add(cur[0]);
                }
                inputCurve1.Clear();
                inputCurve1.AddRange(crvA);
                crvA.Clear();
                #endregion

                #region Curve2 Loading
                // Same loading as for C1, with crvB collecting the results.
                foreach (Curve crv in inputCurve2)
                {
                    Curve[] cur = new Curve[1];
                    //Check Whether Input Curves are line with 3 nodes -> Turn them into PolyLine with 4 nodes (Because Polyline Actually has 4 points on it)
                    if (crv.Degree == 1 && crv.ToNurbsCurve().GrevillePoints().Count == 3)
                    {
                        Point3d a = crv.ToNurbsCurve().GrevillePoints()[0];
                        Point3d b = (crv.ToNurbsCurve().GrevillePoints()[0] + crv.ToNurbsCurve().GrevillePoints()[1]) / 2;
                        Point3d c = crv.ToNurbsCurve().GrevillePoints()[1];
                        Point3d d = crv.ToNurbsCurve().GrevillePoints()[2];

                        List<Point3d> nodes = new List<Point3d>() { a, b, c, d };
                        PolylineCurve pl = new PolylineCurve(nodes);
                        cur[0] = pl.ToNurbsCurve();
                    }
                    else
                    {
                        cur[0] = crv.DuplicateCurve();
                    }

                    double length = cur[0].PointAtStart.DistanceTo(cur[0].PointAtEnd);
                    double factor = S / length;
                    cur[0].Scale(factor);
                    crvB.Add(cur[0]);
                }
                inputCurve2.Clear();
                inputCurve2.AddRange(crvB);
                crvB.Clear();
                #endregion

                #region Curve3 Loading
                // C3 reuses crvA, which was cleared after C1. It has to be cleared again at the
                // end because crvA later collects the joined output.
                foreach (Curve crv in inputCurve3)
                {
                    Curve[] cur = new Curve[1];
                    //Check Whether Input Curves are line with 3 nodes -> Turn them into PolyLine with 4 nodes (Because Polyline Actually has 4 points on it)

                    if (crv.Degree == 1 && crv.ToNurbsCurve().GrevillePoints().Count == 3)
                    {
                        Point3d a = crv.ToNurbsCurve().GrevillePoints()[0];
                        Point3d b = (crv.ToNurbsCurve().GrevillePoints()[0] + crv.ToNurbsCurve().GrevillePoints()[1]) / 2;
                        Point3d c = crv.ToNurbsCurve().GrevillePoints()[1];
                        Point3d d = crv.ToNurbsCurve().GrevillePoints()[2];

                        List<Point3d> nodes = new List<Point3d>() { a, b, c, d };
                        PolylineCurve pl = new PolylineCurve(nodes);
                        cur[0] = pl.ToNurbsCurve();
                    }
                    else
                    {
                        cur[0] = crv.DuplicateCurve();
                    }

                    double length = cur[0].PointAtStart.DistanceTo(cur[0].PointAtEnd);
                    double factor = S / length;
                    cur[0].Scale(factor);
                    crvA.Add(cur[0]);
                }
                inputCurve3.Clear();
                inputCurve3.AddRange(crvA);
                crvA.Clear();
                #endregion

                #endregion

                #region Take Max-Length Curve of All Input Curves as TWEEN CURVE FRAME
                // These are arc lengths after scaling. Only the longest curve of each list is
                // used, and only for its plane.
                double[] inputCurve1Len = new double[inputCurve1.Count];

                for (int i = 0; i < inputCurve1.Count; i++)
                {
                    inputCurve1Len[i] = inputCurve1[i].GetLength();
                }
                Curve[] inputCurveArray1 = inputCurve1.ToArray();
                Array.Sort(inputCurve1Len, inputCurveArray1); //Sorting Curves from min-length to max-length
                //By using Array.Sort(KeyArray, ItemArray); , we turn the list(ItemArray) Automatically based on the Sorting Order of the Key Array. 

                int idx1 = inputCurve1.Count - 1; //Longest Curve will be the last index of the Sorted List

                Plane plA;
                // plA's normal is used only as the axis that turns a C1 tween's chord direction
                // into its source frame's Y axis, so it decides which side of the chord counts as
                // +Y.
                inputCurveArray1[idx1].ToNurbsCurve().TryGetPlane(out plA);


                double[] inputCurve2Len = new double[inputCurve2.Count];
                for (int i = 0; i < inputCurve2.Count; i++)
                {
                    inputCurve2Len[i] = inputCurve2[i].GetLength();
                }
                Curve[] inputCurveArray2 = inputCurve2.ToArray();
                Array.Sort(inputCurve2Len, inputCurveArray2); //Sorting Curves from min-length to max-length
                                                              //By using Array.Sort(KeyArray, ItemArray); , we turn the list(ItemArray) Automatically based on the Sorting Order of the Key Array. 

                int idx2 = inputCurve2.Count - 1; //Longest Curve will be the last index of the Sorted List

                Plane plB;
                inputCurveArray2[idx2].ToNurbsCurve().TryGetPlane(out plB);

                double[] inputCurve3Len = new double[inputCurve3.Count];
                for (int i = 0; i < inputCurve3.Count; i++)
                {
                    inputCurve3Len[i] = inputCurve3[i].GetLength();
                }
                Curve[] inputCurveArray3 = inputCurve3.ToArray();
                Array.Sort(inputCurve3Len, inputCurveArray3); //Sorting Curves from min-length to max-length
                                                              //By using Array.Sort(KeyArray, ItemArray); , we turn the list(ItemArray) Automatically based on the Sorting Order of the Key Array. 

                int idx3 = inputCurve3.Count - 1; //Longest Curve will be the last index of the Sorted List

                Plane plC;
                inputCurveArray3[idx3].ToNurbsCurve().TryGetPlane(out plC);

                #endregion

                #region Tween and Tranform based on Distance Percentage
                List<Curve> dplmCrvs = new List<Curve>();

                // Each triangle produces six placed curves, A to F, one per half-edge. A and B
                // take their weights from half-edges 0 and 1 and blend list C1; C and D use C2; E
                // and F use C3.
                for (int i = 0; i < pls.Count; i++)
                {
                    List<Line> lines = new List<Line>();
                    List<Curve> aligned_Crv = new List<Curve>();

                    lines.Add(grids[i, 0]);
                    lines.Add(grids[i, 1]);
                    lines.Add(grids[i, 2]);
                    lines.Add(grids[i, 3]);
                    lines.Add(grids[i, 4]);
                    lines.Add(grids[i, 5]);

                    #region Tween Curve for Target Line[A]
                    // The tween's chord is rescaled to S/2, the half-edge length. The source frame
                    // sits at the curve's start with X along its chord, and the target frame sits
                    // at the half-edge start with X along the half-edge. PlaneToPlane therefore
                    // puts the curve's start on the triangle vertex and its end on the edge
                    // midpoint. Plane unitizes its axes, so the two lengths must already match for
                    // the ends to meet.
                    Curve crv0 = TweenCurve(inputCurve1, distancePercent[i, 0], 6, 3);
                    double length0 = crv0.PointAtStart.DistanceTo(crv0.PointAtEnd);
                    double factor0 = S / 2 / length0;
                    crv0.Scale(factor0);
                    Vector3d xAxisA0 = new Vector3d(crv0.PointAtEnd - crv0.PointAtStart);
                    Vector3d yAxisA0 = new Vector3d(xAxisA0);
                    yAxisA0.Rotate(Math.PI / 2, plA.ZAxis);
                    Plane planeA0 = new Plane(crv0.PointAtStart, xAxisA0, yAxisA0);

                    Vector3d xAxisTA0 = new Vector3d(lines[0].To - lines[0].From);
                    Vector3d yAxisTA0 = new Vector3d(xAxisTA0);
                    yAxisTA0.Rotate(Math.PI / 2, plane.ZAxis);
                    Plane targetPlaneA0 = new Plane(lines[0].From, xAxisTA0, yAxisTA0);

                    Curve transCrv0 = crv0.DuplicateCurve();
                    Transform transformA0 = Transform.PlaneToPlane(planeA0, targetPlaneA0);
                    transCrv0.Transform(transformA0);
                    aligned_Crv.Add(transCrv0);
                    dplmCrvs.Add(transCrv0);
                    #endregion

                    #region Tween Curve for Target Line[B]

                    Curve crv1 = TweenCurve(inputCurve1, distancePercent[i, 1], 6, 3);
                    double length1 = crv1.PointAtStart.DistanceTo(crv1.PointAtEnd);
                    double factor1 = S / 2 / length1;
                    crv1.Scale(factor1);
                    Vector3d xAxisA1 = new Vector3d(crv1.PointAtEnd - crv1.PointAtStart);
                    Vector3d yAxisA1 = new Vector3d(xAxisA1);
                    yAxisA1.Rotate(Math.PI / 2, plA.ZAxis);
                    Plane planeA1 = new Plane(crv1.PointAtStart, xAxisA1, yAxisA1);

                    // Odd half-edges are entered backwards: the frame starts at lines[1].To, the
                    // segment's end vertex, and points back toward the midpoint. Both halves of an
                    // edge thus run vertex-to-midpoint. The neighbouring triangle, whose copy of
                    // the edge runs the other way, builds the same frames with the same weight and
                    // list.
                    Vector3d xAxisTA1 = new Vector3d(lines[1].From - lines[1].To);
                    Vector3d yAxisTA1 = new Vector3d(xAxisTA1);
                    yAxisTA1.Rotate(Math.PI / 2, plane.ZAxis);
                    Plane targetPlaneA1 = new Plane(lines[1].To, xAxisTA1, yAxisTA1);

                    Curve transCrv1 = crv1.DuplicateCurve();
                    Transform transformA1 = Transform.PlaneToPlane(planeA1, targetPlaneA1);
                    transCrv1.Transform(transformA1);
                    aligned_Crv.Add(transCrv1);
                    #endregion

                    #region Tween Curve for Target Line[C]
                    Curve crv2 = TweenCurve(inputCurve2, distancePercent[i, 2], 6, 3);
                    double length2 = crv2.PointAtStart.DistanceTo(crv2.PointAtEnd);
                    double factor2 = S / 2 / length2;
                    crv2.Scale(factor2);
                    Vector3d xAxisB2 = new Vector3d(crv2.PointAtEnd - crv2.PointAtStart);
                    Vector3d yAxisB2 = new Vector3d(xAxisB2);
                    yAxisB2.Rotate(Math.PI / 2, plB.ZAxis);
                    Plane planeB2 = new Plane(crv2.PointAtStart, xAxisB2, yAxisB2);

                    Vector3d xAxisTB2 = new Vector3d(lines[2].To - lines[2].From);
                    Vector3d yAxisTB2 = new Vector3d(xAxisTB2);
                    yAxisTB2.Rotate(Math.PI / 2, plane.ZAxis);
                    Plane targetPlaneB2 = new Plane(lines[2].From, xAxisTB2, yAxisTB2);

                    Curve transCrv2 = crv2.DuplicateCurve();
                    Transform transformB2 = Transform.PlaneToPlane(planeB2, targetPlaneB2);
                    transCrv2.Transform(transformB2);
                    aligned_Crv.Add(transCrv2);
                    dplmCrvs.Add(transCrv2);
                    #endregion

                    #region Tween Curve for Target Line[D]
                    Curve crv3 = TweenCurve(inputCurve2, distancePercent[i, 3], 6, 3);
                    double length3 = crv3.PointAtStart.DistanceTo(crv3.PointAtEnd);
                    double factor3 = S / 2 / length3;
                    crv3.Scale(factor3);
                    Vector3d xAxisB3 = new Vector3d(crv3.PointAtEnd - crv3.PointAtStart);
                    Vector3d yAxisB3 = new Vector3d(xAxisB3);
                    yAxisB3.Rotate(Math.PI / 2, plB.ZAxis);
                    Plane planeB3 = new Plane(crv3.PointAtStart, xAxisB3, yAxisB3);

                    Vector3d xAxisTB3 = new Vector3d(lines[3].From - lines[3].To);
                    Vector3d yAxisTB3 = new Vector3d(xAxisTB3);
                    yAxisTB3.Rotate(Math.PI / 2, plane.ZAxis);
                    Plane targetPlaneB3 = new Plane(lines[3].To, xAxisTB3, yAxisTB3);

                    Curve transCrv3 = crv3.DuplicateCurve();
                    Transform transformB3 = Transform.PlaneToPlane(planeB3, targetPlaneB3);
                    transCrv3.Transform(transformB3);
                    aligned_Crv.Add(transCrv3);
                    #endregion

                    #region Tween Curve for Target Line[E]
                    Curve crv4 = TweenCurve(inputCurve3, distancePercent[i, 4], 6, 3);
                    double length4 = crv4.PointAtStart.DistanceTo(crv4.PointAtEnd);
                    double factor4 = S / 2 / length4;
                    crv4.Scale(factor4);
                    Vector3d xAxisC4 = new Vector3d(crv4.PointAtEnd - crv4.PointAtStart);
                    Vector3d yAxisC4 = new Vector3d(xAxisC4);
                    yAxisC4.Rotate(Math.PI / 2, plC.ZAxis);
                    Plane planeC4 = new Plane(crv4.PointAtStart, xAxisC4, yAxisC4);

                    Vector3d xAxisTC4 = new Vector3d(lines[4].To - lines[4].From);
                    Vector3d yAxisTC4 = new Vector3d(xAxisTC4);
                    yAxisTC4.Rotate(Math.PI / 2, plane.ZAxis);
                    Plane targetPlaneC4 = new Plane(lines[4].From, xAxisTC4, yAxisTC4);

                    Curve transCrv4 = crv4.DuplicateCurve();
                    Transform transformC4 = Transform.PlaneToPlane(planeC4, targetPlaneC4);
                    transCrv4.Transform(transformC4);
                    aligned_Crv.Add(transCrv4);
                    dplmCrvs.Add(transCrv4);
                    #endregion

                    #region Tween Curve for Target Line[F]
                    Curve crv5 = TweenCurve(inputCurve3, distancePercent[i, 5], 6, 3);
                    double length5 = crv5.PointAtStart.DistanceTo(crv5.PointAtEnd);
                    double factor5 = S / 2 / length5;
                    crv5.Scale(factor5);
                    Vector3d xAxisC5 = new Vector3d(crv5.PointAtEnd - crv5.PointAtStart);
                    Vector3d yAxisC5 = new Vector3d(xAxisC5);
                    yAxisC5.Rotate(Math.PI / 2, plC.ZAxis);
                    Plane planeC5 = new Plane(crv5.PointAtStart, xAxisC5, yAxisC5);

                    Vector3d xAxisTC5 = new Vector3d(lines[5].From - lines[5].To);
                    Vector3d yAxisTC5 = new Vector3d(xAxisTC5);
                    yAxisTC5.Rotate(Math.PI / 2, plane.ZAxis);
                    Plane targetPlaneC5 = new Plane(lines[5].To, xAxisTC5, yAxisTC5);

                    Curve transCrv5 = crv5.DuplicateCurve();
                    Transform transformC5 = Transform.PlaneToPlane(planeC5, targetPlaneC5);
                    transCrv5.Transform(transformC5);
                    aligned_Crv.Add(transCrv5);
                    #endregion

                    // The six curves meet at the three vertices and three midpoints, so joining
                    // normally gives one closed outline per triangle. Every piece JoinCurves
                    // returns is collected.
                    crvA.AddRange(Curve.JoinCurves(aligned_Crv));
                    aligned_Crv.Clear();
                    lines.Clear();

                }
                #endregion
                // Only crvA reaches the output.
                DA.SetDataList(0, crvA);

            }
            #endregion
        }

        #region Methods

        #region Self Intersection
        /// <summary>
        /// Sets x's domain to 0..1 on the caller's curve. It then cuts x at both ParameterA and
        /// ParameterB of each self-intersection event found with tolerance 0.01, in the order the
        /// events are reported, between the end parameters 0 and 1. Pieces that come out closed,
        /// such as small loops, are dropped, and the remaining pieces are joined.
        /// </summary>
        public List<Curve> SelfCrv(Curve x)
        {
            x.Domain = new Interval(0, 1);
            List<double> ParamsA = new List<double>();
            List<Curve> crvSegmentA = new List<Curve>();
            List<Curve> crvSegmentA1 = new List<Curve>();
            List<Curve> crvSegmentA2 = new List<Curve>();

            CurveIntersections curveselfA = Intersection.CurveSelf(x, 0.01);

            ParamsA.Add(0);
            for (int i = 0; i < curveselfA.Count; i++)
            {
                ParamsA.Add(curveselfA[i].ParameterA);
                ParamsA.Add(curveselfA[i].ParameterB);
            }
            ParamsA.Add(1);

            for (int i = 0; i < ParamsA.Count - 1; i++)
            {
                crvSegmentA.Add(x.Trim(ParamsA[i], ParamsA[i + 1]));
            }

            for (int i = 0; i < crvSegmentA.Count; i++)
            {
                if (!crvSegmentA[i].IsClosed) // do not take' closed curves' 
                {
                    crvSegmentA1.Add(crvSegmentA[i]);
                }
            }

            crvSegmentA2.AddRange(Curve.JoinCurves(crvSegmentA1));

            return crvSegmentA2;
        }
        #endregion


        #region Round Function
        /// <summary>
        /// Rounds Number to the nearest multiple of Scope: 7.3 with scope 0.5 gives 14.6, rounded
        /// to 15, so 7.5. Math.Round rounds halves to even by default, so 0.25 with scope 0.5 gives
        /// 0.5, then 0, so 0.
        /// </summary>
        public double Round(double Number, double Scope)
        {
            double a = Number / Scope;
            double b = Math.Round(a);
            double c = Scope * (b);
            return c;
        }
        #endregion


        #region Bi-Lateral LERP Function
        //Linear Interpolation Function for two Point3d 

        public Point3d Av(Point3d a, Point3d b, double t)
        {
            // Weights a by 1 - t and b by t: t = 0 returns a, t = 1 returns b, and t = 0.25 lands
            // a quarter of the way from a to b. TweenCurve uses it to blend matching sample points
            // of neighbouring curves.
            Point3d m = ((1 - t) * a) + (t * b);
            return m;
        }
        #endregion

        #region Tween Curve
        /// <summary>
        /// Blends a curve list at t in 0..1, with curve k of N placed at t = k/(N-1). Each curve is
        /// cut into matching pieces, and each piece is sampled at Div+1 points. Matching samples of
        /// the two curves around t are blended, a degree-Deg curve is passed through each piece's
        /// blended points, and the pieces are joined. It changes the caller's list and curves in
        /// place: it may reverse them, sets their domains to 0..1 and refills InputCurves.
        /// </summary>
        public Curve TweenCurve(List<Curve> InputCurves, double t, int Div, int Deg)
        {
            List<Curve> swapCrv = new List<Curve>();
            for (int i = 0; i < InputCurves.Count; i++)
            {
                // A curve whose end lies nearer the first curve's start than its own start does is
                // reversed, so all curves run the same way before samples are matched. rev is the
                // list entry itself, so the reversal is kept. Curve 0 is measured against itself
                // and is never reversed.
                if (InputCurves[0].PointAtStart.DistanceTo(InputCurves[i].PointAtStart) > InputCurves[0].PointAtStart.DistanceTo(InputCurves[i].PointAtEnd))
                {
                    Curve rev = InputCurves[i];
                    rev.Reverse();
                    swapCrv.Add(rev);
                }
                else
                {
                    swapCrv.Add(InputCurves[i]);
                }
            }
            InputCurves.Clear();
            InputCurves.AddRange(swapCrv);
            swapCrv.Clear();

            List<Curve> crvs = new List<Curve>();
            foreach (Curve c in InputCurves)
            {
                // With every domain set to 0..1, the ClosestPoint parameters and the even split
                // parameters below can be compared across curves.
                c.Domain = new Interval(0, 1);
                crvs.Add(c);
            }

            HashSet<double> pt_Params = new HashSet<double>();
            List<double> pt_ParamsList = new List<double>();

            foreach (Curve c in crvs)
            {
                List<Curve> segment = new List<Curve>();
                segment.AddRange(c.DuplicateSegments());
                HashSet<Point3d> points = new HashSet<Point3d>();

                // Only segments touching neither end of the curve give their end points. For a
                // polyline p0-p1-p2-p3-p4 this collects p1, p2 and p3, and a curve with one or two
                // segments gives none. Point comparison here is exact equality.
                foreach (Curve c_segment in segment)
                {
                    if (c_segment.PointAtStart != c.PointAtStart && c_segment.PointAtEnd != c.PointAtStart && c_segment.PointAtStart != c.PointAtEnd && c_segment.PointAtEnd != c.PointAtEnd)
                    {
                        points.Add(c_segment.PointAtStart);
                        points.Add(c_segment.PointAtEnd);
                    }
                }

                foreach (Point3d p in points)
                {
                    c.ClosestPoint(p, out double pa);
                    // All curves share one HashSet of parameters, so a value found on several
                    // curves is kept once, and every multi-segment curve is later split at the
                    // union.
                    pt_Params.Add(pa);
                }
                segment.Clear();
                points.Clear();
            }

            pt_ParamsList.AddRange(pt_Params);
            double[] ParamsArray = pt_ParamsList.ToArray();
            Array.Sort(ParamsArray);

            Curve[,] crvArray = new Curve[crvs.Count, ParamsArray.Length + 1];
            List<double> Params = new List<double>();
            // Curves with a single segment are split at even parameters from 0 up to at most 1, in
            // steps of 1/(n+1), where n is the number of collected parameters. For n = 2 the steps
            // are 1/3, which gives such a curve as many pieces as a polyline split at two
            // parameters.
            for (double p = 0; p <= 1; p += 1.0 / (ParamsArray.Length + 1))
            {
                Params.Add(p);
            }

            // Piece j of each curve goes in column j so it can be blended with piece j of the next
            // curve. A curve with more than one segment is split at the shared parameters; any
            // other curve is split at the even ones.
            for (int i = 0; i < crvs.Count; i++)
            {
                List<Curve> tmp = new List<Curve>();
                if (crvs[i].DuplicateSegments().Length > 1)
                {
                    tmp.AddRange(crvs[i].Split(ParamsArray));

                    int count = 0;
                    while (count < tmp.Count)
                    {
                        crvArray[i, count] = tmp[count];
                        count++;
                    }
                }
                else
                {
                    tmp.AddRange(crvs[i].Split(Params));
                    int count = 0;
                    while (count < tmp.Count)
                    {
                        crvArray[i, count] = tmp[count];
                        count++;
                    }
                }

                tmp.Clear();
            }

            Point3d[,,] PointArray = new Point3d[crvs.Count, ParamsArray.Length + 1, Div + 1];

            for (int i = 0; i < crvs.Count; i++)
            {
                int ArrayRange;
                // A closed curve is sampled over one piece index fewer than an open one.
                if (crvs[i].IsClosed)
                {
                    ArrayRange = ParamsArray.Length - 1;
                }
                else
                {
                    ArrayRange = ParamsArray.Length;
                }
                for (int j = 0; j <= ArrayRange; j++)
                {
                    Point3d[] segmentPt = new Point3d[Div + 1];
                    // DivideByCount with ends included returns Div + 1 points, 7 for the Div of 6
                    // that SolveInstance passes, and the first and last of them are the piece's
                    // end points.
                    crvArray[i, j].DivideByCount(Div, true, out segmentPt);
                    int counter = 0;
                    while (counter <= Div)
                    {
                        PointArray[i, j, counter] = segmentPt[counter];
                        counter++;
                    }
                }

            }

            List<double> Clamp = new List<double>();
            // Clamp holds each curve's position on the t axis: 3 curves give 0, 0.5 and 1; 2
            // curves give 0 and 1.
            double crvSpace = InputCurves.Count - 1;
            for (int split = 0; split <= crvSpace; split++)
            {
                Clamp.Add(split / crvSpace);
            }

            List<Point3d> pls = new List<Point3d>();
            List<Curve> tweenCurve = new List<Curve>();

            for (int j = 0; j <= ParamsArray.Length; j++)
            {
                for (int k = 0; k <= Div; k++)
                {
                    for (int i = 0; i < InputCurves.Count; i++)
                    {
                        // The first interval containing t wins, so a t on a shared boundary takes
                        // the earlier pair with tp = 1. Example with 3 curves and t = 0.8: the
                        // interval 0.5..1 gives tp = 0.6, so each point lies 60 percent of the way
                        // from curve 1 to curve 2. Because t lies in 0..1, the break comes before
                        // i + 1 passes the last curve.
                        if (t >= Clamp[i] && t <= Clamp[i + 1])
                        {
                            double tp = (t - Clamp[i]) / (Clamp[i + 1] - Clamp[i]);

                            pls.Add(Av(PointArray[i, j, k], PointArray[i + 1, j, k], tp));
                            break;
                        }
                    }
                }
                // The blend averages absolute point positions, so the result lies between the
                // source curves. SolveInstance uses only its shape, because it moves the curve
                // onto a new frame afterwards.
                tweenCurve.Add(Curve.CreateInterpolatedCurve(pls, Deg));
                pls.Clear();
            }

            Curve[] JoinCurve = Curve.JoinCurves(tweenCurve);

            //Outside Boundary Setting
            if (t == 0)
            {
                // At t = 0 or 1 the blend is discarded and a copy of the first or last curve,
                // already reoriented and given domain 0..1, is returned. Otherwise only the first
                // joined piece is returned.
                return InputCurves[0].DuplicateCurve();
            }
            else if (t == 1)
            {
                return InputCurves[crvs.Count - 1].DuplicateCurve();
            }
            else
            {
                return JoinCurve[0];
            }
        }
        #endregion
        #endregion

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                 // The icon image is read from the assembly's embedded resources.
                 return Properties.Resources.DEF_ESH03;
            }
        }
        /// <summary>
        /// secondary places the component in the second group of its panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        /// <summary>
        /// Grasshopper identifies the component in saved definitions by this GUID, so it must stay
        /// the same.
        /// </summary>
        public override Guid ComponentGuid
        { get { return new Guid("022edc1f-2233-40e0-a483-c1ffbe225160"); } }
    }
}
