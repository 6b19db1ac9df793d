using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Geometry;
using Grasshopper.Kernel.Geometry.Voronoi;
using System.Drawing.Imaging;
using System.Drawing;
using Rhino.DocObjects;
using Rhino.Collections;
using Parakeet.Properties;

namespace Parakeet
{
    /// <summary>
    /// Projects the points to surface UV space and builds a 2D Voronoi diagram inside the unit
    /// square. Each cell vertex is then mapped back onto the surface.
    /// </summary>
    public class VoronoiOnSurface : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public VoronoiOnSurface()
          : base("Voronoi On Surface", "VoronoiSrf",
              "Generates a Voroni pattern on given Nurbs surface",
              "Parakeet", "Surface")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "P", "Points for Voronoi pattern(On Surface)", GH_ParamAccess.list);
            pManager.AddSurfaceParameter("Target", "S", "Target Surface", GH_ParamAccess.item);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Voronoi", "V", "Voronoi pattern as closed polylines (cells)", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            //Time Checking
            ArabesquePattern.Time Time = new ArabesquePattern.Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }

            Surface[] s = new Surface[1];
            List<Point3d> pts = new List<Point3d>();
            List<Curve> VorCrvs = new List<Curve>();
            if (!DA.GetDataList(0, pts)) return;
            if (!DA.GetData(1, ref s[0])) return;

            List<Point3d> plst = new List<Point3d>();
            Interval d0 = new Interval(0.0, 1.0);
            Interval d1 = new Interval(0.0, 1.0);
            // The surface domain is reset to 0..1 in both directions so that UV parameters share
            // the unit-square boundary used in Vor. This changes the domain of the surface object
            // read from the input.
            s[0].SetDomain(0, d0);
            s[0].SetDomain(1, d1);



            //Sum up all Polylines
            Polyline[] polys = new Polyline[pts.Count];
            List<Polyline> Vplines = new List<Polyline>();

            foreach (Point3d pt in pts)
            {
                double X, Y;
                // X and Y receive the u and v parameters, not coordinates. Z is set to 0 so the
                // points lie in the parameter plane.
                s[0].ClosestPoint(pt, out X, out Y);
                plst.Add(new Point3d(X, Y, 0));
            }

            polys = Vor(plst);

            for (int i = 0; i < polys.Length; i++)
            {
                List<Point3d> SrfPolyPts = new List<Point3d>();
                // Each vertex's X and Y are surface parameters. PointAt places the vertex on the
                // surface, but the segments between vertices stay straight in 3D.
                foreach (Point3d pt in polys[i].ToArray())
                {
                    SrfPolyPts.Add(s[0].PointAt(pt.X, pt.Y));
                }

                VorCrvs.Add(new Polyline(SrfPolyPts).ToNurbsCurve());
            }

            DA.SetDataList(0, VorCrvs);

        }

        /// <summary>
        /// Cells are clipped to the square (0,0)-(1,1), matching the surface domain set above. The
        /// brute-force solver compares every pair of points, so cost grows quickly with point
        /// count.
        /// </summary>
        public Polyline[] Vor(List<Point3d> pts)
        {
            Node2List nlst = new Node2List();

            for (int i = 0; i < pts.Count; i++)
            {
                nlst.Append(new Node2(pts[i].X, pts[i].Y));

            }

            List<Node2> boundry = new List<Node2>();
            boundry.Add(new Node2(0, 0));
            boundry.Add(new Node2(0, 1));
            boundry.Add(new Node2(1, 1));
            boundry.Add(new Node2(1, 0));


            List<Cell2> cells = Solver.Solve_BruteForce(nlst, boundry);

            Polyline[] NewPoly = new Polyline[cells.Count];
            for (int i = 0; i < cells.Count; i++)
            {
                NewPoly[i] = cells[i].ToPolyline();
            }
            return NewPoly;
        }


        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources._00_Voroonsrf;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("75ae46d9-f1f8-4bdc-8d8b-9db12b6c5c76"); }
        }
    }
}
