/*
 * Builds a Grasshopper component that lays out a patch of the snub trihexagonal tiling as closed
 * polyline outlines on a chosen plane. SolveInstance reads the plane, edge length and column and
 * row counts, then places copies of a nine-cell module built by Lpl (one hexagon and eight
 * triangles) at offsets computed per row and column. Each row adds full modules inside it and
 * takes only some cells of the module at its left and right ends. Every chosen outline goes into
 * one flat output list.
 */
using System;
using System.Collections.Generic;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using static Parakeet.ArabesquePattern;
using Rhino;
using Rhino.Geometry;
using Rhino.Collections;
using System.Management.Instrumentation;
// In order to load the result of this wizard, you will also need to
// add the output bin/ folder of this project to the list of loaded
// folder in Grasshopper.
// You can use the _GrasshopperDeveloperSettings Rhino command for that.

namespace Parakeet
{
    public class SemiGridA : GH_Component
    {
        public SemiGridA()
          : base("Snub Trihexagonal", "Tiling A sr",
            "Creates a Euclidean semi-regular tiling consisting of convex polygons " +
            "with vertex configuration of (3.3.3.3.6), also known as Snub Trihexagonal tiling.",
              "Parakeet", "Tiling")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {

            // Defaults to world XY; every cell position is built from this plane's origin and its
            // X and Y axes.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // Edge length of every hexagon and triangle; the step from one column to the next
            // along X is 7 times this value.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            // Number of module columns per row; zero or less leaves every row empty, because the
            // left-edge pieces are also gated on X > 0.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells" +
                " in Base Plane X direction", GH_ParamAccess.item, 2);
            // Number of rows, stacked along the plane's Y axis.
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells" +
                " in Base Plane Y direction", GH_ParamAccess.item, 5);

        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time t = new Time();
            // When the Time check fails, its message is shown as an error and nothing is output.
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
                return;
            }

            Plane P = new Plane();
            double S = 1;
            int X = 5;
            int Y = 5;
            // If any input cannot be read the method stops with no output; otherwise the read
            // values replace these initial ones.
            if (!DA.GetData(0, ref P)) { return; }
            if (!DA.GetData(1, ref S)) { return; }
            if (!DA.GetData(2, ref X)) { return; }
            if (!DA.GetData(3, ref Y)) { return; }


            List<Polyline> polylines = new List<Polyline>();
            List<Polyline> polylines2 = new List<Polyline>();
            polylines.AddRange(Lpl(P, S));
            // Each row j shifts left by S/2 and up by 1.5*S*sqrt(3), since tan 60 degrees is
            // sqrt(3); for S = 1 that is about 2.598 per row.
            for (int j = 0; j < Y; j++)
            {
                if (X > 0)
                {
                    Vector3d c1 = P.XAxis;
                    Vector3d c2 = P.YAxis;
                    // Left edge: the module sits 1.5*S left of the row start and S*sqrt(3)/2
                    // higher, and only its cell at index 4 (the triangle pt3, pt5, pt9) is taken
                    // here.
                    Point3d pt1 = P.Origin + (-1 * S / 2) * j * c1 + (-1.5 * S) * c1;
                    pt1 += 3 * (S / 2) * Math.Tan(Math.PI / 3) * j * c2 + (0.5 * S) * Math.Tan(Math.PI / 3) * c2;
                    polylines2.Add(Lpl(new Plane(pt1, P.XAxis, P.YAxis), S)[4]);
                }
                for (int i = 0; i < X; i++)
                {
                    Vector3d c1 = P.XAxis;
                    Vector3d c2 = P.YAxis;
                    // Column i starts 7*S further along X; with S = 1, column 2 of row 1 starts at
                    // x = 14 - 0.5 = 13.5 and y about 2.598.
                    Point3d pt2 = P.Origin + (7 * S * i) * c1 + (-S / 2) * j * c1;
                    pt2 += 3 * (S / 2) * Math.Tan(Math.PI / 3) * j * c2;


                    // Each column uses three modules: at pt2, at pt3 (2.5*S right and S*sqrt(3)/2
                    // down) and at pt4 (4.5*S right and S*sqrt(3)/2 up).
                    Point3d pt3 = pt2 + (2.5 * S) * c1;
                    pt3 -= (S / 2) * Math.Tan(Math.PI / 3) * c2;
                    Point3d pt4 = pt2 + (4.5 * S) * c1;
                    pt4 += (S / 2) * Math.Tan(Math.PI / 3) * c2;

                    polylines2.AddRange(Lpl(new Plane(pt2, P.XAxis, P.YAxis), S));
                    polylines2.AddRange(Lpl(new Plane(pt3, P.XAxis, P.YAxis), S));

                    // In the last column the pt4 module keeps only indices 0 to 4, the hexagon and
                    // its first four triangles, so the row ends without the module's rightmost
                    // triangles.
                    if (i == X - 1)
                    {
                        List<Polyline> polylines3 = new List<Polyline> { Lpl(new Plane(pt4, P.XAxis, P.YAxis), S)[0], Lpl(new Plane(pt4, P.XAxis, P.YAxis), S)[1], Lpl(new Plane(pt4, P.XAxis, P.YAxis), S)[2], Lpl(new Plane(pt4, P.XAxis, P.YAxis), S)[3], Lpl(new Plane(pt4, P.XAxis, P.YAxis), S)[4] };
                        polylines2.AddRange(polylines3);
                    }
                    else
                    {
                        polylines2.AddRange(Lpl(new Plane(pt4, P.XAxis, P.YAxis), S));
                    }
                }
                if (X > 0)
                {
                    Vector3d c1 = P.XAxis;
                    Vector3d c2 = P.YAxis;
                    // 7*S - 8.5*S equals -1.5*S, so pt5 lands on the same point as pt1; its cells
                    // 3, 5 and 6, together with cell 4 taken earlier, complete the left-edge piece
                    // of the row.
                    Point3d pt5 = P.Origin + (7 * S - S / 2 * j) * c1 + (-8.5 * S) * c1;
                    pt5 += 3 * (S / 2) * Math.Tan(Math.PI / 3) * j * c2 + (S / 2) * Math.Tan(Math.PI / 3) * c2;
                    List<Polyline> polylines3 = new List<Polyline> { Lpl(new Plane(pt5, P.XAxis, P.YAxis), S)[3], Lpl(new Plane(pt5, P.XAxis, P.YAxis), S)[5], Lpl(new Plane(pt5, P.XAxis, P.YAxis), S)[6] };
                    polylines2.AddRange(polylines3);
                }

            }
            // All outlines go out in one flat list in row order, with no grouping per row or per
            // module.
            DA.SetDataList(0, polylines2);


        }

        /// <summary>
        /// Builds one module with edge Sgm starting at the plane origin: index 0 is a regular
        /// hexagon and indices 1 to 8 are triangles. Points come from stepping Sgm along the unit X
        /// axis and along that axis turned by 60, 120, 180 and 240 degrees about the plane normal.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            Point3d O = Pn.Origin;
            Vector3d Vx = Pn.XAxis;
            Vx.Unitize();


            // With Sgm = 1 on world XY: pt1 (1,0), pt2 (2,0), pt3 (1.5,0.866), pt4 (2.5,0.866),
            // pt5 (2,1.732), pt6 (3,1.732), pt7 (3.5,0.866), pt8 (4,1.732).
            Point3d pt1 = O + Vx * Sgm;
            Point3d pt2 = pt1 + Vx * Sgm;
            // Vx is rotated in place, so each later Rotate adds 60 degrees to the previous
            // direction; moving a point between these steps changes the direction it uses.
            Vx.Rotate(Math.PI / 3, Pn.Normal);
            Point3d pt3 = pt1 + Vx * Sgm;
            Point3d pt4 = pt2 + Vx * Sgm;
            Point3d pt5 = pt3 + Vx * Sgm;
            Point3d pt6 = pt4 + Vx * Sgm;
            Point3d pt7 = pt4 + Pn.XAxis * Sgm;
            Point3d pt8 = pt6 + Pn.XAxis * Sgm;
            Vx.Rotate(Math.PI / 3, Pn.Normal);
            // Continuing the example: pt9 (1,1.732), pt10 (0,1.732), pt11 (-0.5,0.866), pt12
            // (4.5,0.866).
            Point3d pt9 = pt3 + Vx * Sgm;
            Vx.Rotate(Math.PI / 3, Pn.Normal);
            Point3d pt10 = pt9 + Vx * Sgm;
            Vx.Rotate(Math.PI / 3, Pn.Normal);
            Point3d pt11 = pt10 + Vx * Sgm;
            Point3d pt12 = pt7 + Pn.XAxis * Sgm;


            // Each outline repeats its first point at the end so it is closed; the hexagon runs O,
            // pt1, pt3, pt9, pt10, pt11.
            Polyline P1 = new Polyline { O, pt1, pt3, pt9, pt10, pt11, O };
            Polyline P2 = new Polyline { pt1, pt2, pt3, pt1 };
            Polyline P3 = new Polyline { pt2, pt4, pt3, pt2 };
            Polyline P4 = new Polyline { pt3, pt4, pt5, pt3 };
            Polyline P5 = new Polyline { pt3, pt5, pt9, pt3 };
            Polyline P6 = new Polyline { pt4, pt6, pt5, pt4 };
            Polyline P7 = new Polyline { pt4, pt7, pt6, pt4 };
            Polyline P8 = new Polyline { pt7, pt8, pt6, pt7 };
            Polyline P9 = new Polyline { pt7, pt8, pt12, pt7 };
            // SolveInstance picks cells by their index in this list, so this order must be kept.
            List<Polyline> Pls = new List<Polyline> { P1, P2, P3, P4, P5, P6, P7, P8, P9 };
            return Pls;
            
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.A;
            }
        }
        public override GH_Exposure Exposure => GH_Exposure.primary;
        /// <summary>
        /// Each component must have a unique Guid to identify it. 
        /// It is vital this Guid doesn't change otherwise old ghx files 
        /// that use the old ID will partially fail during loading.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("4e9db1d0-745d-4a4d-851d-c6184ffd8927"); }
        }
    }
}
