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
    /// Component that draws the snub square tiling as repeated copies of one six-polygon cell, laid
    /// out in columns and rows on the base plane.
    /// </summary>
    public class SemiGridB : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public SemiGridB()
          : base("Snub square", "Tiling B sr",
              "Creates a Euclidean semi-regular tiling consisting of convex polygons" +
              " with vertex configuration of (3.3.4.3.4), also known as" +
              " Snub square Tiling",
              "Parakeet", "Tiling")
        {
		
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // Default base plane is the world XY plane at the origin, so the component runs with
            // nothing connected.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0),
                                                                           new Point3d(1, 0, 0), new Point3d(0, 1, 0)));

            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1.00);
            // Default of 6 columns by 3 rows. Columns alternate between two heights, so an even
            // count gives matched pairs.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 6);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 3);


        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            // One flat list of closed outlines, six per cell, in column-then-row order.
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


            // When the time check fails, the component only warns and sets no output, so
            // downstream components receive nothing.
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

                // Each input has a default, so these returns only trigger when an input cannot be
                // read. They stop the solve before any output is set.
                if (!DA.GetData(0, ref pl)) return;
                if (!DA.GetData(1, ref s)) return;
                if (!DA.GetData(2, ref x)) return;
                if (!DA.GetData(3, ref y)) return;

                List<Polyline> UC = new List<Polyline>();
                List<Polyline> G = new List<Polyline>();

                // This cell at the bare base plane never reaches the output. Only the cells
                // collected in G are returned.
                UC.AddRange(Lpl(pl, s));

                // Zero or negative counts skip the loops and return an empty list.
                for (int j = 0; j < y; j++)
                {
                    for (int i = 0; i < x; i++)
                    {
                        // Even columns sit on the row baseline. Odd columns are lifted half a row
                        // so neighbouring columns interlock.
                        if (i%2==0)
                        {
                            double a;
                            a = 60*Math.PI / 180;

                            Vector3d xdir = pl.XAxis;
                            Vector3d ydir = pl.YAxis;
                            // Column offset is s*cos30*i plus s*(i/2), using integer division.
                            // With s = 1: column 0 is at 0, and column 2 is at 1.732 + 1 = 2.732.
                            Point3d p1 = pl.Origin + ((s*Math.Cos(30 * Math.PI / 180))*i)*xdir + ((i / 2) * s * xdir);
                            // Row pitch is s*tan60 + s. With s = 1 that is 1.732 + 1 = 2.732 per
                            // row.
                            p1 = p1 + (s * Math.Tan(a) * j) * ydir + s * ydir * (double)j;
                            

                            G.AddRange(Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s));
                        }
                        else
                        {
                            double a;
                            a = 60* Math.PI / 180;

                            Vector3d xdir = pl.XAxis;
                            Vector3d ydir = pl.YAxis;
                            // Odd columns get an extra s/2 along X. With s = 1, column 1 lands at
                            // 0.866 + 0 + 0.5 = 1.366.
                            Point3d p1 = pl.Origin + ((s * Math.Cos(30 * Math.PI / 180)) * i) * xdir + ((i / 2) * s * xdir + (s / 2) * xdir);
                            // The extra lift is s/2 + s/2*tan60, which is 1.366 for s = 1 and
                            // equals half the row pitch.
                            p1 = p1 + (s * Math.Tan(a) * j) * ydir + s * ydir * (double)j + ((s/2)+(s/2*Math.Tan(a)))*ydir;

                            G.AddRange(Lpl(new Plane(p1, pl.XAxis, pl.YAxis), s));
                        }
                    }

                }

                DA.SetDataList(0, G);
            }
        }

		
		//Convex Polygnos with Vertex Configurations of (3.3.4.3.4) on  Euclidean Plane Start

        public List<Polyline> Lpl (Plane Pn, double Sgm)      // Pn - Base Plane, Sgm - Size
        {
            Point3d pt = Pn.Origin;
            // The direction is unitized so that every edge has length Sgm, whatever the length of
            // the plane's X axis.
            Vector3d xdir = Pn.XAxis; xdir.Unitize();
            Point3d pt1 = pt + xdir * Sgm;
            // A 120 degree turn about the plane normal makes pt, pt1 and pt2 a triangle with equal
            // sides.
            xdir.Rotate((120*Math.PI/180), Pn.Normal); 
            Point3d pt2 = pt1 + xdir * Sgm;

            Vector3d ydir = Pn.YAxis; ydir.Unitize();
            // Vector3d is a struct, so each copy below is rotated independently and ydir stays
            // unchanged.
            Vector3d ydir1 = ydir;
            Vector3d ydir2 = ydir;

            Vector3d xdir1 = xdir;
            Vector3d xdir2 = xdir;

            ydir1.Rotate((120 * Math.PI / 180), Pn.Normal);
            ydir2.Rotate((-120 * Math.PI / 180), Pn.Normal);

            xdir1.Rotate((120 * Math.PI / 180), Pn.Normal);
            // A -90 degree turn gives the square edge hanging off pt1.
            xdir2.Rotate((-90 * Math.PI / 180), Pn.Normal);

            Point3d pt3 = pt2 + ydir*Sgm;
            Point3d pt4 = pt3 + ydir1*Sgm;
            Point3d pt5 = pt3 + ydir2*Sgm;

            Point3d pt6 = pt1 + xdir1*Sgm;
            Point3d pt7 = pt4 + xdir1 * Sgm;

            Point3d pt8 = pt1 + xdir2 * Sgm;

            // Every outline repeats its first point at the end, so each one is closed.
            Polyline Pl = new Polyline(new Point3d[] { pt,pt1,pt2,pt,});
            Polyline Pl1 = new Polyline(new Point3d[] { pt2, pt4, pt3, pt2 });
            Polyline Pl2 = new Polyline(new Point3d[] { pt2, pt3, pt5, pt2 });
            Polyline Pl3 = new Polyline(new Point3d[] { pt, pt1, pt6, pt,});
            Polyline Pl5 = new Polyline(new Point3d[] { pt, pt2, pt4, pt7, pt });
            Polyline Pl4 = new Polyline(new Point3d[] { pt1, pt8, pt5, pt2, pt1 });

            // Order matters to callers that index the result: entries 0 to 3 are triangles, 4 is
            // Pl5 and 5 is Pl4.
            List<Polyline> UC = new List<Polyline>() { Pl, Pl1, Pl2, Pl3, Pl5, Pl4 };
            return UC;
        }

        //Convex Polygnos with Vertex Configurations of (3.3.4.3.4) on  Euclidean Plane End

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.B;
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
            get { return new Guid("252dac9c-c6e9-4923-8f7f-3e56247945cd"); }
        }

    }
}
