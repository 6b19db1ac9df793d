/*
 * Builds an Escher-style hexagonal tiling from a grid of regular hexagons with side L1 laid out on
 * the base plane. The one to three input curves are scaled to the edge length and mapped onto the
 * hexagon edges. Each curve fills a pair of adjacent edges, with its second copy running the
 * opposite way. The six placed curves of each hexagon are joined, and all results are output as
 * one list. The grid is built from three seed hexagons translated per row and column, and each
 * seed starts its vertex list at a different corner, so curve 1 lands on a differently oriented
 * edge in each seed.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Data;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class escher02 : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the escher02 class.
        /// </summary>
        public escher02()
          : base("Escher Hexagonal A", "EscherHexA",
              "Generates a Tiling of Custom Curves Based on a Square Grid [Best Known from Drawings of M. C. Escher (1898-1972)]",
              "Parakeet", "M.C.Escher Tilings")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 5);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 5);
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddCurveParameter("Curves", "C", "1,2 or 3 Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges]", GH_ParamAccess.list);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Escherized! Network of Curves", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time instant = new ArabesquePattern.Time();

            // If the check fails, its message is shown as a warning and nothing is output.
            if (!instant.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, instant.GetMessage());
                return;
            }

            // Hexagon shape given by hexagon node order: [A ,B ,C ,D ,E ,F ,S]
            // Oriented horizontally, with point A coinciding with origin of base Plane P



            Plane Pl = new Plane();
            double L1 = 0;
            int xv = new int();
            int yv = new int();
            List<Curve> C1 = new List<Curve>();

            if (!DA.GetData(0, ref Pl)) return;
            if (!DA.GetData(1, ref xv)) return;
            if (!DA.GetData(2, ref yv)) return;
            if (!DA.GetData(3, ref L1)) return;
            if (!DA.GetDataList(4, C1)) return;
            // Each input curve is replaced by its duplicate, so the in-place scaling below acts on
            // copies rather than on the curves passed in.
            for (int k = 0; k < C1.Count; k++) { C1[k] = C1[k].DuplicateCurve(); }

            // The remark is only informational: the solve continues, and with more than three
            // curves only the first three are used.
            if (C1.Count < 1 || !(C1.Count < 4)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Number of Curves must be 1,2 or 3 Custom Curves "); }

            List < Curve > curves = new List<Curve>();

            // The array is indexed [row, column, seed], and slots skipped at grid edges stay null;
            // pl1 collects only the hexagons actually built, in creation order.
            Polyline[,,] pl = new Polyline[yv, xv,3];
            List<Polyline> pl1 = new List<Polyline>();
            Polyline[] seed = new Polyline[3];

            Point3d[] pline = new Point3d[7];                                                                //Creates the Seed Polyline, Base Module for the Hexagon Module
            Point3d[] pline1 = new Point3d[7];
            Point3d[] pline2 = new Point3d[7];

            // Seed hexagon 0 starts at the plane origin and walks edges of length L1 whose
            // directions are the plane X axis turned by 0°, 60°, 120°, 180° and 240°, with the
            // last edge closing back to the origin, so its first edge is horizontal.
            pline[0] = Pl.Origin;
            pline[1] = Pl.XAxis * (L1) + pline[0];
            Vector3d Va = Pl.XAxis;
            Va.Rotate(Math.PI / 3, Pl.ZAxis);
            pline[2] = pline[1] + Va * L1;
            Vector3d Vb = Pl.XAxis;
            Vb.Rotate(2 * Math.PI / 3, Pl.ZAxis);
            pline[3] = pline[2] + Vb * L1;
            Vector3d Vc = Pl.XAxis;
            Vc = -1 * Vc;
            pline[4] = pline[3] + Vc * L1;
            Vector3d Vj = Vc;
            Vj.Rotate(Math.PI / 3, Pl.ZAxis);
            pline[5] = pline[4] + Vj * L1;
            pline[6] = pline[0];
            Polyline polyline = new Polyline(pline);
            seed[0] = polyline;

            // Vd is (1.5 L1, sin60 L1 ≈ 0.866 L1) in plane coordinates. Seed 1 is seed 0 moved by
            // Vd with its vertex list starting at the third corner, so its first segment runs
            // along the 120° edge instead of the 0° edge.
            Vector3d Vd = Pl.XAxis * L1 + L1 * Pl.YAxis * Math.Sin(Math.PI / 3) + L1 * Pl.XAxis * Math.Cos(Math.PI / 3);
            pline1[0] = pline[2] + Vd;
            pline1[1] = pline[3] + Vd;
            pline1[2] = pline[4] + Vd;
            pline1[3] = pline[5] + Vd;
            pline1[4] = pline[0] + Vd;
            pline1[5] = pline[1] + Vd;
            pline1[6] = pline[2] + Vd;
            Polyline polyline1 = new Polyline(pline1);
            seed[1] = polyline1;

            // Ve is (1.5 L1, -0.866 L1); seed 2 is seed 0 moved by Ve with its vertex list
            // starting at the fifth corner, so its first segment runs along the 240° edge.
            Vector3d Ve = Pl.XAxis * L1 + L1 * Pl.YAxis * Math.Sin(-Math.PI / 3) + L1 * Pl.XAxis * Math.Cos(Math.PI / 3);
            pline2[0] = pline[4] + Ve;
            pline2[1] = pline[5] + Ve;
            pline2[2] = pline[0] + Ve;
            pline2[3] = pline[1] + Ve;
            pline2[4] = pline[2] + Ve;
            pline2[5] = pline[3] + Ve;
            pline2[6] = pline[4] + Ve;
            Polyline polyline2 = new Polyline(pline2);
            seed[2] = polyline2;                                                                            //Finish constructing the base hexagonal module

            for (int j = 0; j < yv; j++)
            {
                for (int i = 0; i < xv; i++)                                                                // This is used to translate/move the base hexagonal module into the correct position to build the hexagonal grid
                {
                    // Even rows are offset by 3 L1 per column and 3·sin60·L1 ≈ 2.598 L1 per row,
                    // and they leave out seeds 1 and 2 in the last column. For Ex = 2 and Ey = 1
                    // this builds seeds 0, 1 and 2 at column 0 and only seed 0 at column 1, four
                    // hexagons in total.
                    if (j % 2 == 0)
                    {
                        Vector3d Vn = Pl.XAxis * L1 * 3 * i + L1 * 3 * Pl.YAxis * Math.Sin(Math.PI / 3) * j;
                        pl[j, i, 0] = seed[0].Duplicate();
                        Transform m = Transform.Translation(Vn);
                        pl[j, i, 0].Transform(m);
                        pl1.Add(pl[j, i, 0]);
                        if (!(i == xv - 1))
                        {
                            pl[j, i, 1] = seed[1].Duplicate();
                            Transform m1 = Transform.Translation(Vn);
                            pl[j, i, 1].Transform(m1);
                            pl1.Add(pl[j, i, 1]);

                            pl[j, i, 2] = seed[2].Duplicate();
                            Transform m2 = Transform.Translation(Vn);
                            pl[j, i, 2].Transform(m2);
                            pl1.Add(pl[j, i, 2]);
                        }
                    }
                    if (j % 2 == 1)
                    {
                        // Odd rows use the same offsets shifted back by 1.5 L1 in X, and they skip
                        // seed 0 in the first column.
                        Vector3d Vo = Pl.XAxis * L1 * 3 * i + L1 * 3 * Pl.YAxis * Math.Sin(Math.PI / 3) * j - Pl.XAxis * L1 * 1.5;
                        if (i != 0)
                        {
                            pl[j, i, 0] = seed[0].Duplicate();
                            Transform m3 = Transform.Translation(Vo);
                            pl[j, i, 0].Transform(m3);
                            pl1.Add(pl[j, i, 0]);
                        }
                        pl[j, i, 1] = seed[1].Duplicate();
                        Transform m4 = Transform.Translation(Vo);
                        pl[j, i, 1].Transform(m4);
                        pl1.Add(pl[j, i, 1]);

                        pl[j, i, 2] = seed[2].Duplicate();
                        Transform m5 = Transform.Translation(Vo);
                        pl[j, i, 2].Transform(m5);
                        pl1.Add(pl[j, i, 2]);
                    }
                }
            }                                                                                               //Finish Translating base Hexagonal module and Creating the Hexagonal Grid

            foreach (Polyline pli in pl1)
            {
                List<Line> lines = new List<Line>();
                // tilings collects the six placed curves of one hexagon; once all are placed, they
                // are joined where their ends meet and the joined results are added to the output.
                List<Curve> tilings = new List<Curve>();
                // GetSegments follows the vertex order, so which edge is segment 0 depends on the
                // corner the seed started at.
                lines.AddRange(pli.GetSegments());



                
                // These checks run on every pass but change C1 only once, because after padding C1
                // holds three entries and the checks fail for later hexagons. With one input
                // curve, all three entries refer to the same curve object.
                if (C1.Count == 1) { C1.Add(C1[0]); C1.Add(C1[0]); } //If only 1 curve given for tiling, curves 2 and 3, are duplicates and are rotated/transformed when placed on the hexagon
                if (C1.Count == 2) { C1.Add(C1[0]); } //If 2  curves given for tiling, curve 3 is a duplicate of curve 1 and/or curve rotated.

                double L2 = C1[0].PointAtStart.DistanceTo(C1[0].PointAtEnd);
                // Every edge has length L1, so each curve is scaled so its chord equals L1; the
                // scaling changes the local copies held in C1.
                double L3 = L1;
                // For a curve with chord 2 and L1 = 1, the factor is 0.5. Once a curve is scaled
                // its chord equals L1, so on later hexagons, and for entries sharing one curve
                // object, the factor is 1.
                double scale = L3 / L2;
                C1[0].Scale(scale);
                double L4 = C1[1].PointAtStart.DistanceTo(C1[1].PointAtEnd);
                double scale1 = L3 / L4;
                C1[1].Scale(scale1);
                double L5 = C1[2].PointAtStart.DistanceTo(C1[2].PointAtEnd);
                double scale2 = L3 / L5;
                C1[2].Scale(scale2);

                Vector3d tempV1 = new Vector3d(C1[0].PointAtEnd - C1[0].PointAtStart);                    //Orients/Positions Escher curves on top of the hexagon edge of each polyline
                Vector3d tempV2 = tempV1;
                C1[0].TryGetPlane(out Plane P2);
                tempV2.Rotate(Math.PI / 2, P2.ZAxis);
                // The source frame has its origin at the curve's start, X along its chord, and Y
                // as the chord turned +90° about the normal of the curve's own plane.
                Plane P1 = new Plane(C1[0].PointAtStart, tempV1, tempV2);
                Vector3d tempV4 = new Vector3d(lines[0].To - lines[0].From);
                Vector3d tempV5 = tempV4;
                tempV5.Rotate(Math.PI / 2, Pl.ZAxis);
                // The target frame on segment 0 has its origin at the segment's start, X along the
                // segment, and Y turned +90° about the base plane normal, so PlaneToPlane lays the
                // curve's chord exactly on the edge.
                Plane P3 = new Plane(lines[0].From, tempV4, tempV5);
                Curve Ca1 = C1[0].DuplicateCurve();
                Transform t1 = Transform.PlaneToPlane(P1, P3);
                Ca1.Transform(t1);
                tilings.Add(Ca1);

                Vector3d tempV7 = new Vector3d(lines[1].From - lines[1].To);
                Vector3d tempV8 = tempV7;
                tempV8.Rotate(Math.PI / 2, Pl.ZAxis);
                // Segment 1 gets a frame at its end point with X pointing back along it, so the
                // second copy of curve 1 runs from that edge's end to its start.
                Plane P5 = new Plane(lines[1].To, tempV7, tempV8);
                Curve Cb1 = C1[0].DuplicateCurve();
                Transform t2 = Transform.PlaneToPlane(P1, P5);
                Cb1.Transform(t2);
                tilings.Add(Cb1);

                //--------------------------------------------------
                Vector3d tempV10 = new Vector3d(C1[1].PointAtEnd - C1[1].PointAtStart);                   //Curve 2 placement along edge 2/3
                Vector3d tempV11 = tempV10;
                C1[1].TryGetPlane(out Plane P4);
                // Turning by -90° gives this source frame a normal opposite to the curve plane's
                // normal, so curves 2 and 3 come out mirrored across their chords compared with
                // how curve 1 is placed.
                tempV11.Rotate(-Math.PI / 2, P4.ZAxis);
                Plane P6 = new Plane(C1[1].PointAtStart, tempV10, tempV11);
                Vector3d tempV12 = new Vector3d(lines[2].To - lines[2].From);
                Vector3d tempV13 = tempV12;
                tempV13.Rotate(Math.PI / 2, Pl.ZAxis);
                Plane P7 = new Plane(lines[2].From, tempV12, tempV13);
                Curve Ca2 = C1[1].DuplicateCurve();
                Transform t3 = Transform.PlaneToPlane(P6, P7);
                Ca2.Transform(t3);
                tilings.Add(Ca2);

                // As with segment 1, segment 3 gets a reversed frame, so curve 2's second copy
                // runs from that edge's end to its start.
                Vector3d tempV14 = new Vector3d(lines[3].From - lines[3].To);
                Vector3d tempV15 = tempV14;
                tempV15.Rotate(Math.PI / 2, Pl.ZAxis);
                Plane P8 = new Plane(lines[3].To, tempV14, tempV15);
                Curve Cb2 = C1[1].DuplicateCurve();
                Transform t4 = Transform.PlaneToPlane(P6, P8);
                Cb2.Transform(t4);
                tilings.Add(Cb2);
                //--------------------------------------------------
                Vector3d tempV16 = new Vector3d(C1[2].PointAtEnd - C1[2].PointAtStart);                    //Curve 3 placement along edge 4/5
                Vector3d tempV17 = tempV16;
                C1[2].TryGetPlane(out Plane P9);
                // This is the same mirrored source frame used for curve 2, here serving segments 4
                // and 5.
                tempV17.Rotate(-Math.PI / 2, P9.ZAxis);
                Plane P10 = new Plane(C1[2].PointAtStart, tempV16, tempV17);
                Vector3d tempV18 = new Vector3d(lines[4].To - lines[4].From);
                Vector3d tempV19 = tempV18;
                tempV19.Rotate(Math.PI / 2, Pl.ZAxis);
                Plane P11 = new Plane(lines[4].From, tempV18, tempV19);
                Curve Ca3 = C1[2].DuplicateCurve();
                Transform t5 = Transform.PlaneToPlane(P10, P11);
                Ca3.Transform(t5);
                tilings.Add(Ca3);

                Vector3d tempV20 = new Vector3d(lines[5].From - lines[5].To);
                Vector3d tempV21 = tempV20;
                tempV21.Rotate(Math.PI / 2, Pl.ZAxis);
                Plane P12 = new Plane(lines[5].To, tempV20, tempV21);
                Curve Cb3 = C1[2].DuplicateCurve();
                Transform t6 = Transform.PlaneToPlane(P10, P12);
                Cb3.Transform(t6);
                tilings.Add(Cb3);
                //--------------------------------------------------
                
                curves.AddRange(Curve.JoinCurves(tilings));
                tilings.Clear();
                lines.Clear();

            }
            DA.SetDataList(0, curves);
        }

        

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.ESH02;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("5cfa9c16-d030-421d-96cd-ad45e74cf7f4"); }
        }
    }
}
