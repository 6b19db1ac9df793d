/*
 * Builds a 4-uniform tiling as a grid of identical patches. Lpl traces one patch of 33 closed
 * polylines (triangles, squares, hexagons and a dodecagon) starting from a plane's origin, and
 * SolveInstance places Ex by Ey copies of that patch. The copies are offset along the base plane's
 * X and Y axes and keep its orientation, and odd columns are shifted along Y by half the row step.
 * All lengths scale linearly with Size, and for positive Ex and Ey the output is one flat list of
 * Ex·Ey·33 polylines. If Time.TimeChecking fails, only a warning is raised.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Geometry;
using System;
using System.Collections.Generic;

namespace Parakeet
{
    public class _4Reg01 : GH_Component
    {
        public _4Reg01()
          : base("4-Uniform Tiling A", "4TilingA", "Creates a Euclidean 4-Uniform tiling consisting of convex polygons with vertex configuration of ([(3.4.6.4)^2 ; (4.6.12)^2])", "Parakeet", "Tiling")
        {
        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources._4reg01;

        public override GH_Exposure Exposure => GH_Exposure.secondary;

        public override Guid ComponentGuid => new Guid("afd0c58d-bc3f-4eeb-8001-7340099e98f8");

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 2);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 2);
        }


        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time TM = new Time();
            if (!TM.TimeChecking()) {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TM.GetMessage());
            }
            else
            {
                Plane P = new Plane();
                double Sgm = 1;
                int Ex = 5;
                int Ey = 5;

                if (!DA.GetData(0, ref P)) { return; }
                if (!DA.GetData(1, ref Sgm)) { return; }
                if (!DA.GetData(2, ref Ex)) { return; }
                if (!DA.GetData(3, ref Ey)) { return; }

                Polyline[,] pl = new Polyline[Ex, Ey];
                List<Polyline> UnionPolylines = new List<Polyline>();
                List<Polyline> PlBase = new List<Polyline>();
                List<Polyline> PlPainted = new List<Polyline>();

                PlBase.AddRange(Lpl(P, Sgm));

                // A zero in either extent leaves the loops with nothing to do, so the output list
                // is empty.
                for (int j = 0; j<Ey; j++)
                {
                    for (int i = 0; i < Ex; i++)
                    {
                        // Both branches use the same X step. Odd columns add a Y offset of
                        // 2·S·cos30° + 1.5·S, which is exactly half the row step. For example, S =
                        // 1, i = 1, j = 0 puts the patch origin at 5.598 X + 3.232 Y.
                        if (i % 2 == 0)
                        {
                            Vector3d V1 = P.XAxis;
                            Vector3d V2 = P.YAxis;
                            // The column step is 3·S·cos30° + 3·S ≈ 5.598·S along X, so with S =
                            // 1, column 2 starts 11.196 units from the origin.
                            Point3d Pt = P.Origin + 3.0 * Sgm * (Math.Cos(Math.PI / 6)) * (double)(i)*V1 + (double)(i) * 3 * Sgm * V1;
                            // The row step is 4·S·cos30° + 3·S ≈ 6.464·S along Y.
                            Pt = Pt + 4.0 * Sgm * (Math.Cos(Math.PI / 6)) * (double)(j)*V2 + 3.0 * Sgm * V2 * (double)(j);
                            // Each copy is built on a new plane at Pt with the base plane's axes,
                            // so no copy is rotated relative to the others.
                            UnionPolylines.AddRange(Lpl(new Plane(Pt, P.XAxis, P.YAxis), Sgm));
                        }
                        else
                        {
                            Vector3d V1 = P.XAxis;
                            Vector3d V2 = P.YAxis;
                            Point3d Pt = P.Origin + (double)(i) * 3 * Sgm * V1 + 3.0 * Sgm * (Math.Cos(Math.PI / 6)) * (double)(i)*V1;
                            Pt = Pt + 4.0 * Sgm * (Math.Cos(Math.PI / 6)) * (double)(j)*V2 + 3.0 * Sgm * V2 * (double)(j) + 2.0 * Sgm * (Math.Cos(Math.PI / 6)) * V2 + 3.0 /2* Sgm * V2;
                            UnionPolylines.AddRange(Lpl(new Plane(Pt, P.XAxis, P.YAxis), Sgm));
                        }
                    }
                }


                DA.SetDataList(0, UnionPolylines);
            }

        }

        /// <summary>
        /// Traces the patch by walking from the plane origin with fixed step vectors of length Sgm,
        /// where each new vertex is an earlier vertex plus one step. Every polygon is closed by
        /// repeating its first point. Neighbouring polygons reuse the same Point3d values, so their
        /// shared edges coincide exactly.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            // The step vectors are V1 along the plane's X axis, V1AntiRota and V1NormRota at +60°
            // and -60°, and V2 and V3 at +30° and -30°. Vector3d is a struct, so each Rotate
            // changes only its own copy.
            Vector3d V1 = Pn.XAxis * Sgm;
            Vector3d V1AntiRota = V1;
            V1AntiRota.Rotate(Math.PI/3, Pn.ZAxis);
            Vector3d V1NormRota = V1;
            V1NormRota.Rotate(-Math.PI / 3, Pn.ZAxis);

            Point3d Pt0 = Pn.Origin;
            Point3d Pt1 = Pt0 + V1;
            Point3d Pt2 = Pt0 + V1AntiRota;
            Polyline Pl0 = new Polyline(new Point3d[] { Pt0, Pt1, Pt2 ,Pt0});
            Vector3d V2 = V1;
            // The edge from Pt2 to Pt1 points at -60°, and V2 at +30° is perpendicular to it. So
            // Pl1, built by offsetting that edge by V2, is a square on the triangle's edge.
            V2.Rotate(Math.PI / 6, Pn.ZAxis);
            Point3d Pt3 = Pt2 + V2;
            Point3d Pt4 = Pt1 + V2;
            Polyline Pl1 = new Polyline(new Point3d[] { Pt1, Pt4, Pt3, Pt2, Pt1 });
            Vector3d V3 = V1;
            V3.Rotate(-Math.PI / 6, Pn.ZAxis);
            Point3d Pt5 = Pt1 + V3;
            Polyline Pl2 = new Polyline(new Point3d[] { Pt1, Pt5, Pt4, Pt1 });
            Point3d Pt6 = Pt4 + V1;
            Point3d Pt7 = Pt5 + V1;
            Polyline Pl3 = new Polyline(new Point3d[] { Pt5, Pt7, Pt6, Pt4, Pt5 });
            Point3d Pt8 = Pt7 + V2;
            Polyline Pl4 = new Polyline(new Point3d[] { Pt7, Pt8, Pt6, Pt7 });
            Point3d Pt9 = Pt6 + V1AntiRota;
            Point3d PtA = Pt8 + V1AntiRota;
            Polyline Pl5 = new Polyline(new Point3d[] { Pt6, Pt8, PtA, Pt9, Pt6 });
            Point3d PtB = Pt9 + V2;
            Polyline Pl6 = new Polyline(new Point3d[] { Pt9, PtA, PtB, Pt9 });
            Point3d PtC = Pt3 + V1AntiRota;
            Point3d PtD = PtC + V1;
            // Pl7 is a six-vertex polygon whose corners all come from the triangles and squares
            // built around it.
            Polyline Pl7 = new Polyline(new Point3d[] { Pt3, Pt4, Pt6, Pt9, PtD, PtC, Pt3 });
            Point3d PtE = PtD + V2;
            Polyline Pl8 = new Polyline(new Point3d[] { PtD, Pt9, PtB, PtE, PtD });
            Point3d PtF = PtE + V1;
            Polyline Pl9 = new Polyline(new Point3d[] { PtE, PtB, PtF, PtE });
            Point3d PtG = Pt8 + V1;
            Polyline Pl10 = new Polyline(new Point3d[] { Pt8, PtG, PtA, Pt8 });
            Point3d PtH = Pt7 + V3;
            Polyline Pl11 = new Polyline(new Point3d[] { Pt7, PtH, Pt8, Pt7 });
            Point3d PtI = PtH + V1;
            Polyline Pl12 = new Polyline(new Point3d[] { PtH, PtI, PtG, Pt8, PtH });
            Point3d PtJ = PtI + V2;
            Polyline Pl13 = new Polyline(new Point3d[] { PtI, PtJ, PtG, PtI });
            // The -60° step V1NormRota is used only here, to turn the walk.
            Point3d PtK = PtJ + V1NormRota;
            Point3d PtL = PtI + V1NormRota;
            Polyline Pl14 = new Polyline(new Point3d[] { PtI, PtL, PtK, PtJ, PtI });
            Point3d PtM = PtL + V3;
            Polyline Pl15 = new Polyline(new Point3d[] { PtL, PtM, PtK, PtL });
            Point3d PtN = PtM + V2;
            Polyline Pl16 = new Polyline(new Point3d[] { PtM, PtN, PtK, PtM });
            Point3d PtO = PtK + V1AntiRota;
            Point3d PtP = PtN + V1AntiRota;
            Polyline Pl17 = new Polyline(new Point3d[] { PtK, PtN, PtP, PtO, PtK });
            Polyline Pl18 = new Polyline(new Point3d[] { PtJ, PtK, PtO, PtJ });
            Point3d PtQ = PtO + V2;
            Polyline Pl19 = new Polyline(new Point3d[] { PtO, PtP, PtQ, PtO });
            Point3d PtR = PtQ + V1;
            Point3d PtS = PtP + V1;
            Polyline Pl20 = new Polyline(new Point3d[] { PtP, PtS, PtR, PtQ, PtP });
            Point3d PtT = PtQ + V1AntiRota;
            Polyline Pl21 = new Polyline(new Point3d[] { PtQ, PtR, PtT, PtQ });
            Point3d PtU = PtT + V2;
            Point3d PtV = PtR + V2;
            Polyline Pl22 = new Polyline(new Point3d[] { PtT, PtR, PtV, PtU, PtT });
            // PtW steps along the plane's Y axis, a 90° step that none of the rotated copies of V1
            // provides. PtZ below steps back along -X.
            Point3d PtW = PtT + Pn.YAxis * Sgm;
            Polyline Pl23 = new Polyline(new Point3d[] { PtT, PtU, PtW, PtT });
            Point3d PtX = PtW + V1AntiRota;
            Point3d PtY = PtU + V1AntiRota;
            Polyline Pl24 = new Polyline(new Point3d[] { PtW, PtU, PtY, PtX, PtW });
            Point3d PtZ = PtX - Pn.XAxis * Sgm;
            Polyline Pl25 = new Polyline(new Point3d[] { PtW, PtX, PtZ, PtW });
            Point3d Pta = PtF + V2;
            Point3d Ptb = Pta + V1;
            // Pl26 has twelve distinct vertices, making it the patch's dodecagon, and it closes
            // back at PtA.
            Polyline Pl26 = new Polyline(new Point3d[] { PtA, PtG, PtJ, PtO, PtQ, PtT, PtW, PtZ, Ptb, Pta, PtF, PtB, PtA });
            Point3d Ptc = PtS + V2;
            Polyline Pl27 = new Polyline(new Point3d[] { PtR, Ptc, PtV, PtR });
            Polyline Pl28 = new Polyline(new Point3d[] { PtS, Ptc, PtR, PtS });
            Point3d Ptd = PtV + V1;
            Point3d Pte = Ptc + V1;
            Polyline Pl29 = new Polyline(new Point3d[] { Ptc, Pte, Ptd, PtV, Ptc });
            Point3d Ptf = Pte + V2;
            Point3d Ptg = Ptd + V1AntiRota;
            Point3d Pth = Ptf + V1AntiRota;
            Polyline Pl30 = new Polyline(new Point3d[] { Ptd, Pte, Ptf, Ptd });
            Polyline Pl31 = new Polyline(new Point3d[] { Ptd, Ptf, Pth, Ptg, Ptd });
            Point3d Pti = PtY + V1;
            // Pl32 is a second six-vertex polygon and shares one edge each with Pl22, Pl29, Pl31
            // and Pl24.
            Polyline Pl32 = new Polyline(new Point3d[] { PtV, Ptd, Ptg, Pti, PtY, PtU, PtV });


            // The list holds 33 polylines, but Pl8 comes before Pl7. Index 7 is therefore Pl8 and
            // index 8 is Pl7, which matters to anything that picks polygons by index.
            List<Polyline> PLCs = new List<Polyline>
            {
                Pl0, Pl1, Pl2, Pl3, Pl4, Pl5, Pl6, Pl8, Pl7, Pl9, Pl10, Pl11, Pl12, Pl13, Pl14, Pl15, Pl16, Pl17, Pl18, Pl19, Pl20, Pl21, Pl22,
                Pl23, Pl24, Pl25, Pl26, Pl27, Pl28, Pl29, Pl30, Pl31, Pl32
            };

            return PLCs;
        }

    }
}
