/*
 * A Grasshopper component that outputs a 2-uniform tiling of regular polygons, all with the same
 * edge length, laid out on a chosen plane. SolveInstance reads the plane, the edge length and the
 * two counts. It then places a repeating twelve-polygon unit built by Lpl on a staggered Ex by Ey
 * grid of origins. At the right end of even rows and the left end of odd rows it adds a subset of
 * an extra unit, picked by index from Lpl's list. The result is one flat list of closed polylines.
 */
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Parakeet
{
    public class _2Reg02 : GH_Component
    {
        /// <summary>
        /// Category "Parakeet" and subcategory "Tiling" choose the ribbon tab and panel; "Parakeet"
        /// is also the category name that MyCategoryIcon gives an icon and the short name "PK".
        /// </summary>
        public _2Reg02()
          : base("2-Uniform Tiling B", "2TilingB", "Creates a Euclidean 2-Uniform tiling consisting of convex polygons with vertex configuration of ([4.6.12 ; 3.4.6.4])",
                "Parakeet", "Tiling")
        {
        }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The default is the world XY plane; Lpl treats this plane's X axis as the 0°
            // direction and its Y axis as the 90° direction for every edge it builds.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // Despite the local name radius, this value is the edge length of every polygon,
            // because Lpl scales each of its edge vectors to exactly this length.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item,1.0);
            // Ex is the number of units per row and Ey is the number of rows; a count of zero
            // leaves the output empty.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 4);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // Each full unit adds twelve closed polylines in Lpl's order; no grouping per unit is
            // kept.
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When TimeChecking returns false, the component shows its message as a warning and
            // returns before setting any output.
            ArabesquePattern.Time time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            // These starting values are overwritten by GetData; the registered defaults (size 1,
            // Ex 3, Ey 4) apply when the inputs are unconnected.
            Plane basePlane = new Plane();
            double radius = 1.0;
            int Ex = 5;
            int Ey = 5;

            if (!DA.GetData(0, ref basePlane)) return;
            if (!DA.GetData(1, ref radius)) return;
            if (!DA.GetData(2, ref Ex)) return;
            if (!DA.GetData(3, ref Ey)) return;

            Polyline[,] vs = new Polyline[Ex,Ey];
            List<Polyline> lpl = new List<Polyline>();
            List<Polyline> dpl = new List<Polyline>();
            List<Polyline> opl = new List<Polyline>();
            dpl.AddRange(Lpl(basePlane, radius));

            // With r = 1 and cos 30° ≈ 0.866, columns sit 2 + 4·0.866 ≈ 5.464 apart along X and
            // rows sit 2·0.866 + 3 ≈ 4.732 apart along Y.
            for (int p = 0; p < Ey; p++)
            {
                for (int q = 0; q < Ex; q++)
                {
                    // Even rows start at x ≈ 0.866r, so with Ex = 3 and r = 1, row 0 gets unit
                    // origins at x ≈ 0.866, 6.330 and 11.794.
                    if (p % 2 == 0)
                    {
                        if (q != Ex - 1)
                        {
                            Vector3d xAxis = basePlane.XAxis;
                            Vector3d yAxis = basePlane.YAxis;
                            Point3d objloc1 = basePlane.Origin + 2 * radius * q * xAxis + 4 * radius * Math.Cos((30.0 / 180) * Math.PI) * q * xAxis + radius * Math.Cos((30.0 / 180) * Math.PI) * xAxis;
                            objloc1 = objloc1 + 2 * radius * Math.Cos((30.0 / 180) * Math.PI) * p * yAxis + 3 * radius * yAxis * p;
                            lpl.AddRange(Lpl(new Plane(objloc1, basePlane.XAxis, basePlane.YAxis), radius));
                        }
                        else
                        {
                            Vector3d xAxis = basePlane.XAxis;
                            Vector3d yAxis = basePlane.YAxis;
                            Point3d objloc1 = basePlane.Origin + 2 * radius * q * xAxis + 4 * radius * Math.Cos((30.0 / 180) * Math.PI) * q * xAxis + radius * Math.Cos((30.0 / 180) * Math.PI) * xAxis;
                            objloc1 = objloc1 + 2 * radius * Math.Cos((30.0 / 180) * Math.PI) * p * yAxis + 3 * radius * yAxis * p;
                            lpl.AddRange(Lpl(new Plane(objloc1, basePlane.XAxis, basePlane.YAxis), radius));
                            // The last column of an even row also places a partial unit one column
                            // spacing further right (x ≈ 17.258 in the example). It keeps indices
                            // 0, 1, 10, 4 and 2: the first hexagon, three squares and a triangle.
                            // Each indexed call rebuilds all twelve polygons and keeps one. With
                            // Ex = 1 the only column takes this branch.
                            Point3d objloc2 = objloc1 + 4 * radius * Math.Cos((30.0 / 180) * Math.PI) * xAxis + 2 * radius * xAxis;
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[0]);
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[1]);
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[10]);
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[4]);
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[2]);
                        }
                    }
                    else
                    {
                        // Odd rows start at x ≈ (3·0.866 + 1)r ≈ 3.598r, which is 2.732r past even
                        // rows, exactly half a column spacing, so rows interlock.
                        if (q == 0)
                        {
                            Vector3d xAxis = basePlane.XAxis;
                            Vector3d yAxis = basePlane.YAxis;
                            Point3d objloc1 = basePlane.Origin + 2 * radius * q * xAxis + radius * xAxis + 4 * radius * Math.Cos((30.0 / 180) * Math.PI) * q * xAxis + 3 * radius * Math.Cos((30.0 / 180) * Math.PI) * xAxis;
                            objloc1 = objloc1 + 2 * radius * Math.Cos((30.0 / 180) * Math.PI) * p * yAxis + 3 * radius * yAxis * p;
                            lpl.AddRange(Lpl(new Plane(objloc1, basePlane.XAxis, basePlane.YAxis), radius));

                            // The first column of an odd row also places a partial unit one column
                            // spacing to the left (x ≈ −1.866 for r = 1). It keeps indices 3, 5,
                            // 6, 7, 8 and 9: two hexagons, three squares and a triangle. Those are
                            // the pieces that fill the gap before the shifted row.
                            Point3d objloc2 = objloc1 - 4 * radius * Math.Cos((30.0 / 180) * Math.PI) * xAxis - 2 * radius * xAxis;
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[3]);
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[5]);
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[6]);
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[7]);
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[8]);
                            lpl.Add(Lpl(new Plane(objloc2, basePlane.XAxis, basePlane.YAxis), radius)[9]);
                        }
                        else
                        {
                            Vector3d xAxis = basePlane.XAxis;
                            Vector3d yAxis = basePlane.YAxis;
                            Point3d objloc1 = basePlane.Origin + 2 * radius * q * xAxis + 4 * radius * Math.Cos((30.0 / 180) * Math.PI) * q * xAxis + 3 * radius * Math.Cos((30.0 / 180) * Math.PI) * xAxis + radius * xAxis;
                            objloc1 = objloc1 + 2 * radius * Math.Cos((30.0 / 180) * Math.PI) * p * yAxis + 3 * radius * yAxis * p;
                            lpl.AddRange(Lpl(new Plane(objloc1, basePlane.XAxis, basePlane.YAxis), radius));
                        }
                    }
                }
            }
            // Only lpl is sent to the output.
            DA.SetDataList(0, lpl);
        }
        /// <summary>
        /// Builds one unit of twelve closed polylines with edge length Sgm. It starts at Pn.Origin
        /// and walks vertex to vertex by adding vectors of length Sgm at multiples of 30° in the
        /// plane. The list order is fixed, and SolveInstance picks partial units from it by index.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            Point3d CenterPt = Pn.Origin;
            Vector3d DistVect = Pn.XAxis * Sgm;

            Vector3d VectA = DistVect;
            // VectA points at −30°, so PointX1 is the second corner of the first hexagon.
            VectA.Rotate((-30.0 / 180) * Math.PI, Pn.ZAxis);
            Point3d PointX1 = CenterPt + VectA;
            Vector3d Vect0 = DistVect;
            // VectA now points at 30°; Vect1 has the same 30° direction.
            VectA.Rotate((60.0 / 180) * Math.PI, Pn.ZAxis);
            Vector3d Vect1 = DistVect;
            Vect1.Rotate((30.0 / 180) * Math.PI, Pn.ZAxis);

            Point3d PointY1 = PointX1 + VectA;
            // VectB points at 90°, Vect2 at 150° and Vect3 at 120°.
            Vector3d VectB = Pn.YAxis * Sgm;
            Point3d PointY2 = PointY1 + VectB;
            Vector3d Vect2 = VectB;
            Vect2.Rotate((60.0 / 180) * Math.PI, Pn.ZAxis);
            Vector3d Vect3 = VectB;
            Vect3.Rotate((30.0 / 180) * Math.PI, Pn.ZAxis);
            Point3d PointX2 = PointY2 + Vect2;
            Point3d PointB = CenterPt + VectB;
            Vector3d Vect4 = VectA;
            // Vect4 points at −60°, perpendicular to the 30° edge from PointX1 to PointY1, which
            // gives the outer side of the square beside it.
            Vect4.Rotate((-90.0 / 180) * Math.PI, Pn.ZAxis);

            Point3d PointXC = PointX1 + Vect4;
            Point3d PointXD = PointY1 + Vect4;
            Point3d PointXE = PointY1 + DistVect;
            Vector3d Vect5 = DistVect;
            // Vect5 points at −30°, perpendicular to the 60° edge from PointXD to PointXE.
            Vect5.Rotate((-30.0 / 180) * Math.PI, Pn.ZAxis);
            Point3d PointYE = PointXD + Vect5;
            Point3d PointYF = PointXE + Vect5;
            Point3d PointYG = PointXE + VectB;
            Point3d PointXF = PointYF + VectA;
            Point3d PointXG = PointYG + VectA;
            Point3d PointYH = PointXF + VectB;
            Point3d PointYI = PointXF + DistVect;
            Point3d PointYJ = PointYH + DistVect;
            Vector3d Vect6 = DistVect;
            // Vect6 points at 60°.
            Vect6.Rotate((60.0 / 180) * Math.PI, Pn.ZAxis);


            Point3d PointYK = PointYH + Vect6;
            Point3d PointYL = PointXG + Vect6;
            Point3d PointYM = PointYK + VectA;
            Point3d PointYN = PointYL + VectB;
            Point3d PointYO = PointYM + VectB;
            Point3d PointYP = PointYN + VectA;
            Point3d PointYQ = PointB + Vect3;
            Point3d PointYR = PointX2 + Vect3;
            
            // PointYS, PointYT, PointYU and PointYV step at 90°, 60°, 30° and 0°, tracing the
            // upper left edges of the dodecagon.
            Point3d PointYS = PointYR + VectB;


            Point3d PointYT = PointYS + Vect6;
            Point3d PointYU = PointYT + Vect1;
            Point3d PointYV = PointYU + DistVect;
            Point3d PointYW = PointYN + Vect3;

            // The first hexagon turns 60° at each corner, with edges at −30°, 30°, 90°, 150°, 210°
            // and 270°. Repeating the first point closes the polyline, as every polygon here does.
            Polyline Pa1 = new Polyline();
            Pa1.Add(CenterPt);
            Pa1.Add(PointX1);
            Pa1.Add(PointY1);
            Pa1.Add(PointY2);
            Pa1.Add(PointX2);
            Pa1.Add(PointB);
            Pa1.Add(CenterPt);

            // Square on the hexagon's 30° edge; index 1.
            Polyline Pa2 = new Polyline();
            Pa2.Add(PointXC);
            Pa2.Add(PointXD);
            Pa2.Add(PointY1);
            Pa2.Add(PointX1);
            Pa2.Add(PointXC);

            // Equilateral triangle between the hexagon, the square above and PointXE; index 2.
            Polyline Pa3 = new Polyline();
            Pa3.Add(PointY1);
            Pa3.Add(PointXD);
            Pa3.Add(PointXE);
            Pa3.Add(PointY1);

            // Square; index 3.
            Polyline Pa4 = new Polyline();
            Pa4.Add(PointYE);
            Pa4.Add(PointYF);
            Pa4.Add(PointXE);
            Pa4.Add(PointXD);
            Pa4.Add(PointYE);

            // Square above the triangle; index 4.
            Polyline Pa5 = new Polyline();
            Pa5.Add(PointY1);
            Pa5.Add(PointXE);
            Pa5.Add(PointYG);
            Pa5.Add(PointY2);
            Pa5.Add(PointY1);

            // Second hexagon; index 5.
            Polyline Pa6 = new Polyline();
            Pa6.Add(PointYF);
            Pa6.Add(PointXF);
            Pa6.Add(PointYH);
            Pa6.Add(PointXG);
            Pa6.Add(PointYG);
            Pa6.Add(PointXE);
            Pa6.Add(PointYF);

            // Square; index 6.
            Polyline Pa7 = new Polyline();
            Pa7.Add(PointXF);
            Pa7.Add(PointYI);
            Pa7.Add(PointYJ);
            Pa7.Add(PointYH);
            Pa7.Add(PointXF);

            // Triangle; index 7.
            Polyline Pa8 = new Polyline();
            Pa8.Add(PointYH);
            Pa8.Add(PointYJ);
            Pa8.Add(PointYK);
            Pa8.Add(PointYH);

            // Square; index 8.
            Polyline Pa9 = new Polyline();
            Pa9.Add(PointYH);
            Pa9.Add(PointYK);
            Pa9.Add(PointYL);
            Pa9.Add(PointXG);
            Pa9.Add(PointYH);

            // Third hexagon; index 9.
            Polyline Pa10 = new Polyline();
            Pa10.Add(PointYK);
            Pa10.Add(PointYM);
            Pa10.Add(PointYO);
            Pa10.Add(PointYP);
            Pa10.Add(PointYN);
            Pa10.Add(PointYL);
            Pa10.Add(PointYK);

            // Square on the first hexagon's upper left edge; index 10.
            Polyline Pa11 = new Polyline();
            Pa11.Add(PointB);
            Pa11.Add(PointX2);
            Pa11.Add(PointYR);
            Pa11.Add(PointYQ);
            Pa11.Add(PointB);

            // The dodecagon has edges stepping by 30° from 0° to 330° around the twelve points,
            // and it shares edges with the three hexagons and several squares; index 11.
            Polyline Pa12 = new Polyline();
            Pa12.Add(PointY2);
            Pa12.Add(PointYG);
            Pa12.Add(PointXG);
            Pa12.Add(PointYL);
            Pa12.Add(PointYN);
            Pa12.Add(PointYW);
            Pa12.Add(PointYV);
            Pa12.Add(PointYU);
            Pa12.Add(PointYT);
            Pa12.Add(PointYS);
            Pa12.Add(PointYR);
            Pa12.Add(PointX2);
            Pa12.Add(PointY2);
            // Keep this order, because SolveInstance selects partial units by these positions.
            List<Polyline> opp = new List<Polyline>
                {
                    Pa1,
                    Pa2,
                    Pa3,
                    Pa4,
                    Pa5,
                    Pa6,
                    Pa7,
                    Pa8,
                    Pa9,
                    Pa10,
                    Pa11,
                    Pa12 };
            return opp;
        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                // The icon comes from the project resources.
                return Properties.Resources._2reg2;
            }
        }

        /// <summary>
        /// Secondary exposure places the component in the second group of the Tiling panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.secondary;

        public override Guid ComponentGuid
        {
            // Grasshopper identifies saved instances of the component by this Guid, so it must
            // stay constant.
            get { return new Guid("563d7ee2-fc00-431e-ba2c-9c5753f3ee62"); }
        }

    }
}
