using System;
using System.Linq;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;

namespace Parakeet
{
    /// <summary>
    /// Splits an even-sided cell into one pentagon-like closed region for each pair of edges around
    /// the centre.
    /// </summary>
    public class GeometricPattern13 : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public GeometricPattern13()
          : base(
            "Pattern Genotype M (PT)",
            "PatternGenM (PT)",
            "a Method of Generating Patterns on Custom Cells (Hint: Works Best with Cells from Parakeet’s “Tiling” Category) | " +
            "This Genotype returens Pentognal Tilings (Known as Pentagonal Tilings of Type 3) \n \n" +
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
            pManager.AddNumberParameter("Rotation Factor", "R", "Normalized Genotype Factor (a Number between 0~1)", GH_ParamAccess.item, 0.3);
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
            double factor = 0.25;

            if (!DA.GetData(0, ref baseCurve[0])) return;
            if (!DA.GetData(1, ref factor)) return;

            Polyline basePoly = new Polyline();
            if (!baseCurve[0].TryGetPolyline(out basePoly))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                return;
            }

            List<Polyline> patternSegs = new List<Polyline>();

            Point3d centerPt = basePoly.CenterPoint();

            List<Line> baseSegments = new List<Line>();
            Point3d[] myPts = new Point3d[6];

            baseSegments.AddRange(basePoly.GetSegments());
            // With an odd segment count, no output is set and no warning is shown.
            if (baseSegments.Count % 2 == 0)
            {
                // Segment 0 is appended so that i + 1 is valid on the last odd index, letting the
                // final region wrap back to the first edge.
                baseSegments.Add(baseSegments[0]);


                Plane basePlane = new Plane();
                baseCurve[0].TryGetPlane(out basePlane);


                // Only odd indices are visited. Each region uses edges i-1, i and i+1, so a
                // hexagon gives 3 regions.
                for (int i = 1; i < baseSegments.Count; i += 2)
                {
                    myPts[0] = centerPt;
                    // The region starts partway along the previous edge, at parameter factor from
                    // that edge's start.
                    myPts[1] = baseSegments[i - 1].PointAt(factor);
                    myPts[2] = baseSegments[i].From;
                    myPts[3] = baseSegments[i].To;
                    // The next edge is cut at the same parameter. This matches the cut made by the
                    // neighbouring region, so the regions meet along that cut line.
                    myPts[4] = baseSegments[i + 1].PointAt(factor);
                    // The centre is repeated as the last point, so each of the six-point polylines
                    // is closed.
                    myPts[5] = centerPt;

                    patternSegs.Add(new Polyline(myPts));
                }
                DA.SetDataList(0, patternSegs);
            }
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
                return Properties.Resources.GenotypeT3;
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
            get { return new Guid("6bf1f834-19a4-4907-9f4e-1070b1807cd5"); }
        }
    }
}
