/*
 * Builds a Grasshopper component that tiles a plane with dodecagons, squares and equilateral
 * triangles, all sharing one edge length. After a Time gate and the input reads, SolveInstance
 * places one patch per cell of an nX by nY grid on a square lattice. Lpl builds each patch from
 * the cell origin and the base axes. All patches go out as one flat list of closed polylines.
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
    public class _2Reg05 : GH_Component
    {
        public _2Reg05() : base("2-Uniform Tiling E ", "2TilingE", "Creates a Euclidean 2-Uniform tiling consisting of convex polygons with vertex configuration of ([4.3.12.3; 12.12.3])", "Parakeet", "Tiling") { }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The default plane is world XY at the origin.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 3);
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
            for (int j = 0; j < nY; j++)
            {
                for (int i = 0; i < nX; i++)
                {
                    
                    Vector3d XAxis = Pln.XAxis;
                    Vector3d YAxis = Pln.YAxis;
                    // The step is Sgm·(2·cos 30° + 2) ≈ 3.732·Sgm in both directions, which equals
                    // the dodecagon's width and height. Neighbouring dodecagons therefore share
                    // their vertical and horizontal edges, for example x = 3.232 for Sgm = 1.
                    Point3d origin = Pln.Origin + 2 * Sgm * Math.Cos(360/12 * Math.PI/180) * i * XAxis + i * 2 * Sgm * XAxis;
                    origin = origin + 2*Sgm * Math.Cos(360/12 * Math.PI/180) * j * YAxis + 2 * Sgm * YAxis * j;
                    Results.AddRange(Lpl(new Plane(origin, Pln.XAxis, Pln.YAxis), Sgm));

                }

                
            }
            // There are six polylines per cell, so the default 3 × 3 grid yields 54 curves.
            DA.SetDataList(0, Results);

        }
        /// <summary>
        /// Returns one dodecagon, one square and four triangles, in that order, all with edges of
        /// length Sgm in Pn.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            Point3d origin = Pn.Origin;
            Vector3d x = (Pn.XAxis * Sgm);
            Vector3d r1 = x;
            Vector3d r2 = x;
            // With unit axes and Sgm = 1, r1 = (0.866, -0.5), r2 = (0.866, 0.5) and r3 = (0.5,
            // 0.866).
            r1.Rotate(-1.0 * Math.PI / 6, Pn.ZAxis);
            r2.Rotate(1.0 * Math.PI / 6, Pn.ZAxis);
            Vector3d r3 = x;
            r3.Rotate(2.0 * Math.PI / 6, Pn.ZAxis);
            Vector3d y = (Pn.YAxis * Sgm);
            Vector3d i1 = y;
            Vector3d i2 = y;
            // i1 = (-0.5, 0.866) and i2 = (-0.866, 0.5). The m1 and m2 below give (-0.866, -0.5)
            // and (-0.5, -0.866).
            i1.Rotate(1.0 * Math.PI / 6, Pn.ZAxis);
            i2.Rotate(2.0 * Math.PI / 6, Pn.ZAxis);
            Vector3d m1 = -1.0 * x;
            m1.Rotate(1.0 * Math.PI / 6, Pn.ZAxis);
            Vector3d m2 = -1.0 * x;
            m2.Rotate(2.0 * Math.PI / 6, Pn.ZAxis);
            Vector3d m3 = -1.0 * y;
            // l1 to l11 walk the dodecagon counterclockwise, each step turning 30°. For example,
            // l3 = (2.732, 0) and l5 = (3.232, 1.866), and the closing edge from l11 = (-0.5,
            // 0.866) back to the origin also has length Sgm.
            Point3d l1 = origin + r1;
            Point3d l2 = l1 + x; 
            Point3d l3 = l2 + r2;
            Point3d l4 = l3 + r3;
            Point3d l5 = l4 + y;
            Point3d l6 = l5 + i1;
            Point3d l7 = l6 + i2;
            Point3d l8 = l7 + -1.0*x;
            Point3d l9 = l8 + m1;
            Point3d l10 = l9 + m2;
            Point3d l11 = l10 + m3;
            // l12 = (0, -1), l13 = (-1, 0) and l14 = (-1, -1) form the square below and left of
            // the origin. l15 = (-1.866, -0.5) and l16 = (-0.5, -1.866) are triangle apexes on its
            // outer sides.
            Point3d l12 = origin + -1.0 * y;
            Point3d l13 = origin + -1.0 * x;
            Point3d l14 = l13 + -1 * y;
            Point3d l15 = l14 + i2;
            Point3d l16 = l14 + -1.0*i1;
            // The dodecagon holds 13 points because the origin repeats to close it.
            Polyline p12l = new Polyline {origin, l1, l2, l3, l4, l5, l6, l7, l8, l9, l10, l11, origin};
            // The origin, l1 and l12 form an equilateral triangle on the dodecagon's first edge.
            Polyline p3l = new Polyline {origin, l1, l12, origin};
            Polyline p3l2 = new Polyline {l13, origin, l11, l13};
            Polyline p4l = new Polyline {l14, l12, origin, l13, l14};
            Polyline p3l3 = new Polyline {l15, l14, l13, l15};
            Polyline p3l4 = new Polyline {l14, l16, l12, l14};
            List<Polyline> list = new List<Polyline>() { p12l, p3l, p3l2, p4l, p3l3, p3l4 };
            return list;
        }
        protected override System.Drawing.Bitmap Icon => Resources._2TilingE;
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override System.Guid ComponentGuid => new System.Guid("100d5731-4ea1-43d3-88eb-d9619d8bad94");
    }
}
