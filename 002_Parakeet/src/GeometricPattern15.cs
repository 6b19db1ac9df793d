/*
 * Builds Truchet-style patterns. On every polyline cell it places evenly spaced points on each
 * edge, pairs them at random, and joins each pair with a curve that leaves and enters along the
 * edges' inward normals. SolveInstance handles the cells in turn, collecting the points (Pts0) and
 * their inward unit normals (Pts0i) in the same order. It then walks the point indices upward: the
 * lowest unvisited index takes a random later partner from a pool narrowed by the Orientation
 * (parity) and Self Intersection (nesting limit) options. Each pair adds a bulging curve to
 * Pattern and a straight line to NewCrvs, and isParallel picks the bulge rule.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;
using System.Linq;

namespace Parakeet
{
    public class GeometricPattern15 : GH_Component
    {
        public GeometricPattern15()
          : base("Pattern Genotype O", "PatternGenO",
              @"a Method of Generating Patterns on Custom Cells (Hint: Works Best with Cells from Parakeet’s “Tiling” Category)  
 
 [Truchet Pattern ]", "Parakeet", "Pattern Generation")
        { }

        // Inputs
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter(
                "Base Polylines", "B", "Base Polylines (Cells)",
                GH_ParamAccess.list);
            pManager.AddBooleanParameter(
                "Orientation", "O", "if  'True' Input's orientation is reserevd ",
                GH_ParamAccess.item, true);
            pManager.AddBooleanParameter(
                "Prune", "P", "if  'True', Resualting Pattern is pruned.",
                GH_ParamAccess.item, true);
            pManager.AddBooleanParameter(
                "Self Intersection", "SI", "if  'True', attempts to create a non-self intersecting pattern",
                GH_ParamAccess.item, true);
            pManager.AddIntegerParameter(
                "Step Number", "N", "Number of Steps on each Edge",
                GH_ParamAccess.item, 1);
            pManager.AddNumberParameter(
                "Bulge Factor", "Bf", "Bulge factor",
                GH_ParamAccess.item, 0.25);
            pManager.AddIntegerParameter(
                "Degree", "D", "Curves' Degree",
                GH_ParamAccess.item, 2);
            pManager.AddIntegerParameter(
            "Seed", "S", "Seed: an Integer Number for Shuffling",
                GH_ParamAccess.item, 5);



        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter(
                "Pattern", "P", "Pattern [Truchet Curves]",
                GH_ParamAccess.list);

            pManager.AddCurveParameter(
               "Linear Pattern", "LP", "Pattern [Truchet Curves], Linear Representation",
               GH_ParamAccess.list);
            // Hides the linear output's viewport preview; its data is still set.
            pManager.HideParameter(1);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time Time = new Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
            }
            else
            {

                bool Ros = true;
                bool pru = true, self = true;
                int SN = 1;
                double BF = .25;
                int Deg = 2;

                int seed = 5;
                List<Curve> cells = new List<Curve> { };

                // Any input that cannot be read ends the solve before either output is set.
                if (!DA.GetDataList(0, cells)) return;
                if (!DA.GetData(1, ref Ros)) return;
                if (!DA.GetData(2, ref pru)) return;
                if (!DA.GetData(3, ref self)) return;
                if (!DA.GetData(4, ref SN)) return;

                if (!DA.GetData(5, ref BF)) return;
                if (!DA.GetData(6, ref Deg)) return;

                if (!DA.GetData(7, ref seed)) return;

                // Pattern and NewCrvs collect results across all cells, so both outputs are flat
                // lists covering every cell.
                List<Curve> NewCrvs = new List<Curve>();
                List<Curve> Pattern = new List<Curve>();
                for (int j = 0; j < cells.Count; j++)
                {
                    Curve crv = cells[j];
                    List<Curve> Crvs = new List<Curve>();
                    List<Point3d> Pts0 = new List<Point3d> { };
                    List<Vector3d> Pts0i = new List<Vector3d> { };
                    Crvs.AddRange(crv.DuplicateSegments());
                    // A cell that is not a polyline is skipped and adds nothing to either output.
                    if (!crv.TryGetPolyline(out Polyline polyline)) continue;
                    Point3d Center = polyline.CenterPoint();
                    // d = SN + 1 splits each edge into d equal parts, giving SN interior points
                    // per edge: SN = 1 puts one point at each midpoint, SN = 2 puts points at 1/3
                    // and 2/3.
                    int d = SN + 1;

                    for (int i = 0; i < Crvs.Count; i++)
                    {
                        Vector3d Vec0 = Crvs[i].PointAtEnd - Crvs[i].PointAtStart;

                        // The plane's X axis runs along the edge, and its Y axis is the part of
                        // (centre minus edge midpoint) perpendicular to the edge. Turning X a
                        // quarter turn about the plane's Z axis therefore lands on Y, so
                        // RotatedVec is the edge's unit normal pointing toward the centre.
                        Plane plane = new Plane(Crvs[i].PointAtStart, Vec0, Center - Crvs[i].PointAtNormalizedLength(.5));
                        Vector3d RotatedVec = Vec0;
                        RotatedVec.Rotate(Math.PI / 2, plane.ZAxis);
                        RotatedVec.Unitize();

                        // Pts0 and Pts0i stay index-aligned, and the points run edge by edge in
                        // polyline order, so index order follows the boundary around the cell.
                        for (int m = 1; m < d; m++)
                        {
                            Point3d Pt0 = Crvs[i].PointAtNormalizedLength((1.0 / d) * (m));
                            Pts0.Add(Pt0);
                            Pts0i.Add(RotatedVec);
                        }
                    }

                    //a list of the indices of all the points on the cell curve
                    List<int> Indices0 = Pts0.Select(b => Pts0.IndexOf(b)).ToList();
                    // Seeding with j + seed gives each cell its own repeatable sequence, so the
                    // same inputs rebuild the same pattern.
                    Random rnd = new Random(j + seed);


                    // SIndices is the queue of indices still to start from, Indices0 the pool of
                    // indices still free as partners, and Indices the record of used indices; the
                    // loop ends when Indices holds all of them. Keys records each joined pair as
                    // "a-b".
                    List<int> SIndices = new List<int> { };
                    SIndices.AddRange(Indices0);
                    List<int> Indices = new List<int> { }; List<string> Keys = new List<string> { }; List<int> NPtS = new List<int> { };

                    // NPtS stores the upper limits for partner indices, and CI is the limit in
                    // force. Pts0.Count stays in NPtS throughout, since each filter below keeps
                    // values above Ind0 and every index is below Pts0.Count, so NPtS[0] exists
                    // whenever it is read.
                    NPtS.Add(Pts0.Count);
                    int CI = Pts0.Count;
                    // Trace with 6 points and both options on. Ind0 0 takes an odd index below 6,
                    // say 3, so CI = 3. Ind0 1 must take an even index in (1,3), which is 2, so CI
                    // = 2. Ind0 4 is not below 2, so CI resets to 6, the smallest stored limit
                    // above 4, and 4 takes 5. The pairs 0-3, 1-2 and 4-5 stay nested.
                    while (Indices.Count < Pts0.Count)
                    {
                        
                        int Ind0 = SIndices[0];
                        Indices.Add(Ind0);
                        SIndices.RemoveAt(0);
                        // The starting index leaves the partner pool so it cannot be picked again.
                        Indices0.Remove(Ind0);


                        int Item = 0;
                        List<int> Pools = new List<int>();
                        // With Orientation on, a partner must have the other parity. The index
                        // difference is then odd, leaving an even number of points between the two
                        // ends, so those points can pair among themselves.
                        if (Ros)
                        {

                            // Ind0 below CI means it lies inside the bracket opened by the last
                            // pair. With Self Intersection on, the partner must also stay below
                            // CI, which nests the new pair inside that one in index order.
                            if (Ind0 < CI)
                            {
                                if (Ind0 % 2 == 0)
                                {
                                    if (self)
                                        Pools = Indices0.Where(o => o < CI && o > Ind0 && o % 2 == 1).ToList();
                                    else
                                        Pools = Indices0.Where(o => o > Ind0 && o % 2 == 1).ToList();
                                }
                                else
                                {
                                    if (self)
                                        Pools = Indices0.Where(o => o < CI && o > Ind0 && o % 2 == 0).ToList();
                                    else
                                        Pools = Indices0.Where(o => o > Ind0 && o % 2 == 0).ToList();
                                }
                            }
                            else
                            {
                                // Once Ind0 has passed CI, that bracket is closed: limits at or
                                // below Ind0 are dropped, and the smallest remaining one becomes
                                // CI, returning to the next outer pair.
                                List<int> NPtSs = NPtS.Distinct().Where(aa2 => aa2 > Ind0).OrderBy(aa2 => aa2).ToList();
                                NPtS = NPtSs;
                                CI = NPtS[0];
                                if (Ind0 % 2 == 0)
                                {
                                    if (self)
                                        Pools = Indices0.Where(o => o < CI && o > Ind0 && o % 2 == 1).ToList();
                                    else
                                        Pools = Indices0.Where(o => o > Ind0 && o % 2 == 1).ToList();

                                }
                                else
                                {
                                    if (self)
                                        Pools = Indices0.Where(o => o < CI && o > Ind0 && o % 2 == 0).ToList();
                                    else
                                        Pools = Indices0.Where(o => o > Ind0 && o % 2 == 0).ToList();

                                }
                            }
                        }
                        else
                        {
                            // Without Orientation any later free index is allowed, limited by CI
                            // only when Self Intersection is on.
                            if (Ind0 < CI)
                            {
                                if (self)
                                    Pools = Indices0.Where(o => o < CI && o > Ind0).ToList();
                                else
                                    Pools = Indices0.Where(o => o > Ind0).ToList();
                            }
                            else
                            {
                                List<int> NPtSs = NPtS.Distinct().Where(aa2 => aa2 > Ind0).OrderBy(aa2 => aa2).ToList();
                                NPtS = NPtSs;
                                CI = NPtS[0];
                                if (self)
                                    Pools = Indices0.Where(o => o < CI && o > Ind0).ToList();
                                else
                                    Pools = Indices0.Where(o => o > Ind0).ToList();
                            }
                        }

                        // The picked partner becomes the new limit CI, so the next starting index
                        // has to pair inside it.
                        if (Pools.Count > 0)
                        {
                            int index0 = rnd.Next(Pools.Count);
                            Item = Pools[index0];
                            CI = Item;
                            Indices.Add(Item);
                        }
                        else
                        {
                            // With no partner, CI falls back to the smallest stored limit. Item
                            // stays 0, which is never above Ind0, so no pair curve is drawn for
                            // this index.
                            List<int> NPtSs = NPtS.Distinct().OrderBy(aa1 => aa1).ToList();
                            NPtS = NPtSs;
                            CI = NPtS[0];
                        }

                        // The limit in force is stored so it can be restored once the indices
                        // below it are used up.
                        NPtS.Add(CI);

                        //Segment LinesA
                        if (Item > Ind0)
                        {
                            SIndices.Remove(Item);
                            Indices0.Remove(Item);
                            // The straight line between the pair feeds the Linear Pattern output.
                            NewCrvs.Add(new Line(Pts0[Ind0], Pts0[Item]).ToNurbsCurve());
                            Keys.Add((Ind0).ToString() + "-" + Item.ToString());

                            // L runs from Ind0's point along its inward normal, and P is the foot
                            // of the partner point on that line taken as infinite. P's distance to
                            // Ind0's point measures how far the partner lies along that normal,
                            // and its distance to the partner how far it lies across it.
                            Line L = new Line(Pts0[Ind0], Pts0i[Ind0], 1);
                            Line R = new Line(Pts0[Item], Pts0i[Item], 1);

                            Point3d P = L.ClosestPoint(Pts0[Item], false);

                            double X, Y;

                            // X is the handle length along each normal. Non-parallel normals use
                            // 1.5 times (chord longer than the centre distance) or 2 times
                            // (otherwise) the larger of P's two distances. In a square of side 2
                            // with SN = 1, bottom midpoint (0,-1) and right midpoint (1,0) have
                            // chord about 1.41 > 1, P = (0,0) and both distances are 1, so X =
                            // 1.5.
                            if (!isParallel(Pts0i[Ind0], Pts0i[Item]))
                            {
                                double HV = Pts0[Ind0].DistanceTo(Pts0[Item]);
                                if (HV > Center.DistanceTo(Pts0[Ind0]))
                                {
                                    if (P.DistanceTo(Pts0[Ind0]) > P.DistanceTo(Pts0[Item]))
                                    { X = P.DistanceTo(Pts0[Ind0]) * 1.5; Y = X; }

                                    else
                                    { X = P.DistanceTo(Pts0[Item]) * 1.5; Y = X; }
                                }
                                else
                                {
                                    if (P.DistanceTo(Pts0[Ind0]) > P.DistanceTo(Pts0[Item]))
                                    { X = P.DistanceTo(Pts0[Ind0]) * 2; Y = X; }

                                    else
                                    { X = P.DistanceTo(Pts0[Item]) * 2; Y = X; }
                                }
                            }
                            else
                            {
                                // Parallel or opposite normals, as on facing edges: a chord longer
                                // than 1.5 centre distances sets X to 2.5 centre distances,
                                // otherwise X is 2.5 chords. In the same square, the top and
                                // bottom midpoints have chord 2 > 1.5, so X = 2.5.
                                double HV = Pts0[Ind0].DistanceTo(Pts0[Item]);
                                if (HV > Center.DistanceTo(Pts0[Ind0]) * 1.5)
                                {
                                    X = Center.DistanceTo(Pts0[Ind0]) * 2.5;
                                    Y = X;
                                }
                                else
                                {
                                    X = HV * 2.5;
                                    Y = X;
                                }
                            }

                            // The four control points are the two ends plus one handle point
                            // inward from each, scaled by BF: with X = 2.5 and BF .25, each handle
                            // sits .625 inside its edge. The clamped curve starts and ends on the
                            // boundary points and leaves each along that point's normal when X*BF
                            // is positive.
                            Point3d[] Pts = new Point3d[4];
                            Pts[0] = Pts0[Ind0];
                            Pts[1] = Pts0[Ind0] + Pts0i[Ind0] * X * BF;
                            Pts[2] = Pts0[Item] + Pts0i[Item] * Y * BF;
                            Pts[3] = Pts0[Item];

                            Pattern.Add(Curve.CreateControlPointCurve(Pts, Deg));
                        }

                        //Segment LinesB
                        if (pru)
                        {
                            // With Prune on, a point that found no partner is joined to the next
                            // point around the cell, wrapping from the last index to 0, by the
                            // same handle rules.
                            if (Pools.Count < 1)
                            {

                                NewCrvs.Add(new Line(Pts0[Ind0], Pts0[(Ind0 + 1) % Pts0.Count]).ToNurbsCurve());
                                Keys.Add((Ind0).ToString() + "-" + ((Ind0 + 1) % Pts0.Count).ToString());
                                Line L = new Line(Pts0[Ind0], Pts0i[Ind0], 1);
                                Point3d P = L.ClosestPoint(Pts0[(Ind0 + 1) % Pts0.Count], false);

                                double X, Y;
                                if (!isParallel(Pts0i[Ind0], Pts0i[(Ind0 + 1) % Pts0.Count]))
                                {
                                    double HV = Pts0[Ind0].DistanceTo(Pts0[(Ind0 + 1) % Pts0.Count]);
                                    if (HV > Center.DistanceTo(Pts0[Ind0]))
                                    {
                                        if (P.DistanceTo(Pts0[Ind0]) > P.DistanceTo(Pts0[(Ind0 + 1) % Pts0.Count]))
                                        { X = P.DistanceTo(Pts0[Ind0]) * 1.5; Y = X; }

                                        else
                                        { X = P.DistanceTo(Pts0[(Ind0 + 1) % Pts0.Count]) * 1.5; Y = X; }

                                    }
                                    else
                                    {
                                        if (P.DistanceTo(Pts0[Ind0]) > P.DistanceTo(Pts0[(Ind0 + 1) % Pts0.Count]))
                                        { X = P.DistanceTo(Pts0[Ind0]) * 2; Y = X; }

                                        else
                                        { X = P.DistanceTo(Pts0[(Ind0 + 1) % Pts0.Count]) * 2; Y = X; }
                                    }
                                }
                                else
                                {
                                    double HV = Pts0[Ind0].DistanceTo(Pts0[(Ind0 + 1) % Pts0.Count]);
                                    // Here a far parallel neighbour uses half the centre distance
                                    // instead of 2.5 times it.
                                    if (HV > Center.DistanceTo(Pts0[Ind0]) * 1.5)
                                    {

                                        X = Center.DistanceTo(Pts0[Ind0]) * .5;
                                        Y = X;
                                    }
                                    else
                                    {
                                        X = HV * 2.5;
                                        Y = X;
                                    }

                                }

                                Point3d[] Pts = new Point3d[4];
                                Pts[0] = Pts0[Ind0];
                                Pts[1] = Pts0[Ind0] + Pts0i[Ind0] * X * BF;
                                Pts[2] = Pts0[(Ind0 + 1) % Pts0.Count] + Pts0i[(Ind0 + 1) % Pts0.Count] * Y * BF;
                                Pts[3] = Pts0[(Ind0 + 1) % Pts0.Count];

                                Pattern.Add(Curve.CreateControlPointCurve(Pts, Deg));
                            }
                        }
                        // Duplicate limits are removed so each value appears once in NPtS.
                        NPtS = NPtS.Distinct().ToList();
                    }
                }
                DA.SetDataList(0, Pattern);
                DA.SetDataList(1, NewCrvs);
            }
        }
        /// <summary>
        /// Counts vectors as parallel when the angle between them, or between V1 and the reverse of
        /// V2, is under 0.01 radians, so the opposite inward normals of facing edges count as
        /// parallel.
        /// </summary>
        public bool isParallel(Vector3d V1, Vector3d V2)
        {
            double Angle = Vector3d.VectorAngle(V1, V2);
            bool IsP;
            if (Vector3d.VectorAngle(V1, V2) < 0.01 || Vector3d.VectorAngle(V1, -1 * V2) < 0.01 ) IsP = true; else IsP = false;
            return IsP;
        }      

        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.rsz_101;
            }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("dbd58737-4822-47cf-9bb6-c9337f058a16"); }
        }
    }
}
