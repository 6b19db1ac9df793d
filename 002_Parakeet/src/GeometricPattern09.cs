using System;
using System.Linq;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;

namespace Parakeet
{
    /// <summary>
    /// Draws one line between each pair of opposite edges, so it needs an even segment count.
    /// </summary>
    public class GeometricPattern09 : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public GeometricPattern09()
          : base(
            "Pattern Genotype I",
            "PatternGenI",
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
            pManager.AddNumberParameter("Factor", "F", "Normalized Genotype Factor (a Number between 0~1)", GH_ParamAccess.item, 0.2);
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

            List<Line> patternLines = new List<Line>();

            List<Line> baseSegments = new List<Line>();
            List<Point3d> GrevillePoints = new List<Point3d>();

            baseSegments.AddRange(basePoly.GetSegments());

            // Opposite edges exist only when the segment count is even. With an odd count the list
            // stays empty, and an empty list is still sent to the output.
            if (baseSegments.Count % 2 == 0)
            {
                GrevillePoints.AddRange(basePoly.ToNurbsCurve().GrevillePoints());

                Point3d centerPt = basePoly.CenterPoint();

                // Only half the segments are visited, because each pass consumes a pair. A hexagon
                // gives pairs 0-3, 1-4 and 2-5.
                for (int i = 0; i < baseSegments.Count / 2; i++)
                {
                    // Both ends use the same parameter. In a closed loop, opposite edges run in
                    // opposite directions, so in a centrally symmetric cell the line passes
                    // through the centre.
                    patternLines.Add(new Line(baseSegments[i].PointAt(factor), baseSegments[i + baseSegments.Count / 2].PointAt(factor)));
                }
            }
            else
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Number of Base Polygon's Segments Should be Even (4 or higher)");
            }


            // The output has Count/2 lines, or none when the segment count is odd.
            DA.SetDataList(0, patternLines);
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
                return Properties.Resources.PG_IX;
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
            get { return new Guid("6a52feee-4250-44f0-894b-5e16e4b17d7b"); }
        }
    }
}
