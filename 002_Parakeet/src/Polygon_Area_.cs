using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    /// <summary>
    /// Draws a regular polygon whose area equals A, inscribed in a circle on the base plane, with
    /// optional filleted corners.
    /// </summary>
    public class Polygon_Area_ : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Polygon_Area_ class.
        /// </summary>
        public Polygon_Area_()
          : base("Polygon by Area", "Polygon Area",
              "Creates a Polygon based on specified area",
              "Parakeet", "Curve")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Base Plane", "P", "Base Plane", GH_ParamAccess.item, Plane.WorldXY);
            pManager.AddNumberParameter("Area", "A", "Area of the polygon", GH_ParamAccess.item, 20);
            pManager.AddIntegerParameter("Segments", "S", "Number of polygon segments", GH_ParamAccess.item, 6);
            pManager.AddNumberParameter("Fillet Radius", "R", "Fillet radius of polygon corners", GH_ParamAccess.item, 0);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Polygon", "P", "Polygon", GH_ParamAccess.item);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            //Time checking
            var Ttime = new ArabesquePattern.Time();
            if (!Ttime.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Ttime.GetMessage());
                return;
            }

            Plane pl = new Plane();
            double area = 20;
            int num = 6;
            double filletR = 0;

            Curve[] crv = new Curve[1];

            if (!DA.GetData(0, ref pl)) return;
            if (!DA.GetData(1, ref area)) return;
            if (!DA.GetData(2, ref num)) return;
            if (!DA.GetData(3, ref filletR)) return;

            
            // This array is replaced by DivideByCount's output, so its size does not matter.
            Point3d[] pts = new Point3d[num];
            // A regular n-gon with circumradius r has area n·r²·sin(2π/n)/2, solved here for r.
            // For n = 6 and A = 20, r ≈ 2.775.
            double r = Math.Pow((2 * area) / (Math.Sin(2 * Math.PI / num) * num), 0.5);
            Circle C = new Circle(pl, r);
            // Dividing the closed circle gives num points without a repeated end, so the first
            // point is appended below to close the polyline.
            C.ToNurbsCurve().DivideByCount(num, true, out pts);

            List<Point3d> list = new List<Point3d>();
            list.AddRange(pts);
            list.Add(pts[0]);

            Polyline pLine = new Polyline(list);
            // A fillet radius of 0 leaves the corners sharp. Rounded corners make the area
            // slightly smaller than A.
            crv[0] = Curve.CreateFilletCornersCurve(pLine.ToNurbsCurve(), filletR, 0, 0);

            DA.SetData(0, crv[0]);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_polyarea;
            }
        }


        public override GH_Exposure Exposure => GH_Exposure.secondary;
        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("59c5580d-92c5-4ed6-bca2-879502ba97c8"); }
        }
    }
}
