using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.Collections;
using Rhino.Geometry.Collections;
using Grasshopper;
using System.Drawing.Text;
using Grasshopper.GUI;


namespace Parakeet
{
    public class SemiGridC : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public SemiGridC()
          : base("Rhombitrihexagonal ", "Tiling C sr",
              "Creates a Euclidean semi-regular tiling consisting of convex polygons" +
              " with vertex configuration of (3.4.6.4), also known as" +
              " Rhombitrihexagonal tiling",
              "Parakeet", "Tiling")
        {
		
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0),
                                                                           new Point3d(1, 0, 0), new Point3d(0, 1, 0)));

            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1.00);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 5);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 4);


        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {

            //Time Limit
            ArabesquePattern.Time t = new ArabesquePattern.Time();


            // The check runs before any input is read; when it fails the component only shows the
            // warning text and sets no output, so Grid Cells stays empty.
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, t.GetMessage());
                return;
            }

            else
            {
                Plane pl = new Plane();
                double s = 1.00;
                int x = 5;
                int y = 5;

                // Each read stops the solve without output if the input cannot be fetched; the
                // initial values above are replaced on a successful read.
                if (!DA.GetData(0, ref pl)) return;
                if (!DA.GetData(1, ref s)) return;
                if (!DA.GetData(2, ref x)) return;
                if (!DA.GetData(3, ref y)) return;

                List<Polyline> UC = new List<Polyline>();
                List<Polyline> G = new List<Polyline>();

                UC.AddRange(Lpl(pl, s));

                // Rows are laid out by j and columns by i; an x or y of zero or less makes these
                // loops, and the left-edge cell below, add nothing.
                for (int j = 0; j < y; j++)
                {
                    for (int i = 0; i < x; i++)
                    {
                        // Even and odd columns share the same X step and differ only in a vertical
                        // stagger, which lets the hexagons of neighbouring columns interlock.
                        if (i % 2 == 0)
                        {
                            double a;
                            a = 60 * Math.PI / 180;

                            Vector3d xdir = pl.XAxis;
                            Vector3d ydir = pl.YAxis;
                            // The column step is s·cos30° + 1.5·s, about 2.366 for s = 1, so
                            // column i = 2 starts about 4.732 along X; the row step below is
                            // s·tan60° + s, about 2.732 for s = 1.
                            Point3d p1 = pl.Origin + ((s * Math.Cos(30 * Math.PI / 180)) * i) * xdir + (((double)i * 1.5) * s * xdir);
                            p1 = p1 + (s * Math.Tan(a) * j) * ydir + s * ydir * (double)j;


                            // In the last column only indices 0 to 3 are kept, dropping the
                            // triangle and square built at the hexagon's right vertex so nothing
                            // extends past the last hexagon; each Lpl call here rebuilds the same
                            // six outlines for the same plane.
                            if (i == x - 1)
                            {
                                List<Polyline> Pl = new List<Polyline>() { Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s)[0], Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s)[1], Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s)[2],Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s)[3] };
                                G.AddRange(Pl);
                            }

                            else
                            {
                                G.AddRange(Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s));
                            }

                        }
                        else
                        {
                            double a;
                            a = 60 * Math.PI / 180;

                            Vector3d xdir = pl.XAxis;
                            Vector3d ydir = pl.YAxis;
                            Point3d p1 = pl.Origin + ((s * Math.Cos(30 * Math.PI / 180)) * i) * xdir + (((double)i * 1.5) * s * xdir);
                            // Odd columns are raised by s/2 + s/2·tan60°, about 1.366 for s = 1,
                            // exactly half the row step, so their hexagons sit between those of
                            // the even columns beside them.
                            p1 = p1 + (s * Math.Tan(a) * j) * ydir + s * ydir * (double)j + ((s / 2) + (s / 2 * Math.Tan(a))) * ydir;

                            if (i == x - 1)
                            {
                                List<Polyline> Pl = new List<Polyline>() { Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s)[0], Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s)[1], Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s)[2], Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s)[3] };
                                G.AddRange(Pl);
                            }

                            else
                            {
                                G.AddRange(Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s));
                            }

                        }
                    }

                    // Once per row, a cell is placed one column step left of column 0 with the
                    // odd-column stagger (s·cos30° + 0.5·s is the same 1.366 for s = 1), and only
                    // its right-vertex triangle and square, indices 4 and 5, are kept to fill the
                    // left edge of the patch.
                    if (x > 0)
                    {
                        double a;
                        a = 60 * Math.PI / 180;

                        Vector3d xdir3 = pl.XAxis;
                        Vector3d ydir3 = pl.YAxis;
                        Point3d pt7 = pl.Origin + ((-1 * s * Math.Cos(30 * Math.PI / 180)) * xdir3) + ((-1.5 * s) * xdir3);
                        pt7 = pt7 + (s * Math.Tan(a) * j) * ydir3 + s * ydir3 * (double)j + (s * Math.Cos(30 * Math.PI / 180) * ydir3) + (0.5 * s * ydir3);

                        List<Polyline> Pl1 = new List<Polyline>() { Lpl(new Plane(pt7, pl.XAxis, pl.YAxis), s)[4], Lpl(new Plane(pt7, pl.XAxis, pl.YAxis), s)[5] };
                        G.AddRange(Pl1);
                    }
                }

                // All outlines go out as one flat list in row order, each cell's pieces in the
                // order Lpl returns them, minus the dropped ones.
                DA.SetDataList(0, G);
            }
        }


        //Convex Polygnos with Vertex Configurations of (3.4.6.4) on  Euclidean Plane Start

        public List<Polyline> Lpl(Plane Pn, double Sgm)      // Pn - Base Plane, Sgm - Size
        {
            // Builds one cell of edge length Sgm in the plane Pn: a regular hexagon with its first
            // vertex at the plane origin, walked counterclockwise about the normal, plus the
            // triangles and squares around its left and right vertices.
            Point3d pt = Pn.Origin;

            Vector3d x_dir = Pn.XAxis; x_dir.Unitize();

            Point3d pt1 = pt + Pn.XAxis * Sgm;

            Vector3d x_dir1 = x_dir;
            // Rotating in 60° steps gives edge directions of 60°, 120°, 180° and 240° from X; the
            // sixth hexagon edge is the closing segment back to pt.
            x_dir1.Rotate((60 * Math.PI / 180), Pn.Normal);
            Vector3d x_dir2 = x_dir1;
            x_dir2.Rotate((60 * Math.PI / 180), Pn.Normal);
            Vector3d x_dir3 = x_dir2;
            x_dir3.Rotate((60 * Math.PI / 180), Pn.Normal);
            Vector3d x_dir4 = x_dir3;
            x_dir4.Rotate((60 * Math.PI / 180), Pn.Normal);
            // x_dir5 points at 210° and x_dir6 at 330°; subtracting x_dir6 moves along 150°, and
            // negating x_dir5 moves along 30°.
            Vector3d x_dir5 = -1 * x_dir;
            x_dir5.Rotate((30 * Math.PI / 180), Pn.Normal);
            Vector3d x_dir6 = x_dir4;
            x_dir6.Rotate((90 * Math.PI / 180), Pn.Normal);

            Point3d pt2 = pt1 + x_dir1 * Sgm;
            Point3d pt3 = pt2 + x_dir2 * Sgm;
            Point3d pt4 = pt3 + x_dir3 * Sgm;
            Point3d pt5 = pt4 + x_dir4 * Sgm;
            // For s = 1 on the world XY plane the hexagon vertices are pt (0,0), pt1 (1,0), pt2
            // (1.5,0.866), pt3 (1,1.732), pt4 (0,1.732) and pt5 (-0.5,0.866), so pt5 is the left
            // vertex and pt2 the right one.
            Point3d pt6 = pt5 + x_dir5 * Sgm;
            Point3d pt7 = pt5 - x_dir6 * Sgm;
            Point3d pt8 = pt4 - x_dir6 * Sgm;
            Point3d pt9 = pt + x_dir5 * Sgm;
            Point3d pt10 = pt2 + x_dir5 * (-1 * Sgm);
            Point3d pt11 = pt2 - x_dir6 * (-1 * Sgm);
            Point3d pt12 = pt10 + Pn.XAxis * Sgm;
            Point3d pt13 = pt11 + Pn.XAxis * Sgm;

            Polyline Pl = new Polyline(new Point3d[] { pt, pt1, pt2, pt3, pt4, pt5, pt });
            // Triangle at the left vertex pt5, bounded by edges at 210° and 150°, which are 60°
            // apart.
            Polyline Pl1 = new Polyline(new Point3d[] { pt6, pt5, pt7, pt6 });
            // Square on the upper-left hexagon edge pt4–pt5, made by shifting both ends along
            // 150°.
            Polyline Pl2 = new Polyline(new Point3d[] { pt5, pt4, pt8, pt7, pt5 });
            // Square on the lower-left hexagon edge pt5–pt, made by shifting both ends along 210°.
            Polyline Pl3 = new Polyline(new Point3d[] { pt9, pt, pt5, pt6, pt9 });
            // Triangle at the right vertex pt2 between directions 30° and 330°; its outer side
            // pt11–pt10 is vertical and becomes the left side of Pl5, which shifts that side along
            // the plane X axis.
            Polyline Pl4 = new Polyline(new Point3d[] { pt2, pt11, pt10, pt2 });
            Polyline Pl5 = new Polyline(new Point3d[] {pt11, pt13, pt12, pt10, pt11});

            // Indices 0 to 3 are the hexagon and its left-side pieces, 4 and 5 the right-side
            // pieces; SolveInstance keeps or drops them by these positions.
            List<Polyline> UC = new List<Polyline>() { Pl, Pl1, Pl2, Pl3, Pl4, Pl5 };

            return UC;
        }

        //Convex Polygnos with Vertex Configurations of (3.4.6.4) on  Euclidean Plane End




        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.C;
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.primary; }
        }

        /// <summary>
        /// Each component must have a unique Guid to identify it. 
        /// It is vital this Guid doesn't change otherwise old ghx files 
        /// that use the old ID will partially fail during loading.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("c61e877c-d3e4-4da9-ac18-66b6a0338322"); }
        }

    }
}
