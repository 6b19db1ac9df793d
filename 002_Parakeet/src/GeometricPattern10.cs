using System;
using System.Linq;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;

namespace Parakeet
{
    /// <summary>
    /// Builds a single inscribed polygon by joining the point at parameter factor on every edge.
    /// </summary>
    public class GeometricPattern10 : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public GeometricPattern10()
          : base(
            "Pattern Genotype J",
            "PatternGenJ",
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
            // This output uses item access, unlike the list outputs of the other genotypes,
            // because exactly one polyline is produced.
            pManager.AddCurveParameter("Pattern", "P", "Geometric Pattern", GH_ParamAccess.item);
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

            List<Point3d> myPts = new List<Point3d>();

            List<Line> baseSegments = new List<Line>();
            List<Line> baseSegsContinuous = new List<Line>();

            baseSegments.AddRange(basePoly.GetSegments());
            // The segments are appended twice so that index Count is still valid and wraps back to
            // segment 0.
            baseSegsContinuous.AddRange(baseSegments);
            baseSegsContinuous.AddRange(baseSegments);

            // Count + 1 points are collected, and the last one repeats the first, which closes the
            // polyline. A square gives 5 points.
            for (int i = 0; i < baseSegments.Count + 1; i++)
            {
                // Factor 0 puts the vertices on the original corners. Factor 0.5 gives the
                // midpoint polygon.
                myPts.Add(baseSegsContinuous[i].PointAt(factor));
            }


            Polyline myPoly = new Polyline(myPts);
            DA.SetData(0, myPoly);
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
                return Properties.Resources.PG_X;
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
            get { return new Guid("84ba7512-0aea-4db0-8a68-ddb0e930dbc9"); }
        }
    }
}
