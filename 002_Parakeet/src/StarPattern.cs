/*
 * Generates star-pattern strokes inside one polygon cell in two ways. StarPatternI sends two long
 * rays inward from points either side of each edge's midpoint and tilts them by an angle. It trims
 * each ray at a chosen crossing with the opposite-hand rays and bows the kept piece into a
 * three-point curve. StarPatternII asks pl for two bent polylines per edge, then trims the first
 * ray of each edge against the second ray of the edge S places later, wrapping around the polygon.
 * Both components stop with a warning unless the input curve is a polyline.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Data;

using Rhino;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.DocObjects;


namespace Parakeet
{
    public class StarPatternI : GH_Component
    {
        public StarPatternI()
          : base("Star Pattern I", "StarPatternI", "a Geometrical method for designing Islamic Patterns (Based on a method presented by Robin Vale; http://www.tiling-research.example/rv/) in order to get a heterogenous Pattern, inpute various parameters (A and D) for each Cell", "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base Grid", "C", "Base Grid", GH_ParamAccess.item);
            pManager.AddNumberParameter("Angle", "A", "Angle between internal lines (or θ Parameter) in Radians", GH_ParamAccess.item, 0.25);
            pManager.AddNumberParameter("Distance", "D", " (or ɸ Parameter)", GH_ParamAccess.item, 0.0);
            pManager.AddIntegerParameter("Shift Size", "S", "Shift size", GH_ParamAccess.item, 0);
            pManager.AddNumberParameter("Bulge Factor", "Fb", "Genotype's Bulge factor", GH_ParamAccess.item, 0.0);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "P", "", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, T.GetMessage());
                return;
            }
            // input variables
            Curve[] crv = new Curve[1];
            double A = 0;
            double D = 0;
           
            int S = 0;
            double Fb = 0;
            // D receives the second input and A the third. In the code below, A sets how far apart
            // along the edge the two rays start, and D sets the angle they are turned by.
            if (!DA.GetData(0, ref crv[0])) { return; }
            if (!DA.GetData(1, ref D)) { return; }
            if (!DA.GetData(2, ref A)) { return; }
            if (!DA.GetData(3, ref S)) { return; }
            if (!DA.GetData(4, ref Fb)) { return; }

            // A positive A raises the shift by one, so the default shift of 0 then trims at the
            // second-nearest crossing instead of the nearest.
            if (A > 0)
            {
                S = S + 1;
            }
                      
            Curve[] Seg = new Curve[crv[0].DuplicateSegments().Length];
            Seg = crv[0].DuplicateSegments();

            Polyline Plg;
            if (!crv[0].TryGetPolyline(out Plg))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                return;
            }
            Plane P;
            // The curve's plane supplies the normal used both to turn the rays and to bow their
            // trimmed pieces.
            crv[0].TryGetPlane(out P);
            Point3d C = Plg.CenterPoint();

            // construct output arrays

            List<Curve> Crvp = new List<Curve>();
            List<Curve> C_S = new List<Curve>();

            // Construct star pattern lines

            double Fa = Seg[0].PointAt(0).DistanceTo(Plg.CenterPoint()) * 1000;
            double DistS = Seg[0].PointAt(0).DistanceTo(Plg.CenterPoint()) * 1.1;

            // With D at 0, both rays of an edge point the same way and are parallel. For shifts 1
            // to 3, D is nudged to a tiny turn so that the pair can meet.
            if (S == 1 && D == 0 || S == 2 && D == 0 || S == 3 && D == 0)
            {
                D = 0.00001;
            }

            // Segment k yields rays 2k (even) and 2k+1 (odd), so the segment order fixes the ray
            // order used in the parity tests below.
            for (int i = 0; i < Seg.Length; i++)
            {

                // With the domain set to 0..1, PointAt(0.5 ± A/2) gives points either side of the
                // midpoint; for example, A 0.25 starts the rays at parameters 0.375 and 0.625.
                Seg[i].Domain = new Interval(0, 1);
                Point3d pt = Seg[i].PointAt(0.5);

                // If A lies outside 0..1, this segment adds no rays.
                if (A >= 0 && A <= 1)
                {
                    // Both rays start on the edge, run parallel to the midpoint-to-centre
                    // direction, and have length Fa.
                    Curve CL1 = new Line(Seg[i].PointAt(0.5 + A / 2), C - Seg[i].PointAt(0.5), Fa).ToNurbsCurve();
                    Curve CL2 = new Line(Seg[i].PointAt(0.5 - A / 2), C - Seg[i].PointAt(0.5), Fa).ToNurbsCurve();

                    // The two rays are turned by D in opposite directions about their own start
                    // points, which gives the pair mirror-image tilts.
                    CL1.Rotate(D, P.Normal, Seg[i].PointAt(0.5 + A / 2));
                    CL2.Rotate(-1 * D, P.Normal, Seg[i].PointAt(0.5 - A / 2));

                    Crvp.Add(CL1); Crvp.Add(CL2);
                }
            }

            // Trimming the curves

            List<double> UP = new List<double>();

            // Each ray is tested only against rays of the other parity, and this includes its own
            // partner from the same edge. Only the first crossing of each pair is looked at. It
            // counts if it lies past the ray's start and within DistS of it.
            for (int i = 0; i < Crvp.Count; i++)
            {
                for (int j = 0; j < Crvp.Count; j++)
                {
                    if (i % 2 == 0 && j % 2 == 1)
                    {
                        CurveIntersections pts = Intersection.CurveCurve(Crvp[i], Crvp[j], 0.01, 0.01);

                        if (pts.Count > 0)
                        {
                            double p = pts[0].ParameterA;

                            if (p > 0 && Crvp[i].PointAtStart.DistanceTo(pts[0].PointA) < DistS)
                            {
                                UP.Add(p);
                            }
                        }

                    }

                    if (i % 2 == 1 && j % 2 == 0)
                    {
                        CurveIntersections pts = Intersection.CurveCurve(Crvp[i], Crvp[j], 0.01, 0.01);
                        if (pts.Count > 0)
                        {
                            double p = pts[0].ParameterA;

                            if (p > 0 && Crvp[i].PointAtStart.DistanceTo(pts[0].PointA) < DistS)
                            {
                                UP.Add(p);
                            }
                        }
                    }
                }

                // Crossing parameters are sorted nearest first, and S picks one, clamped to the
                // last. For example, with crossings at 2.0, 3.5 and 5.1, S 1 trims at 3.5 and S 5
                // trims at 5.1.
                List<double> PE = UP.OrderBy(p => p).ToList();
                // A negative shift takes the nearest crossing.
                int S1 = Math.Max(S, 0);

                if (S > PE.Count - 1)
                {
                    S1 = PE.Count - 1;
                }

                // A ray with no valid crossing is left out of the pattern.
                if (PE.Count == 0)
                {
                    UP.Clear();
                    continue;
                }

                // The kept piece runs from the ray's start to the chosen crossing.
                Curve CL = Crvp[i].Trim(0, PE[S1]);

                // The chord of the kept piece, turned 90° in the plane and unitized, gives the
                // sideways direction for the bow.
                Vector3d directionVector = CL.PointAtNormalizedLength(1.0) - CL.PointAtNormalizedLength(0.0);
                directionVector.Rotate(RhinoMath.ToRadians(90), P.Normal);
                directionVector.Unitize();

                // Even and odd rays are bowed to opposite sides by Fb at their middle, which
                // mirrors the pair; Fb 0 leaves three collinear points. The three points are then
                // interpolated at degree 3.
                if (i % 2 == 0)
                {
                    List<Point3d> PT1 = new List<Point3d> { CL.PointAtNormalizedLength(0), CL.PointAtNormalizedLength(0.5) + (directionVector * Fb), CL.PointAtNormalizedLength(1) };
                    Curve NURB = Curve.CreateInterpolatedCurve(PT1, 3);
                    C_S.Add(NURB);
                }
                else
                {
                    List<Point3d> PT2 = new List<Point3d> { CL.PointAtNormalizedLength(0), CL.PointAtNormalizedLength(0.5) - (directionVector * Fb), CL.PointAtNormalizedLength(1) };
                    Curve NURB = Curve.CreateInterpolatedCurve(PT2, 3);
                    C_S.Add(NURB);
                }
                // UP is cleared after every ray, including rays skipped above, so each ray
                // collects its crossings from scratch.
                UP.Clear();
            }

            // output parameters

            DA.SetDataList(0, C_S);

        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.StarPattern_1; 
            }
        }

        public override GH_Exposure Exposure { get { return GH_Exposure.secondary; } }

        public override Guid ComponentGuid { get { return new Guid("8377f9db-70f1-4f0a-a3fe-3039e5531816"); } }
    }



    public class StarPatternII : GH_Component
    {
        public StarPatternII()
          : base("Star Pattern II", "StarPatternII", "a Geometrical method for designing Islamic Patterns (Based on a method presented by  Morgan Hale & Robin Vale  &; http://www.tiling-research.example/rv/) in order to get a heterogenous Pattern, inpute various parameters (A and D) for each Cell", "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base Grid", "C", "Base Grid", GH_ParamAccess.item);
            pManager.AddNumberParameter("Angle", "A", "Angle between internal lines (or θ Parameter) in Radians", GH_ParamAccess.item, 0.25);
            pManager.AddNumberParameter("Factor", "F", "Factor", GH_ParamAccess.item, 0.7);
            pManager.AddNumberParameter("Distance", "D", " (or ɸ Parameter)", GH_ParamAccess.item, 0.0);
            pManager.AddIntegerParameter("Shift Size", "S", "Shift size", GH_ParamAccess.item, 2);
            pManager.AddNumberParameter("Angle Factor", "AF", " ", GH_ParamAccess.item, 10.0);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "P", "", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, T.GetMessage());
                return;
            }
            // input variables
            Curve[] crv = new Curve[1];
            double A = 0;
            double F = 0;
            double D = 0;
            double G = 0;
            int S = 0;


            // Inputs are read by index in registration order. A is the turn angle, F scales the
            // first leg, D moves the start points off the midpoint, S is the edge shift, and G
            // divides A for the turn of the second leg.
            if (!DA.GetData(0, ref crv[0])) { return; }
            if (!DA.GetData(1, ref A)) { return; }
            if (!DA.GetData(2, ref F)) { return; }
            if (!DA.GetData(3, ref D)) { return; }
            if (!DA.GetData(4, ref S)) { return; }
            if (!DA.GetData(5, ref G)) { return; }

            // A negative shift pairs each edge's rays with each other, as a shift of 0 does.
            if (S < 0)
            {
                S = 0;
            }

            // construct output arrays

            List<Polyline> PP = new List<Polyline>();
            Polyline Plg = new Polyline();
            if (!crv[0].TryGetPolyline(out Plg))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                return;
            }

            List<Line> LN = new List<Line>();
            // LP and SP have four spare rows beyond the edge count. The copies below fill LP's
            // spare rows with edges 0 to 3, so reads of LP[i + S] wrap to the start for shifts up
            // to 4.
            Polyline[,] LP = new Polyline[Plg.GetSegments().Length + 4, 2];
            Polyline[,] SP = new Polyline[Plg.GetSegments().Length + 4, 2];

            LN.AddRange(Plg.GetSegments());

            // construct star pattern lines for each edge

            for (int i = 0; i < Plg.GetSegments().Length; i++)
            {
                Plane P;
                // Each ray pair is turned about the normal of the plane that this edge's line
                // reports.
                LN[i].TryGetPlane(out P);
                Polyline[] Plgs = new Polyline[2];
                // pl returns the ray toward the edge's end point first (column 0) and the ray
                // toward its start point second (column 1).
                Plgs = pl(LN[i], Plg.CenterPoint(), A, F, D, P, G).ToArray();
                LP[i, 0] = Plgs[0]; LP[i, 1] = Plgs[1];

            }

            LP[Plg.GetSegments().Length, 0] = LP[0, 0];
            LP[Plg.GetSegments().Length, 1] = LP[0, 1];
            LP[Plg.GetSegments().Length + 1, 0] = LP[1, 0];
            LP[Plg.GetSegments().Length + 1, 1] = LP[1, 1];
            LP[Plg.GetSegments().Length + 2, 0] = LP[2, 0];
            LP[Plg.GetSegments().Length + 2, 1] = LP[2, 1];
            LP[Plg.GetSegments().Length + 3, 0] = LP[3, 0];
            LP[Plg.GetSegments().Length + 3, 1] = LP[3, 1];

            // Trim the curves 
            for (int i = 0; i < Plg.GetSegments().Length; i++)
            {

                double S0 = 0;

                // The first ray of edge i and the second ray of edge i + S are trimmed where they meet.
                // When there are two or more crossings, the second is used; with none, the ray is
                // left out.
                CurveIntersections LPT = Intersection.CurveCurve(LP[i, 0].ToNurbsCurve(), LP[i + S, 1].ToNurbsCurve(), 0.0001, 0.0001);

                if (LPT.Count > 1)
                {
                    double UPR = LPT[1].ParameterA;
                    SP[i, 0] = LP[i, 0].Trim(new Interval(S0, UPR));
                }
                else if (LPT.Count > 0)
                {
                    double UPR = LPT[0].ParameterA;
                    SP[i, 0] = LP[i, 0].Trim(new Interval(S0, UPR));
                }

                // The same pair is intersected the other way round so that ParameterA is measured
                // on the second ray. Its piece is stored under edge (i + S) mod n; for example,
                // with 6 edges and S 2, edge 5's first ray pairs with edge 1's second ray.
                CurveIntersections LPT1 = Intersection.CurveCurve(LP[i + S, 1].ToNurbsCurve(), LP[i, 0].ToNurbsCurve(), 0.0001, 0.0001);
                if (LPT1.Count > 1)
                {
                    double UP1 = LPT1[1].ParameterA;

                    SP[(i + S) % Plg.GetSegments().Length, 1] = LP[i + S, 1].Trim(new Interval(S0, UP1));
                }
                else if (LPT1.Count > 0)
                {
                    double UP1 = LPT1[0].ParameterA;
                    SP[(i + S) % Plg.GetSegments().Length, 1] = LP[i + S, 1].Trim(new Interval(S0, UP1));
                }
            }

            // output parameter

            DA.SetDataList(0, SP);
        }

        /// <summary>
        /// Builds the two bent rays for edge L of a cell centred at P. Each ray starts D (as a
        /// fraction of the edge) from the midpoint and first runs F times the start-to-corner
        /// vector, turned by phi. It then bends toward a point half an edge length in from that
        /// corner, turned a further phi/G, and runs 10^9 times that vector.
        /// </summary>
        public List<Polyline> pl(Line L, Point3d P, double phi, double F, double D, Plane Pln, double G)
        {
            // Constructing starpattern lines

            Point3d PA = L.PointAt(0.5 - D);
            // For an edge from (0,0) to (2,0) with D 0.1, the first ray starts at PointAt(0.4) =
            // (0.8,0) and aims at (2,0) before turning.
            Vector3d V_A = new Vector3d(L.To - PA);
            V_A.Rotate(phi, Pln.Normal);
            // V_C is F times the turned vector, so F 0.7 makes the first leg 0.7 of the
            // start-to-corner distance.
            Vector3d V_B = V_A; Vector3d V_C = V_B * F;
            Point3d PB = PA + V_C;
            Vector3d V_D = P - L.To; V_D.Unitize();

            // LC is half the edge length, so PC lies that far from L.To along the line to the
            // centre; an edge of length 2 puts PC 1 unit in.
            double LC = L.To.DistanceTo(L.PointAt(0.5));

            Vector3d V_E = V_D * LC;
            Point3d PC = L.To + V_E;
            Vector3d V_F = new Vector3d(PC - PB);
            // The second leg aims from PB at PC but is turned back by phi/G; with phi 0.25 and G
            // 10, that turn is 0.025 radians.
            V_F.Rotate(-1 * (phi / G), Pln.Normal);
            Vector3d V_G = V_F;
            Point3d PD = PB + (V_G * 1000000000 );


            List<Point3d> PT1 = new List<Point3d> { PA, PB, PD };
            Polyline Pll = new Polyline(PT1);

            // The second ray mirrors the first about the midpoint. It starts D past the midpoint,
            // aims at L.From, and both of its turns have the opposite sign.
            Point3d PE = L.PointAt(0.5 + D);
            Vector3d V_H = new Vector3d(L.From - PE);
            V_H.Rotate(-1 * phi, Pln.Normal);
            Vector3d V_I = V_H;
            Vector3d V_J = V_I * F;
            Point3d PF = PE + V_J;
            Vector3d V_K = P - L.From; V_K.Unitize();

            double LD = L.From.DistanceTo(L.PointAt(0.5));

            Vector3d V_L = V_K * LD;
            Point3d PG = L.From + V_L;
            Vector3d V_M = new Vector3d(PG - PF);
            V_M.Rotate(phi / G, Pln.Normal);
            Vector3d V_N = V_M;
            Point3d PH = PF + (V_N * 1000000000);

            List<Point3d> PT2 = new List<Point3d> { PE, PF, PH };
            Polyline PJ1 = new Polyline(PT2);

            List<Polyline> Pls = new List<Polyline>(); Pls.Add(Pll); Pls.Add(PJ1);

            return Pls;

        }


        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.StarPattern_2;
            }
        }

        public override GH_Exposure Exposure { get { return GH_Exposure.secondary; } }

        public override Guid ComponentGuid { get { return new Guid("5b333f25-b9fa-4305-bf47-06f03fda6374"); } }
    }
}
