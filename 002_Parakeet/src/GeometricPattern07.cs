using System;
using System.Linq;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;

namespace Parakeet
{
    /// <summary>
    /// Same fan as Genotype F, but the fans on odd-numbered edges are mirrored, which gives
    /// alternating handedness around the cell.
    /// </summary>
    public class GeometricPattern07 : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public GeometricPattern07()
          : base(
            "Pattern Genotype G",
            "PatternGenG",
            "a Method of Generating Patterns on Custom Cells (Hint: Works Best with Cells from Parakeet’s “Tiling” Category)",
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

            // Even-indexed segments come first. Their edge point is measured from the segment
            // start.
            for (int i = 0; i < baseSegments.Count; i+=2)
            {
                Point3d[] myCell = new Point3d[3];
                myCell[0] = baseSegments[i].PointAt(factor / 2.0);
                myCell[1] = new Line(baseSegments[i].PointAt(0.5), centerPt).PointAt(1.0 - factor);
                myCell[2] = centerPt;

                patternSegs.Add(new Polyline(myCell));
            }


            // Odd-indexed segments follow, so the output is not in edge order. For a hexagon it
            // runs 0, 2, 4, 1, 3, 5.
            for (int i = 1; i < baseSegments.Count; i+=2)
            {
                Point3d[] myCell = new Point3d[3];
                // 1 - factor/2 measures the same distance back from the segment end instead of
                // from its start. With factor 0.5 this gives parameter 0.75, the mirror of 0.25.
                myCell[0] = baseSegments[i].PointAt(1-factor/2.0);
                // The middle point matches the even case, so mirrored neighbours share the same
                // inset ratio towards the centre.
                myCell[1] = new Line(baseSegments[i].PointAt(0.5), centerPt).PointAt(1.0 - factor);
                myCell[2] = centerPt;

                patternSegs.Add(new Polyline(myCell));
            }


            // The list length equals the segment count even for odd counts. The last even-indexed
            // edge then sits next to edge 0, which has the same handedness.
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
                return Properties.Resources.PG_VII;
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
            get { return new Guid("3ee82b19-2e49-414b-b87d-a89c34a36533"); }
        }
    }
}
