/*
 * Approximates one curve with a polycurve of arcs and lines by handing all five inputs to
 * RhinoCommon's Curve.ToArcsAndLines. The tolerance bounds how far arc midpoints may stray from
 * the curve, and the angle tolerance bounds the mismatch of arc end directions. The two lengths
 * bound each segment. The returned curve goes to the single output as is.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class CurveToArcsAndLines : GH_Component
    {

        public CurveToArcsAndLines()
          : base("Curve to Arcs and Lines", "Curve > Arc/Line",
              "converts a curve to arcs and lines",
              "Parakeet", "Curve")
        {
        }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve to convert to arcs and lines", GH_ParamAccess.item);
            pManager.AddNumberParameter("Tolerance", "T", "The tolerance. This is the maximum deviation from arc midpoints to the curve. When in doubt, use the document's model space absolute tolerance.", GH_ParamAccess.item, 0.1);
            pManager.AddNumberParameter("Angle tolerance", "AT", "The angle tolerance in radians. This is the maximum deviation of the arc end directions from the curve direction. When in doubt, use the document's model space angle tolerance.", GH_ParamAccess.item, 0.0);
            pManager.AddNumberParameter("Minimum Length", "minL", "The minimum segment length.", GH_ParamAccess.item, 0.0);
            pManager.AddNumberParameter("Maximuum Length", "maxL", "The Maximuum segment length.", GH_ParamAccess.item, 1000.0);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Arcs/Lines", "Cr", "Converted arcs and lines", GH_ParamAccess.item);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // A failed TimeChecking shows its message as a warning and stops before any input is
            // read.
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }
            // These locals only give GetData something to overwrite. An unwired input falls back
            // to its registered default instead, for example 0.1 for tolerance rather than 0.01.
            double tolerance = 0.01;
            double angleTolerance = 0.0;
            double minimumLength = 0.0;
            double maximumLength = 1000.0;
            // A one-element array gives GetData a slot to fill by reference; the curve is then
            // read back as c[0].
            Curve[] c = new Curve[1];

            // If any of the five inputs cannot be read, the solve stops with no output.
            if (!DA.GetData(0, ref c[0])) return;
            if (!DA.GetData(1, ref tolerance)) return;
            if (!DA.GetData(2, ref angleTolerance)) return;
            if (!DA.GetData(3, ref minimumLength)) return;
            if (!DA.GetData(4, ref maximumLength)) return;

            if (c == null) return;

            // All four numbers are passed through unchanged, so an angle tolerance or minimum
            // length of 0 reaches RhinoCommon as 0.
            Curve tmp = c[0].ToArcsAndLines(tolerance, angleTolerance, minimumLength, maximumLength);


            DA.SetData(0, tmp);

        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                
                return Parakeet.Properties.Resources.curvetoarc24;
            }
        }

        /// <summary>
        /// Primary exposure places the component in the first section of its panel.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.primary; }
        }
        /// <summary>
        /// Grasshopper matches saved definitions to this component by this id, so it has to stay
        /// constant.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("3636BF5A-DC87-4B16-8CED-74198D582813"); }
        }
    }
}
