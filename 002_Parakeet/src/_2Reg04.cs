/*
 * Builds a Grasshopper component that reads a base plane, an edge length and two grid counts, then
 * tiles the plane with squares and equilateral triangles. SolveInstance first passes a Time gate,
 * then works out one patch origin per grid cell, shifting odd columns up by half a row. For each
 * origin it calls Lpl, which builds one 18-polygon patch from that origin and the base axes. All
 * patches go out as one flat list of closed polylines.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino.Geometry;
using Grasshopper.GUI.Base;
using Grasshopper.GUI.Canvas;
using Grasshopper;
using Rhino.Geometry.Intersect;
using Grasshopper.Kernel;
using Rhino;
using Parakeet.Properties;
using System.Security.Cryptography;
using System.CodeDom.Compiler;
using System.Resources;
using static Parakeet.ArabesquePattern;
using Rhino.Display;
using Grasshopper.GUI;
using Rhino.Commands;
using Rhino.DocObjects;


namespace Parakeet
{
    public class _2Reg04 : GH_Component
    {
        public _2Reg04() : base("2-Uniform Tiling D ", "2TilingD", "Creates a Euclidean 2-Uniform tiling consisting of convex polygons with vertex configuration of ([3.3.4.3.4; 4.4.3.3.3])", "Parakeet", "Tiling") { }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The default plane is world XY at the origin, built from the points (0,0,0), (1,0,0)
            // and (0,1,0).
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // Every point scales linearly with Size, so a negative value point-reflects the whole
            // pattern through the plane origin and zero collapses every polygon to a point.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 4);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 2);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            // When the Time check fails, the component shows its message as a warning and sets no
            // output.
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            Plane Pln = new Plane();
            double Sgm = 1;
            int nX = 5;
            int nY = 5;

            // GetData returns false when an input cannot be read, and the solve then stops with no
            // output.
            if (!DA.GetData(0, ref Pln)) return;
            if (!DA.GetData(1, ref Sgm)) return;
            if (!DA.GetData(2, ref nX)) return;
            if (!DA.GetData(3, ref nY)) return;
            Polyline[,] lines = new Polyline[nX, nY];
            var Results = new List<Polyline>();
            var Bph = new List<Polyline>();
            var Prm = new List<Polyline>();
            Bph.AddRange(Lpl(Pln, Sgm));
            // Counts of zero skip the loops and output an empty list.
            for (int j = 0; j < nY; j++)
            {
                for (int i = 0; i < nX; i++)
                {
                    
                    if (i % 2 == 0)
                    {
                        Vector3d XAxis = Pln.XAxis;
                        Vector3d YAxis = Pln.YAxis;
                        // The integer division 360/12 gives 30, so the cosine is cos(π/6) ≈ 0.866.
                        // The column step is Sgm·(0.866 + 1.5) ≈ 2.366·Sgm, which matches the x of
                        // the patch's right tip p10.
                        Point3d origin = Pln.Origin + Sgm * Math.Cos(360/12 * Math.PI/180) * i * XAxis + i * 1.5 * Sgm * XAxis;
                        // The row step is Sgm·(2·0.866 + 3) ≈ 4.732·Sgm, which equals the patch
                        // height up to p18 and p19.
                        origin = origin + 2*Sgm * Math.Cos(360/12 * Math.PI/180) * j * YAxis + 3 * Sgm * YAxis * j;
                        // The cell plane reuses the base axes, so each patch is only translated.
                        Results.AddRange(Lpl(new Plane(origin, Pln.XAxis, Pln.YAxis), Sgm));
                    }
                    else
                    {
                        Vector3d XAxis = Pln.XAxis;
                        Vector3d YAxis = Pln.YAxis;
                        Point3d origin = Pln.Origin + i * 1.5 * Sgm * XAxis + Sgm * Math.Cos(360/12 * Math.PI/180) * i * XAxis;
                        // Odd columns also rise by Sgm·(0.866 + 1.5) ≈ 2.366·Sgm, half a row. With
                        // Sgm = 1, i = 1 and j = 0, the origin is (2.366, 2.366) in plane
                        // coordinates.
                        origin = origin + 2 * Sgm * Math.Cos(360/12 * Math.PI/180) * j * YAxis + 3 * Sgm * YAxis * j + Sgm * Math.Cos(360/12 * Math.PI/180) * YAxis + 1.5 * Sgm * YAxis;
                        Results.AddRange(Lpl(new Plane(origin, Pln.XAxis, Pln.YAxis), Sgm));

                    }
                }

                
            }
            // Patches appear row by row, 18 polylines each, so the default 4 × 2 grid yields 144
            // curves.
            DA.SetDataList(0, Results);

        }
        /// <summary>
        /// Returns 6 squares and 12 triangles, all with edges of length Sgm in Pn. The shapes are
        /// true squares and equilateral triangles only when Pn's axes are unit length and
        /// perpendicular.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            Point3d origin = Pn.Origin;
            Vector3d x = (Pn.XAxis*Sgm); // vector of length Sgm in the direction of base plane' X Axis.
            Vector3d y = (Pn.YAxis*Sgm); // vector of length Sgm in the direction of base plane' Y Axis.
            Vector3d v1 = x;
            Vector3d v3 = x;
            // With unit axes and Sgm = 1, v3 = (0.5, 0.866) at 60° and v1 = (-0.5, 0.866) at 120°.
            v3.Rotate(Math.PI / 3, Pn.ZAxis);
            v1.Rotate(2.0 * Math.PI / 3, Pn.ZAxis);
            Vector3d u3 = y;
            Vector3d u2 = y;
            // Turning y by -60° gives u3 = (0.866, 0.5), and turning it by +60° gives u2 =
            // (-0.866, 0.5).
            u3.Rotate(-1.0 * Math.PI /3, Pn.ZAxis);
            u2.Rotate(Math.PI / 3, Pn.ZAxis);
            // Each point is built from earlier ones, so their order matters. For unit inputs,
            // origin, p1, p2 and p3 form the unit square, and p4 = (1.5, 1.866), p5 = (0.5, 1.866)
            // and p6 = (-0.5, 1.866).
            Point3d p1 = origin + x;
            Point3d p2 = p1 + y;
            Point3d p3 = origin + y;
            Point3d p4 = p2 + v3;
            Point3d p5 = p3 + v3;
            Point3d p6 = p3+ v1;
            Point3d p7 = p6 + y;
            Point3d p8 = p5 + y;
            Point3d p9 = p4 + y;
            // p10 = (2.366, 2.366) and p11 = (-1.366, 2.366) are the patch's side tips.
            Point3d p10 = p4 + u3;
            Point3d p11 = p6 + u2;
            Point3d p12 = p8 + v3;
            Point3d p13 = p7 + v3;
            Point3d p14 = p9 + u3;
            Point3d p15 = p7 + u2;
            Point3d p16 = p12 + u3;
            Point3d p17 = p13 + u2;
            // p18 = (0, 4.732) and p19 = (1, 4.732) form the top edge, which meets the next row's
            // bottom square.
            Point3d p18 = p13 + y;
            Point3d p19 = p12 + y;
            // Each polyline repeats its first point to close, so squares hold five points and
            // triangles four.
            Polyline p1p2p3p4 = new Polyline { origin, p1, p2, p3, origin };
            Polyline p2p4p5 = new Polyline { p2, p4, p5, p2 };
            Polyline p3p2p5 = new Polyline { p3, p2, p5, p3 };
            Polyline p3p5p6 = new Polyline { p3, p5, p6, p3 };
            Polyline p5p4p9p8 = new Polyline { p5, p4, p9, p8, p5 };
            Polyline p6p5p8p7 = new Polyline { p6, p5, p8, p7, p6 };
            Polyline p4p10p9 = new Polyline { p4, p10, p9, p4 };
            Polyline p6p7p11 = new Polyline { p6, p7, p11, p6 };
            Polyline p8p9p12 = new Polyline { p8, p9, p12, p8 };
            Polyline p8p13p12 = new Polyline { p8, p13, p12, p8 };
            Polyline p7p8p13 = new Polyline { p7, p8, p13, p7 };
            Polyline p9p14p16p12 = new Polyline { p9, p14, p16, p12, p9 };
            Polyline p7p13p17p15 = new Polyline { p7, p13, p17, p15, p7 };
            Polyline p10p14p9 = new Polyline { p10, p14, p9, p10 };
            Polyline p11p7p15 = new Polyline { p11, p7, p15, p11 };
            Polyline p13p12p19p18 = new Polyline { p13, p12, p19, p18, p13 };
            Polyline p12p16p19 = new Polyline { p12, p16, p19, p12 };
            Polyline p17p13p18 = new Polyline { p17, p13, p18, p17 };
            List<Polyline> list = new List<Polyline>() { p1p2p3p4, p2p4p5, p3p2p5, p3p5p6, p5p4p9p8, p6p5p8p7, p4p10p9, p6p7p11, p8p9p12, p8p13p12, p7p8p13, p9p14p16p12, p7p13p17p15, p10p14p9, p11p7p15, p13p12p19p18, p12p16p19, p17p13p18 };
            return list;
        }
        protected override System.Drawing.Bitmap Icon => Resources._2TilingD;
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        /// <summary>
        /// Grasshopper identifies the component by this Guid in saved definitions, so it must stay
        /// fixed and unique.
        /// </summary>
        public override System.Guid ComponentGuid => new System.Guid("7032cc58-de9a-476d-a3f1-2f84b3f48fa5");
    }
}
