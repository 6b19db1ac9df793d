/*
 * Builds a {p,q} hyperbolic tiling inside the unit disk and outputs its cells both as curved
 * closed curves and as straight-edged polygons. SolveInstance places the p vertices of a central
 * regular cell and mirrors them through a geodesic circle set by the origin shift and angle. It
 * then joins neighbouring vertices with arcs of circles orthogonal to the unit circle, using
 * CircleThreePoints and MobiusInverse. Each Step reflects every newest cell across each of its
 * edges by circle inversion, keeping a cell only when its sample centroid is new. Finished cells
 * are joined, scaled about the world origin, mapped onto the input plane, deduplicated again and
 * emitted.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Collections;
using Rhino.Geometry;



namespace Parakeet
{
    public class HyperbolicTilingA : GH_Component
    {
        public HyperbolicTilingA() : base(" Hyperbolic Tiling A", "hTilingA",
            "Creates a hyperbolic Tiling (Similar to 'Poincaré disk model')",
            "Parakeet", "Tiling")
        {

        }

        /// <summary>
        /// One edge of a cell: the circle it lies on (center and radius) plus sample points on that
        /// circle. The curve is rebuilt from the samples, while center and radius serve as the
        /// mirror circle when cells are reflected.
        /// </summary>
        public class Arc
        {

            private double rad = 0;
            private int id = 0;
            private Point3d cen = new Point3d();
            private string name = "";
            private List<Point3d> pnts = new List<Point3d>();

            public Arc()
            {

            }
            public void setRad(double Rad)
            {
                rad = Rad;
            }

            public void setId(int ID)
            {
                id = ID;
            }
            public void setCen(Point3d Cen)
            {
                cen = Cen;

            }
            public void setName(string Name)
            {
                name = Name;
            }

            /// <summary>
            /// Keeps the caller's list itself rather than a copy, so later changes to that list
            /// show up here.
            /// </summary>
            public void setPoints(List<Point3d> LstPts)
            {
                pnts = LstPts;
            }

            /// <summary>
            /// Interpolates a degree-3 curve through the samples, so with ten samples per arc it
            /// approximates the circular arc rather than being an exact one.
            /// </summary>
            public Curve GetCurve()
            {

                return
                Curve.CreateInterpolatedCurve(pnts, 3);
            }
            public Point3d GetCenter()
            {
                return cen;
            }
            public double GetRadius()
            {
                return rad;
            }
            public int GetId()
            {
                return id;
            }
            public List<Point3d> GetPoints()
            {
                return pnts;
            }
        }

        /// <summary>
        /// One tiling cell, held as its ordered edge arcs.
        /// </summary>
        public class PolyArc
        {

            private int Id;
            private List<Arc> arcs = new List<Arc>();

            public PolyArc()
            {

            }


            public void setArcs(List<Arc> LstArcs)
            {
                arcs = LstArcs;
            }

            public void setId(int ID)
            {
                Id = ID;
            }

            /// <summary>
            /// Averages every sample of every arc; a vertex shared by two arcs is counted once per
            /// arc. The result acts as a fingerprint for spotting repeated cells, and it needs at
            /// least one point, since count stays zero otherwise.
            /// </summary>
            public Point3d GetGuidePoint()
            {
                Point3d p = new Point3d();
                int count = 0;
                foreach (Arc a in arcs)
                {
                    foreach (Point3d pt in a.GetPoints())
                    {
                        p = p + pt;
                        count++;
                    }
                }
                p = p / (count * 1.0);

                return p;
            }

            public int GetId()
            {
                return Id;
            }
            public List<Arc> GetArcs()
            {
                return arcs;
            }
        }


        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "PL", "Base Plane",
               GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // The defaults p=4 and q=5 give (p-2)*(q-2) = 6, which passes the check in
            // SolveInstance.
            pManager.AddIntegerParameter("p", "p", "An integer Number that has to fit in the equation\n(p-2)*(q-2)>=4 \n determines the edge count for each cell ", GH_ParamAccess.item, 4);
            pManager.AddIntegerParameter("q", "q", "An integer Number that has to fit in the equation\n(p-2)*(q-2)>=4 \n determines the valance for each node (Number of neighboring points for each vertex) ", GH_ParamAccess.item, 5);
            pManager.AddNumberParameter("Rotatation Factor", "RPl", "Rotation factor for base plane", GH_ParamAccess.item, 0);
            pManager.AddNumberParameter("Origin Shift", "SO", "A normalized number [between 0~1] for Origin Point Shift", GH_ParamAccess.item, 0);
            pManager.AddNumberParameter("Rotate Origin Point", "RO", "Rotation factor for Origin", GH_ParamAccess.item, 0);
            pManager.AddNumberParameter("Scale", "Sc", "Scale Factor", GH_ParamAccess.item, 10);
            pManager.AddIntegerParameter("Step", "S", "Number of subdivision steps", GH_ParamAccess.item, 4);

            // Hides the viewport preview of the plane input.
            pManager.HideParameter(0);

        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curved Polygons", "CP", "Tiling Cells as closed Curves", GH_ParamAccess.list);
            pManager.AddCurveParameter("Linear Polygons", "LP", "Tiling Cells as closed Polygons", GH_ParamAccess.list);
            // Only the curved polygons preview by default.
            pManager.HideParameter(1);

        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {


            // When ArabesquePattern.Time's check fails, its message is shown as a warning and
            // nothing is computed.
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }

            Plane pl = new Plane();
            int p = 5;
            int q = 5;
            double O_Rot = 0;
            double O_Shift = 0;
            double O_Ang = 0;
            int Step = 5;
            double sc = 0;

            if (!DA.GetData(0, ref pl)) return;
            if (!DA.GetData(1, ref p)) return;
            if (!DA.GetData(2, ref q)) return;
            if (!DA.GetData(3, ref O_Rot)) return;
            if (!DA.GetData(4, ref O_Shift)) return;
            if (!DA.GetData(5, ref O_Ang)) return;
            if (!DA.GetData(6, ref sc)) return;
            if (!DA.GetData(7, ref Step)) return;




            // Only a product of 5 or more goes on, which keeps facDil real, since that needs 1/p +
            // 1/q < 1/2. For example, p=4, q=4 gives 4 and returns with empty outputs and no
            // message; p=4, q=5 gives 6.
            if ((p - 2) * (q - 2) < 5)
            {
                return;
            }

            // Keeps Ctr_1 off the origin, where HypCircle and the unit-circle inversions below
            // would divide by zero.
            if (O_Shift < 0.001) O_Shift = 0.001;
            // Ctr_1 lies O_Shift units from the origin at O_Ang degrees; for example, 0.5 at 90
            // gives (0, 0.5, 0).
            Point3d Ctr_1 = new Point3d(Math.Cos(ConvertDegreesToRadians(O_Ang)) * O_Shift, Math.Sin(ConvertDegreesToRadians(O_Ang)) * O_Shift, 0);

            Point3d MobPt_1;
            double MobRad_1;



            // With a off the origin, the returned circle passes through the origin. For O_Shift
            // 0.001 at 0 degrees its center is about (0.001, 0) and its radius about 0.001.
            HypCircle(Ctr_1, new Point3d(0, 0, 0), out MobPt_1, out MobRad_1);

            Point3d MobPt_2;
            double MobRad_2;

            // Here a is the origin, so HypCircle takes its special branch: MobPt_2 is the origin
            // and MobRad_2 equals O_Shift.
            HypCircle(new Point3d(0, 0, 0), Ctr_1, out MobPt_2, out MobRad_2);

            Point3d IntPt1;
            Point3d IntPt2;

            // In the 0.001 example, d=0.001 and a=0.0005, so IntPt1 is about (0.0005, 0.000866)
            // and IntPt2 about (0.0005, -0.000866).
            CircleIntersection(MobPt_1, MobPt_2, MobRad_1, MobRad_2, out IntPt1, out IntPt2);




            Point3d Int = MobiusInverse(new Point3d(0, 0, 0), 1, IntPt1);

            Point3d DT_Ctr;
            double DT_Rad;

            // A circle through a point and that point's unit-circle inverse is orthogonal to the
            // unit circle, so DT is a hyperbolic geodesic. It serves as the mirror that moves the
            // central cell according to Origin Shift and Rotate Origin Point.
            CircleThreePoints(IntPt1, IntPt2, Int, out DT_Ctr, out DT_Rad);




            List<Point3d> IdPts = new List<Point3d>();
            List<Point3d> DeformPoints = new List<Point3d>();

            // This is the distance of the central cell's vertices from the disk center. For p=4,
            // q=5: tan 54° ≈ 1.376 and tan 45° = 1, giving sqrt(0.376/2.376) ≈ 0.398.
            double facDil = Math.Sqrt((Math.Tan(Math.PI / 2 - (Math.PI) / q) - Math.Tan(Math.PI / p)) / (Math.Tan(Math.PI / 2 - (Math.PI) / q) + Math.Tan(Math.PI / p)));
            for (int i = 0; i < p; i++)
            {
                // Vertex i sits at angle 2π·i/p plus the Rotation Factor in degrees.
                Point3d bP = new Point3d(facDil * Math.Cos(2 * Math.PI / p * i + ConvertDegreesToRadians(O_Rot)), facDil * Math.Sin(2 * Math.PI / p * i + ConvertDegreesToRadians(O_Rot)), 0);
                if (O_Shift != 0)
                    bP = MobiusInverse(DT_Ctr, DT_Rad, bP);
                // Each vertex's unit-circle inverse becomes the third point that makes an edge
                // circle orthogonal to the disk boundary.
                Point3d defP = MobiusInverse(new Point3d(0, 0, 0), 1, bP);

                IdPts.Add(bP);
                DeformPoints.Add(defP);



            }


            List<Curve> crvs1 = new List<Curve>();
            List<Curve> crvs2 = new List<Curve>();

            //--PolyArc 1 init
            PolyArc pCyc1 = new PolyArc();
            List<Arc> arcs1 = new List<Arc>();

            // Circle 1 init
            for (int i = 0; i < IdPts.Count; i++)
            {
                Point3d A = IdPts[i];
                // The modulo wraps the last edge back to vertex 0.
                Point3d B = IdPts[(i + 1) % IdPts.Count];
                Point3d D = DeformPoints[i];



                Point3d cen1;
                double rad1;
                // The circle through A, B and A's inverse is the hyperbolic geodesic joining A and
                // B.
                CircleThreePoints(A, B, D, out cen1, out rad1);

                // Atan2 gives (-π, π]; adding 2π before the modulo maps each angle into [0, 2π).
                double Ang1 = (Math.Atan2(A.Y - cen1.Y, A.X - cen1.X) + (2 * Math.PI)) % (2 * Math.PI);
                double Ang2 = (Math.Atan2(B.Y - cen1.Y, B.X - cen1.X) + (2 * Math.PI)) % (2 * Math.PI);

                double minAng;
                double maxAng;

                if (Ang1 > Ang2)
                {
                    minAng = Ang2;
                    maxAng = Ang1;
                }
                else
                {
                    minAng = Ang1;
                    maxAng = Ang2;
                }
                double Ang = maxAng - minAng;
                // A sweep over π is turned negative so sampling takes the shorter way back through
                // angle 0. For example, minAng 0.2 and maxAng 6.0 give Ang ≈ -0.483, so samples
                // run from 0.2 down to about -0.283, which is 6.0 - 2π.
                if (Ang > Math.PI)
                {
                    Ang = Ang - (2 * Math.PI);

                }

                Arc c1A = new Arc();
                c1A.setCen(cen1);
                c1A.setName(i.ToString());
                c1A.setId(0);


                c1A.setRad(rad1);



                double denseness = 10.0;

                List<Point3d> mpC = new List<Point3d>();
                for (int x = 0; x < denseness; x++)
                {
                    // The step is Ang/9, so the ten samples include both ends and the first and
                    // last land on the two vertices.
                    double ang = minAng + ((Ang / (denseness - 1)) * x * 1);
                    Point3d mpt = new Point3d(cen1.X + rad1 * Math.Cos(ang), cen1.Y + rad1 * Math.Sin(ang), 0);
                    mpC.Add(mpt);
                }



                c1A.setPoints(mpC);


                arcs1.Add(c1A);
                crvs1.Add(c1A.GetCurve());



            }


            pCyc1.setArcs(arcs1);

            //PolyArc instances for Dispatching
            List<PolyArc> ToDisp1 = new List<PolyArc>();
            // ToDisp1 is the frontier to reflect in the next step; pC1 collects every kept cell,
            // starting with the central one.
            List<PolyArc> pC1 = new List<PolyArc>();


            // Feed the branch
            ToDisp1.Add(pCyc1);
            pC1.Add(pCyc1);



            // Holds the centroids of all accepted cells. Checking against it is what stops a
            // reflection back onto a parent cell from being added again.
            List<Point3d> guidePtsPC1 = new List<Point3d>();
            guidePtsPC1.Add(pCyc1.GetGuidePoint());


            List<Point3d> deformedPts = new List<Point3d>();
            List<PolyArc> DispatchPCy = new List<PolyArc>();

            // Branching
            for (int f = 0; f < Step; f++)
            {
                for (int i = 0; i < ToDisp1.Count; i++)
                {
                    // Each frontier cell is reflected once across each of its own edges j.
                    for (int j = 0; j < ToDisp1[i].GetArcs().Count; j++)
                    {
                        //List of Arcs that consist a polyArc
                        List<Arc> Dispatchc2 = new List<Arc>();

                        foreach (Arc arca in ToDisp1[i].GetArcs())
                        {
                            List<Point3d> ctrlPts = new List<Point3d>();
                            foreach (Point3d P in arca.GetPoints())
                            {
                                // Inversion in edge j's circle is the hyperbolic reflection across
                                // that edge. Samples on edge j map onto themselves, so the new
                                // cell shares that edge with its parent.
                                Point3d movingpt = MobiusInverse(ToDisp1[i].GetArcs()[j].GetCenter(), ToDisp1[i].GetArcs()[j].GetRadius(), P);
                                ctrlPts.Add(movingpt);
                                deformedPts.Add(movingpt);
                            }

                            Arc newtmparc = new Arc();
                            newtmparc.setPoints(ctrlPts);
                            newtmparc.setPoints(ctrlPts);

                            Point3d A = ctrlPts[0];
                            // B is the arc's last sample, its other end (ctrlPts holds the ten samples of one arc).
                            Point3d B = ctrlPts[ctrlPts.Count - 1];
                            // MobPt_2 is the origin, so D is the unit-circle inverse of A and the
                            // fitted circle is again a geodesic. Its center and radius let this
                            // arc act as a mirror in the next step.
                            Point3d D = MobiusInverse(MobPt_2, 1, ctrlPts[0]);


                            Point3d Fcen1;
                            double Fr_Int;
                            CircleThreePoints(A, B, D, out Fcen1, out Fr_Int);
                            newtmparc.setCen(Fcen1);
                            newtmparc.setRad(Fr_Int);
                            Dispatchc2.Add(newtmparc);
                        }



                        PolyArc addP = new PolyArc();
                        addP.setArcs(Dispatchc2);

                        Point3d add = addP.GetGuidePoint();


                        int checkPoint = 0;

                        // Work like a HashSet

                        foreach (Point3d P in guidePtsPC1)
                        {
                            // The 0.01 tolerance is in disk units, before scaling, and any single
                            // near match marks the cell as already present.
                            if (P.DistanceTo(add) < 0.01)
                            {
                                checkPoint++;
                            }
                        }


                        if (checkPoint == 0)
                        {
                            guidePtsPC1.Add(addP.GetGuidePoint());
                            DispatchPCy.Add(addP);

                        }

                    }
                }

                // The cells accepted in this step replace the frontier and are appended for
                // output; with Step 0 only the central cell is output.
                ToDisp1.Clear();
                ToDisp1.AddRange(DispatchPCy);
                DispatchPCy.Clear();

                pC1.AddRange(ToDisp1);
            }


            List<Curve> Cols1 = new List<Curve>();
            List<Curve> Cols2 = new List<Curve>();


            foreach (PolyArc POLYARC in pC1)
            {
                foreach (Arc aC in POLYARC.GetArcs()) Cols1.Add(aC.GetCurve());
                // Joins the cell's arcs and keeps only the first curve the join returns.
                Curve BCrv = Curve.JoinCurves(Cols1)[0];

                // Scaling about the world origin, the disk center, happens before orientation, so
                // the disk center lands on the plane origin and the unit disk grows to radius sc.
                Transform Scale = Rhino.Geometry.Transform.Scale(new Point3d(0, 0, 0), sc);
                Transform Orient = Rhino.Geometry.Transform.PlaneToPlane(Plane.WorldXY, pl);
                BCrv.Transform(Scale);
                BCrv.Transform(Orient);

                crvs2.Add(BCrv);

                // Cols1 serves as a per-cell buffer here and is reused below for the curve output.
                Cols1.Clear();



            }


            Cols1.Clear();



            // Eliminating Duplicates cells that might arise during the branching process
            HashSet<Point3d> hSet2 = new HashSet<Point3d>();

            foreach (Curve c in crvs2)
            {
                List<Point3d> pts2 = new List<Point3d>();
                foreach (Curve CR in c.ToNurbsCurve().DuplicateSegments()) pts2.Add(CR.PointAtStart);

                // Point3d equality compares coordinates exactly, so the average of the segment
                // start points is snapped to a 0.0001 grid before hashing; a cell whose snapped
                // average repeats is dropped.
                Point3d av = DigitizePoint(AveragePt(pts2), 0.0001);


                if (hSet2.Add(av))
                {
                    Cols1.Add(c);
                    // Appending the first Greville point again closes the polyline that forms the
                    // linear version of the cell.
                    Point3dList pts1 = c.ToNurbsCurve().GrevillePoints();
                    pts1.Add(pts1[0]);

                    Cols2.Add(new Polyline(pts1).ToNurbsCurve());
                }
            }
            DA.SetDataList(0, Cols1);
            DA.SetDataList(1, Cols2);
        }

        /// <summary>
        /// For example, 90 gives π/2 ≈ 1.5708.
        /// </summary>
        public double ConvertDegreesToRadians(double degrees)
        {
            double radians = (Math.PI / 180) * degrees;
            return (radians);
        }
        /// <summary>
        /// Snaps each coordinate to the nearest multiple of Scope; for example, x = 1.23456 with
        /// Scope 0.0001 becomes 1.2346. Math.Round by default rounds exact halves to even.
        /// </summary>
        public Point3d DigitizePoint(Point3d pt, double Scope)
        {
            double x = pt.X;
            double y = pt.Y;
            double z = pt.Z;

            double xd = Scope * (Math.Round(x / Scope));
            double yd = Scope * (Math.Round(y / Scope));
            double zd = Scope * (Math.Round(z / Scope));

            Point3d Dig = new Point3d(xd, yd, zd);
            return Dig;
        }
        /// <summary>
        /// Divides each point by the count as it adds, so an empty list returns the origin without
        /// dividing.
        /// </summary>
        public Point3d AveragePt(List<Point3d> pts)
        {
            Point3d pt = new Point3d();
            foreach (Point3d p in pts) pt = pt + (p / pts.Count);
            return pt;
        }
        /// <summary>
        /// Inversion in the circle (Center, Radius) in the XY plane: the image lies on the ray from
        /// Center through P1 at distance R²/|P1 - Center|. With Center at the origin, Radius 1 and
        /// P1 = (0.5, 0), circlePow is 4 and the result is (2, 0). Points on the circle map to
        /// themselves, Z becomes 0, and P1 at Center divides by zero.
        /// </summary>
        public Point3d MobiusInverse(Point3d Center, double Radius, Point3d P1)
        {
            double circlePow = Math.Pow(Radius, 2) / (Math.Pow(P1.X - Center.X, 2) + Math.Pow(P1.Y - Center.Y, 2));
            return
                new Point3d(circlePow * (P1.X - Center.X) + Center.X, circlePow * (P1.Y - Center.Y) + Center.Y, 0);

        }

        /// <summary>
        /// Computes the circumcircle from the slopes of p1p2 and p2p3. For (1,0), (0,1), (-1,0):
        /// mab = -1, mcb = 1, x = 0 and y = 0, giving radius 1.
        /// </summary>
        public void CircleThreePoints(Point3d P1, Point3d P2, Point3d P3, out Point3d Center, out double Radius)
        {
            // Center > circumcenter abc
            // Radius > circumradius abc

            Point3d p1 = P1;
            Point3d p2 = P2;
            Point3d p3 = P3;

            // A shared X makes mab infinite, and a shared Y makes -1/mab infinite. Swapping p2 and
            // p3 takes mab from P1 and P3 instead.
            if (P1.X == P2.X || P1.Y == P2.Y)
            {
                p3 = P2;
                p2 = P3;
            }

            double mab = (p2.Y - p1.Y) / (p2.X - p1.X);
            double mcb = (p3.Y - p2.Y) / (p3.X - p2.X);

            double x = (mab * mcb * (p1.Y - p3.Y) + mcb * (p1.X + p2.X) - mab * (p2.X + p3.X)) / (2 * (mcb - mab));
            double y = (-1 / mab) * (x - (p1.X + p2.X) / 2) + (p1.Y + p2.Y) / 2;

            Center = new Point3d(x, y, 0);
            // P1 is never swapped, so the radius is measured to a point that is surely on the
            // circle.
            Radius = Center.DistanceTo(P1);

        }
        /// <summary>
        /// The chord midpoint c lies a along the center line from Center1, and the two results sit
        /// h to either side of it. For centers (0,0) and (2,0) with both radii √2: a = 1, h = 1, P1
        /// = (1, -1) and P2 = (1, 1). Circles that do not meet give NaN from the square root.
        /// </summary>
        public void CircleIntersection(Point3d Center1, Point3d Center2, double Radius1, double Radius2, out Point3d P1, out Point3d P2)
        {
            // from > https://planetcalc.com/8098/

            double d = Center1.DistanceTo(Center2);

            double a = (Math.Pow(Radius1, 2) - Math.Pow(Radius2, 2) + Math.Pow(d, 2)) / (2 * d);

            Point3d c = Center1 + ((Center2 - Center1) * a) / d;
            double h = Math.Sqrt(Math.Pow(Radius1, 2) - Math.Pow(a, 2));

            P1 = new Point3d(c.X + h * (Center2.Y - Center1.Y) / d, c.Y - h * (Center2.X - Center1.X) / d, 0);
            P2 = new Point3d(c.X - h * (Center2.Y - Center1.Y) / d, c.Y + h * (Center2.X - Center1.X) / d, 0);


        }
        /// <summary>
        /// Returns the circle whose diameter runs from b to b's inverse in a helper circle, so the
        /// result passes through b. The helper circle has a and a's unit-circle inverse as its
        /// diameter.
        /// </summary>
        public void HypCircle(Point3d a, Point3d b, out Point3d oCen, out double oRad)
        {
            //Inversion
            Point3d pInv_A = MobiusInverse(
                new Point3d(0, 0, 0),
                1,
                a
                );

            // Dilation Center
            Point3d dilCen =
                (a + pInv_A) * 0.5;


            //Dilation Factor
            double dilFac =
                a.DistanceTo(dilCen);

            //Point b Inversion
            Point3d pInv_B = MobiusInverse(
                dilCen,
                dilFac,
                b
                );

            //Center
            Point3d circB;
            circB = new Point3d();
            circB = (b + pInv_B) * 0.5;

            //Pen
            if (a.X == 0 && a.Y == 0)
            {
                // The origin has no finite unit-circle inverse, so the values computed above are
                // set aside and the circle centered at the origin through b is returned.
                oCen = new Point3d();
                oRad = b.DistanceTo(new Point3d());
            }
            else
            {

                oCen = circB;
                oRad = b.DistanceTo(circB);
            }

        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources.HyperbolicTilingA;

        public override GH_Exposure Exposure => GH_Exposure.septenary;

        public override Guid ComponentGuid => new Guid("d45b2ee1-2293-47b5-b269-76d02358a6c0");

    }
}
