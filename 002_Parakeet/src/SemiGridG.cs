using System;
using System.Collections.Generic;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

using Rhino;
using Rhino.Geometry;
using Rhino.Collections;
using static Parakeet.ArabesquePattern;
using System.Drawing;
// In order to load the result of this wizard, you will also need to
// add the output bin/ folder of this project to the list of loaded
// folder in Grasshopper.
// You can use the _GrasshopperDeveloperSettings Rhino command for that.

namespace Parakeet
{
    /// <summary>
    /// Trihexagonal tiling: each grid cell places one hexagon with two triangles attached. The
    /// cells are repeated X by Y over the base plane.
    /// </summary>
    public class SemiGridG : GH_Component
    {
        public SemiGridG()
          : base("Trihexagonal", "Tiling G sr",
              "Creates a Euclidean semi-regular tiling consisting of convex polygons " +
              "with vertex configuration of (3.6.6), also known as Trihexagonal tiling",
              "Parakeet", "Tiling")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {

            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells" +
                " in Base Plane X direction", GH_ParamAccess.item, 4);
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
            // When the check fails, the component reports the error and produces no output.
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
                return;
            }


            Plane P = new Plane();
            double S = 1;
            int X = 5;
            int Y = 5;
            if (!DA.GetData(0, ref P)) { return; }
            if (!DA.GetData(1, ref S)) { return; }
            if (!DA.GetData(2, ref X)) { return; }
            if (!DA.GetData(3, ref Y)) { return; }


            List<Polyline> polylines = new List<Polyline>();
            List<Polyline> polylines2 = new List<Polyline>();

            polylines.AddRange(Lpl(P, S));
            // Zero or negative X or Y gives an empty output list.
            for (int j = 0; j < Y; j++)
            {
                for (int i = 0; i < X; i++)
                {
                    Vector3d c1 = P.XAxis;
                    Vector3d c2 = P.YAxis;
                    // The column step is 2*S along X. The row step is 2*S*cos(30 degrees) =
                    // S*sqrt(3) along Y, which is about 1.732 for S = 1. Each row shifts S along X.
                    Point3d pt = P.Origin + i * 2 * S * c1;
                    pt += 2 * S * Math.Cos(Math.PI / 6) * j * c2 + S * j * c1;
                    // Each cell keeps the base plane axes and only moves its origin.
                    polylines2.AddRange(Lpl(new Plane(pt, P.XAxis, P.YAxis), S));
                }
            }

            DA.SetDataList(0, polylines2);
        }

        /// <summary>
        /// Returns three closed polylines with side Sgm: index 0 is a hexagon starting at the plane
        /// origin, and indices 1 and 2 are triangles built on two of its edges. The edge directions
        /// step round by 60 degrees in the plane.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            Point3d O = Pn.Origin;
            Vector3d Vx = Pn.XAxis;
            // Vx is unit length so that each edge has length exactly Sgm. pt1 uses Pn.XAxis
            // directly.
            Vx.Unitize();


            Point3d pt1 = O + Pn.XAxis * Sgm;
            Vector3d vec1 = Vx;
            vec1.Rotate(Math.PI / 3, Pn.Normal);
            Vector3d vec2 = vec1;
            vec2.Rotate(Math.PI / 3, Pn.Normal);
            Vector3d vec3 = vec2;
            vec3.Rotate(Math.PI / 3, Pn.Normal);
            Vector3d vec4 = vec3;
            vec4.Rotate(Math.PI / 3, Pn.Normal);
            Vector3d vec5 = vec4;
            vec5.Rotate(Math.PI / 3, Pn.Normal);
            Point3d pt2 = pt1 + vec1 * Sgm;
            Point3d pt3 = pt2 + vec2 * Sgm;
            Point3d pt4 = pt3 + vec3 * Sgm;
            Point3d pt5 = pt4 + vec4 * Sgm;
            Point3d pt6 = pt5 + vec5 * Sgm;
            // pt7 and pt8 are the outer vertices of triangles on edges pt1-pt2 and pt2-pt3. Each
            // reaches one step of Vx from the first vertex of its edge.
            Point3d pt7 = pt1 + Vx * Sgm;
            Point3d pt8 = pt3 + Vx * Sgm;

            // The hexagon closes back to O, so O is both its first and its sixth vertex.
            Polyline P1 = new Polyline { O, pt1, pt2, pt3, pt4, pt5, O };
            Polyline P2 = new Polyline { pt1, pt7, pt2, pt1 };
            Polyline P3 = new Polyline { pt2, pt8, pt3, pt2 };
            List<Polyline> Pls = new List<Polyline> { P1, P2, P3 };
            return Pls;
          
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.G;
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
            get { return new Guid("3060cc1a-4dcb-4db1-b079-2999521ec5d4"); }
        }
    }
}
