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
using System.Drawing.Drawing2D;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Grasshopper component that tiles a pair of irregular pentagons, the second rotated half a
    /// turn, over a translated grid.
    /// </summary>
    public class Pentagonal_Tiling__T1 : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public Pentagonal_Tiling__T1()
          : base("Pentagonal Tiling 01_A", "PTiling 01A",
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
            pManager.AddNumberParameter("Size 2", "S2", "Size of Grid Cells", GH_ParamAccess.item, 0.8);
            pManager.AddNumberParameter("Size 3", "S3", "Size of Grid Cells", GH_ParamAccess.item, 0.8);
            pManager.AddNumberParameter("Size 4", "S4", "Size of Grid Cells", GH_ParamAccess.item, 0.6);
            pManager.AddNumberParameter("Rotation 1", "R1", "Rotation", GH_ParamAccess.item, 0.55);
            pManager.AddNumberParameter("Rotation 2", "R2", "Rotation", GH_ParamAccess.item, 0.30);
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
            // The trial-period check runs before inputs are read; on failure only a warning is
            // shown.
            Time Time = new Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }

            Plane basePlane = new Plane();
            double size1 = 1.0;
            double size2 = 1.0;
            double size3 = 1.0;
            double size4 = 1.0;
            double r1 = 1.0;
            double r2 = 1.0;
            int extendX = 5;
            int extendY = 5;

            if (!DA.GetData(0, ref basePlane)) { return; }
            if (!DA.GetData(1, ref size1)) { return; }
            if (!DA.GetData(2, ref size2)) { return; }
            if (!DA.GetData(3, ref size3)) { return; }
            if (!DA.GetData(4, ref size4)) { return; }
            if (!DA.GetData(5, ref r1)) { return; }
            if (!DA.GetData(6, ref r2)) { return; }
            if (!DA.GetData(7, ref extendX)) { return; }
            if (!DA.GetData(8, ref extendY)) { return; }
            List<Point3d> ringPoints = new List<Point3d>();
            List<Point3d> subPoints = new List<Point3d>();
            List<Point3d> surPoints = new List<Point3d>();
            List<Polyline> cellPolylines = new List<Polyline>();
            List<Polyline> cellPolylines2 = new List<Polyline>();


            //一つ目の図形を生成
            Point3d pt1 = basePlane.Origin;
            Vector3d v1 = basePlane.XAxis * size1;
            Point3d pt2 = basePlane.Origin + v1;

            //一つ目の6pt生成用ベクトルを定義
            Vector3d v6 = v1;
            // Rotation inputs are fractions of π, so 0.55 means 99 degrees.
            v6.Rotate(r1 * Math.PI, basePlane.ZAxis);
            v6.Unitize();//10/26追記
            v6 *= size3;

            Point3d pt6 = pt1 + v6;

            //一つ目の5pt生成用ベクトルを定義
            Vector3d v5 = v6;

            // v6 already has length size3, so this edge ends up size3·size4 long, not size4.
            v5 *= size4;

            Point3d pt5 = pt2 + v5;

            //一つ目の3pt生成用ベクトルを定義
            Vector3d v3 = -1.0 * v5;
            // The rotation is about the negated normal, that is clockwise, by the sum of both
            // rotation inputs.
            v3.Rotate(r2 * Math.PI + r1 * Math.PI, -1 * basePlane.ZAxis);
            v3.Unitize();//10/26追記
            v3 *= size2;

            Point3d pt3 = pt5 + v3;

            ringPoints.Add(pt1);
            ringPoints.Add(pt2);
            ringPoints.Add(pt5);
            ringPoints.Add(pt3);
            ringPoints.Add(pt6);
            ringPoints.Add(pt1);


            Polyline QuadPl = new Polyline(ringPoints);

            cellPolylines.Add(QuadPl);

            Polyline QuadPlTemp1;


            //二つ目の図形を生成
            QuadPlTemp1 = QuadPl.Duplicate();

            Point3d centerPt2 = (pt1 + pt2) / 2;
            // A half-turn about the midpoint of the first edge, so the copy shares that edge
            // exactly with the original.
            Transform QuadPl2Mirror = Transform.Rotation(Math.PI, basePlane.ZAxis, centerPt2);

            QuadPlTemp1.Transform(QuadPl2Mirror);
            cellPolylines.Add(QuadPlTemp1);

            subPoints.AddRange(QuadPlTemp1.ToNurbsCurve().GrevillePoints());

            // Grid steps are taken from vertices of the two pentagons so that translated copies
            // meet edge to edge.
            Vector3d slideVX = pt5 - pt6;
            // The Greville points of a degree-1 closed curve are its vertices, so index 4 is the
            // rotated copy's image of pt6.
            Vector3d slideVY = pt3 - subPoints[4];




            // Zero or negative extents produce no cells and an empty output.
            for (int j = 0; j < extendY; j++)
            {
                for (int i = 0; i < extendX; i++)
                {

                    Polyline QuadPl1 = QuadPl.Duplicate();
                    Polyline QuadPl2 = QuadPlTemp1.Duplicate();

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
                return Properties.Resources.T1_A;
            }
        }

        /// <summary>
        /// Gets the Exposure of the component, i.e. where it is supposed to appear in other than the default
        /// rib panel in the main window.
        /// Choose between:
        ///               Hidden
        ///              Primary
        ///            Secondary
        ///             Tertiary
        ///         Quarternary
        ///               Quinary
        ///                Senary
        ///              Septenary
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quinary; }
        }
        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{2960ec40-5447-4b00-a54c-3cd6c19ed9b0}"); }
        }
    }
}
