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
    /// <summary>
    /// Component that draws the truncated square tiling by repeating an octagon with one attached
    /// square on a square lattice.
    /// </summary>
    public class SemiGridD : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public SemiGridD()
          : base("Truncated square", "Tiling D sr",
              "Creates a Euclidean semi-regular tiling consisting of convex polygons" +
              " with vertex configuration of (4.8.8), also known as" +
              " Truncated square tiling",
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
            // Default of 4 by 4 cells.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 4);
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


            // When the time check fails, the component only warns and returns, so the output stays
            // empty.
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

                if (!DA.GetData(0, ref pl)) return;
                if (!DA.GetData(1, ref s)) return;
                if (!DA.GetData(2, ref x)) return;
                if (!DA.GetData(3, ref y)) return;

                List<Polyline> UC = new List<Polyline>();
                List<Polyline> G = new List<Polyline>();

                // This cell at the bare base plane is built but not returned. Only G is output.
                UC.AddRange(Lpl(pl, s));

                // Zero or negative counts give an empty output list.
                for (int j = 0; j < y; j++)
                {
                    for (int i = 0; i < x; i++)
                    {
                        Vector3d xdir = pl.XAxis;
                        Vector3d ydir = pl.YAxis;
                        // The pitch is 2*s*cos45 + s, the octagon's width across flat sides. With
                        // s = 1 that is 1.414 + 1 = 2.414.
                        Point3d p1 = pl.Origin + ((2 * s * Math.Cos(45 * Math.PI / 180))*i) * xdir + (((double)i*1) * s * xdir);
                        // Rows use the same 2.414*s pitch as columns, so the lattice is square.
                        p1 = p1 + (2 * s * Math.Cos(45 * Math.PI / 180) * j) * ydir + s * ydir * (double)j;

                        G.AddRange(Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s));
                    }
                }

                DA.SetDataList(0, G);
            }
        }

		
		//Convex Polygnos with Vertex Configurations of (4.8.8) on  Euclidean Plane Start

        public List<Polyline> Lpl (Plane Pn, double Sgm)      // Pn - Base Plane, Sgm - Size
        {
            Point3d pt = Pn.Origin;

            Vector3d x_dir = Pn.XAxis; x_dir.Unitize();

            // This step uses the raw X axis, not the unitized x_dir, so it matches the other edges
            // only for a unit-length plane axis.
            Point3d pt1 = pt + Pn.XAxis * Sgm;

            Vector3d x_dir1 = x_dir;
            // Three 45 degree turns trace the lower right and right sides of a regular octagon.
            x_dir1.Rotate((45 * Math.PI / 180), Pn.Normal);
            Vector3d x_dir2 = x_dir1;
            x_dir2.Rotate((45 * Math.PI / 180), Pn.Normal);
            Vector3d x_dir3 = x_dir2;
            x_dir3.Rotate((45 * Math.PI / 180), Pn.Normal);
            // The reversed X direction, followed by two more 45 degree turns, traces the remaining
            // sides back toward pt.
            Vector3d x_dir4 = -1 * x_dir;
            Vector3d x_dir5 = x_dir4;
            x_dir5.Rotate((45 * Math.PI / 180), Pn.Normal);
            Vector3d x_dir6 = x_dir5;
            x_dir6.Rotate((45 * Math.PI / 180), Pn.Normal);

            Point3d pt2 = pt1 + x_dir1 * Sgm;
            Point3d pt3 = pt2 + x_dir2 * Sgm;
            Point3d pt4 = pt3 + x_dir3 * Sgm;
            Point3d pt5 = pt4 + x_dir4 * Sgm;
            Point3d pt6 = pt5 + x_dir5 * Sgm;
            Point3d pt7 = pt6 + x_dir6 * Sgm;
            // The square reuses the first 45 degree direction for both of its outer edges, so it
            // sits diagonally on the octagon side.
            Point3d pt8 = pt3 + x_dir1 * Sgm;
            Point3d pt9 = pt4 + x_dir1 * Sgm;

            Polyline Pl = new Polyline(new Point3d[] { pt, pt1, pt2, pt3, pt4, pt5, pt6, pt7, pt});
             Polyline Pl1 = new Polyline(new Point3d[] { pt3, pt8,pt9, pt4, pt3 });


            List<Polyline> UC = new List<Polyline>() { Pl, Pl1 };
            return UC;
        }

        //Convex Polygnos with Vertex Configurations of (4.8.8) on  Euclidean Plane End




        



        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.D;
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
            // Saved definitions find this component by this id. Changing it stops existing files
            // from loading it.
            get { return new Guid("6a72d024-5124-4a1a-a3e9-3d7f1c402e07"); }
        }

    }
}
