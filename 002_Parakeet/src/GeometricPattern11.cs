using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace Parakeet
{
    /// <summary>
    /// Pinwheel pattern. A ray leaves each vertex along its rotated edge direction and is cut where
    /// it meets a neighbouring ray.
    /// </summary>
    public class GeometricPattern11 : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public GeometricPattern11()
          : base(
            "Pattern Genotype K",
            "PatternGenK",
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

            if (!DA.GetData(0, ref baseCurve[0])) return;
            if (!DA.GetData(1, ref factor)) return;

            Polyline basePoly = new Polyline();
            if (!baseCurve[0].TryGetPolyline(out basePoly))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                return;
            }

            List<Point3d> GrevillePoints = new List<Point3d>();
            List<Vector3d> baseVecs = new List<Vector3d>();
            List<Vector3d> newVecs = new List<Vector3d>();

            List<Line> baseSegments = new List<Line>();
            List<Line> lines2Poly = new List<Line>();
            List<Line> finalLines = new List<Line>();

            baseSegments.AddRange(basePoly.GetSegments());

            foreach (Line l in baseSegments)
            {
                baseVecs.Add(l.To - l.From);
            }

            Plane basePlane;
            basePoly.ToPolylineCurve().TryGetPlane(out basePlane);

            foreach (Vector3d v in baseVecs)
            {
                Vector3d rotated = v;
                // The rotation angle is factor times pi/4, so factor 1 turns each edge by 45
                // degrees and factor 0 leaves it on the edge. The rotation is about the cell plane
                // normal, so the sense depends on the plane orientation.
                rotated.Rotate(factor * 0.25 * Math.PI, basePlane.ZAxis);
                newVecs.Add(rotated);
            }

            for (int i = 0; i < baseSegments.Count; i++)
            {
                // Each ray starts at its segment's start vertex and has the full edge length.
                lines2Poly.Add(new Line(baseSegments[i].From, baseSegments[i].From + newVecs[i]));
            }

            // Lines 0 and 1 are appended so that both i-1 and i+1 stay in range for i up to Count.
            // Index Count is then a copy of line 0.
            lines2Poly.Add(lines2Poly[0]);
            lines2Poly.Add(lines2Poly[1]);

            // Starting at 1 and running to Count visits every ray once. Ray 0 is handled as its
            // copy at index Count, so the output starts with ray 1.
            for (int i = 1; i < baseSegments.Count + 1; i++)
            {
                // The final false treats both lines as infinite, so the intersection may lie
                // beyond the ray's own length. The tolerance passed is 0.01.
                Intersection.LineLine(lines2Poly[i], lines2Poly[i + 1], out double nextParam, out double nextOtherParam, 0.01, false);
                Intersection.LineLine(lines2Poly[i], lines2Poly[i - 1], out double prevParam, out double prevOtherParam, 0.01, false);

                // The ray is kept up to the farther of its two intersections with its neighbours,
                // measured along its own parameter.
                if (nextParam > prevParam)
                {
                    finalLines.Add(new Line(lines2Poly[i].From, lines2Poly[i].PointAt(nextParam)));
                }
                else
                {
                    finalLines.Add(new Line(lines2Poly[i].From, lines2Poly[i].PointAt(prevParam)));
                }

            }


            // The output holds one trimmed line per segment.
            DA.SetDataList(0, finalLines);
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
                return Properties.Resources.PG_XI;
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
            get { return new Guid("4dea5d66-c771-4ef4-9286-88106197e232"); }
        }
    }
}
