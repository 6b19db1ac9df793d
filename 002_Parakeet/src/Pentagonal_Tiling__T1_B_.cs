using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Rhino.Geometry;
using Grasshopper.Kernel.Parameters;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Variant with two size inputs and one rotation, where the second pentagon is a mirror of the
    /// first across the perpendicular bisector of the base edge.
    /// </summary>
    public class Pentagonal_Tiling__T1_B_ : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public Pentagonal_Tiling__T1_B_()
          : base("Pentagonal Tiling 01_B", "PTiling 01B",
              "Creates a Euclidean Iregular Pentagonal tiling",
              "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("Size 1", "S1", "Size of Grid Cells", GH_ParamAccess.item, 1.0);
            pManager.AddNumberParameter("Size 2", "S2", "Size of Grid Cells", GH_ParamAccess.item, 0.5);
            pManager.AddNumberParameter("Rotation 1", "R1", "Rotation", GH_ParamAccess.item, 0.55);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 5);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 3);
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
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The trial-period check runs first; on failure only a warning is shown.
            Time Time = new Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }

            Plane basePlane = new Plane();
            double size1 = 1.0;
            double size2 = 1.0;
            double r1 = 1.0;
            int extendX = 5;
            int extendY = 5;

            if (!DA.GetData(0, ref basePlane)) { return; }
            if (!DA.GetData(1, ref size1)) { return; }
            if (!DA.GetData(2, ref size2)) { return; }
            if (!DA.GetData(3, ref r1)) { return; }
            if (!DA.GetData(4, ref extendX)) { return; }
            if (!DA.GetData(5, ref extendY)) { return; }

            List<Point3d> ringPoints = new List<Point3d>();
            List<Point3d> subPoints = new List<Point3d>();
            List<Point3d> surPoints = new List<Point3d>();
            List<Polyline> cellPolylines = new List<Polyline>();
            List<Polyline> cellPolylines2 = new List<Polyline>();

            Point3d pt1 = basePlane.Origin;
            Vector3d v1 = basePlane.XAxis * size1;
            Point3d pt2 = basePlane.Origin + v1;

            //一つ目の6pt生成用ベクトルを定義
            Vector3d v6 = v1;
            v6.Rotate(r1 * Math.PI, basePlane.ZAxis);
            v6.Unitize();//10/26追記
            v6 *= size2;

            Point3d pt6 = pt1 + v6;
            // pt2 to pt3 is parallel to pt1 to pt6 with equal length, so these two sides of the
            // pentagon are always parallel.
            Point3d pt3 = pt2 + v6;

            //一つ目の3pt生成用ベクトルを定義
            Vector3d v3 = -1.0 * v6;
            // The clockwise turn adds a fixed 60 degrees to the rotation input.
            v3.Rotate(r1 * Math.PI + Math.PI / 3.0, -1 * basePlane.ZAxis);
            v3.Unitize();//10/26追記
            v3 *= size1;

            Point3d pt5 = pt3 + v3;

            ringPoints.Add(pt1);
            ringPoints.Add(pt2);
            ringPoints.Add(pt3);
            ringPoints.Add(pt5);
            ringPoints.Add(pt6);
            ringPoints.Add(pt1);

            Polyline QuadPl = new Polyline(ringPoints);

            cellPolylines.Add(QuadPl);

            Polyline QuadPlTemp;

            QuadPlTemp = QuadPl.Duplicate();
            Point3d centerPt2 = (pt1 + pt2) / 2;
            Vector3d v2 = pt2 - pt1;
            v2.Rotate(Math.PI / 2.0, basePlane.ZAxis);
            // Mirror plane through the base-edge midpoint with normal perpendicular to the edge in
            // the base plane, which swaps pt1 and pt2 and keeps the shared edge.
            Transform QuadPl2Mirror = Transform.Mirror(centerPt2, v2);


            QuadPlTemp.Transform(QuadPl2Mirror);
            cellPolylines.Add(QuadPlTemp);
            // Vertices of the mirrored copy; index 4 is the image of pt6.
            subPoints.AddRange(QuadPlTemp.ToNurbsCurve().GrevillePoints());

            Vector3d slideVX = pt3 - pt6;
            Vector3d slideVY = pt5 - subPoints[4];




            // Each cell holds the original and the mirrored pentagon, so output count is
            // 2·extendX·extendY; no cells if either extent is zero or below.
            for (int j = 0; j < extendY; j++)
            {
                for (int i = 0; i < extendX; i++)
                {

                    Polyline QuadPl1 = QuadPl.Duplicate();
                    Polyline QuadPl2 = QuadPlTemp.Duplicate();

                    Vector3d slide = ((double)i * slideVX) + ((double)j * slideVY);
                    Transform move = Transform.Translation(slide);
                    QuadPl1.Transform(move);
                    QuadPl2.Transform(move);

                    cellPolylines2.Add(QuadPl1);
                    cellPolylines2.Add(QuadPl2);
                }

            }

            DA.SetDataList(0, cellPolylines2);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.T1_B;
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quinary; }
        }
        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{82a3ec99-501a-4625-bb4f-1200bb1907f0}"); }
        }
    }
}
