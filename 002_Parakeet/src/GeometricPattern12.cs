using System;
using System.Linq;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;

namespace Parakeet
{
    /// <summary>
    /// For each edge, a midpoint is rotated and scaled about the centre to make a new vertex, which
    /// is joined to the centre, the midpoint and the edge end.
    /// </summary>
    public class GeometricPattern12 : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public GeometricPattern12()
          : base(
            "Pattern Genotype L (PT)",
            "PatternGenL (PT)",
            "a Method of Generating Patterns on Custom Cells (Hint: Works Best with Cells from Parakeet’s “Tiling” Category) | " +
            "This Genotype returens Pentognal Tilings (Known as Pentagonal Tilings of Type 4 and 5)  \n \n" +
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
            pManager.AddNumberParameter("Rotation Factor", "R", "Normalized Genotype Factor (a Number between 0~1)", GH_ParamAccess.item, 0.05);
            pManager.AddNumberParameter("Scale Factor", "S", "Normalized Genotype Factor (a Number between 0~1)", GH_ParamAccess.item, 0.8);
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
            double scale = 0.5;


            if (!DA.GetData(0, ref baseCurve[0])) return;
            if (!DA.GetData(1, ref factor)) return;
            if (!DA.GetData(2, ref scale)) return;

            Polyline basePoly = new Polyline();
            if (!baseCurve[0].TryGetPolyline(out basePoly))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                return;
            }

            Point3d centerPt = basePoly.CenterPoint();

            List<Line> join2Poly = new List<Line>();
            List<Line> baseSegments = new List<Line>();

            baseSegments.AddRange(basePoly.GetSegments());

            Plane myPlane = new Plane();
            baseCurve[0].TryGetPlane(out myPlane);

            // A factor of 1 gives a full turn, so 0 and 1 give the same result. The default 0.05
            // gives 18 degrees about the cell plane normal through the centre.
            Transform rotateT = Transform.Rotation(2 * Math.PI * factor, myPlane.ZAxis, centerPt);
            // The scale is uniform about the centre. At 1 the new vertex stays at the rotated
            // midpoint's distance, and at 0 it collapses onto the centre.
            Transform scaleT = Transform.Scale(centerPt, scale);

            for (int i = 0; i < baseSegments.Count; i++)
            {
                Point3d mpt = (baseSegments[i].From + baseSegments[i].To) / 2.0;
                Point3d newP = mpt;
                // The rotation is applied before the scale. Both act about the same centre, so the
                // order does not change the result.
                newP.Transform(rotateT);
                newP.Transform(scaleT);

                // Three lines are added per edge, so a hexagon yields 18 lines. Shared lines
                // between neighbouring edges are not merged.
                join2Poly.Add(new Line(centerPt, newP));
                join2Poly.Add(new Line(newP, mpt));
                join2Poly.Add(new Line(newP, baseSegments[i].To));
            }

            // The output is a flat list of lines in groups of three per edge.
            DA.SetDataList(0, join2Poly);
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
                return Properties.Resources.GenotypeT4_5;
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
            get { return new Guid("7ec3478b-ac82-48d3-978c-990ef06f91d5"); }
        }
    }
}
