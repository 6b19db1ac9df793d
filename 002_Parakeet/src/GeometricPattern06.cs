using System;
using System.Linq;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;

namespace Parakeet
{
    /// <summary>
    /// Grasshopper component that splits a cell into one open three-point fan per edge, reaching
    /// from the edge to the cell centre.
    /// </summary>
    public class GeometricPattern06 : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public GeometricPattern06()
          : base(
            "Pattern Genotype F",
            "PatternGenF",
            "a Method of Generating Patterns on Custom Cells (Hint: Works Best with Cells from Parakeet’s “Tiling” Category)  \n \n" +
            " [Based on Jordan Vale’s Dissertation [See https://patterns.example/], Shared under Creative Common License “Attribution-ShareAlike” (CC BY-SA)]",
            "Parakeet",
            "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base Polylines", "B", "Base Polylines (Cells)", GH_ParamAccess.item);
            pManager.AddNumberParameter("Factor", "F", "Normalized Genotype Factor (a Number between 0~1)", GH_ParamAccess.item, 0.5);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "P", "Geometric Pattern", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            //Time Limitation
            ArabesquePattern.Time myTime = new ArabesquePattern.Time();
            // The time check runs before any input is read. When it fails, the component only
            // shows a warning and sets no output.
            if (!myTime.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, myTime.GetMessage());
                return;
            }

            Curve[] baseCurve = new Curve[1];
            double factor = 0.5;


            // If either input is missing, the component returns without setting output, so
            // downstream components receive no data.
            if (!DA.GetData(0, ref baseCurve[0])) return;
            if (!DA.GetData(1, ref factor)) return;

            Polyline basePoly = new Polyline();
            if (!baseCurve[0].TryGetPolyline(out basePoly))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                return;
            }

            List<Polyline> patternSegs = new List<Polyline>();

            List<Line> baseSegments = new List<Line>();
            List<Point3d> GrevillePoints = new List<Point3d>();

            baseSegments.AddRange(basePoly.GetSegments());
            GrevillePoints.AddRange(basePoly.ToNurbsCurve().GrevillePoints());


            Point3d centerPt = basePoly.CenterPoint();

            // Produces exactly one polyline per segment, so a hexagon gives 6 fans.
            for (int i = 0; i < baseSegments.Count; i++)
            {
                Point3d[] myCell = new Point3d[3];
                // Line.PointAt takes a normalised 0 to 1 parameter measured from the segment
                // start. Factor/2 keeps the point in the first half of the edge, so factor 0.5
                // lands at the quarter point.
                myCell[0] = baseSegments[i].PointAt(factor / 2.0);
                // This line runs from the edge midpoint to the centre, so PointAt(1 - factor)
                // moves towards the midpoint as factor grows. Factor 0 gives the centre, 1 gives
                // the midpoint, and 0.5 gives the halfway point.
                myCell[1] = new Line(baseSegments[i].PointAt(0.5), centerPt).PointAt(1.0 - factor);
                // The fan always ends at the centre, so every polyline shares that endpoint.
                myCell[2] = centerPt;

                patternSegs.Add(new Polyline(myCell));
            }

            // The output holds one open polyline per segment, in the same order as the segments.
            DA.SetDataList(0, patternSegs);
        }

        /// <summary>
        /// The Exposure property controls where in the panel a component icon 
        /// will appear. There are seven possible locations (primary to septenary), 
        /// each of which can be combined with the GH_Exposure.obscure flag, which 
        /// ensures the component will only be visible on panel dropdowns.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.tertiary; }
        }

        /// <summary>
        /// Provides an Icon for every component that will be visible in the User Interface.
        /// Icons need to be 24x24 pixels.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.PG_VI;
            }
        }

        /// <summary>
        /// Each component must have a unique Guid to identify it. 
        /// It is vital this Guid doesn't change otherwise old ghx files 
        /// that use the old ID will partially fail during loading.
        /// </summary>
        public override Guid ComponentGuid
        {
            // This Guid identifies the component in saved definitions, so it must stay unchanged.
            get { return new Guid("bdfa3340-ca7f-4cef-a75f-c13853a6375f"); }
        }
    }
}
