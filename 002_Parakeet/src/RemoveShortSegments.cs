using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Accord.Collections;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Grasshopper component that passes one curve through RhinoCommon's RemoveShortSegments, using
    /// a length tolerance the user supplies.
    /// </summary>
    public class RemoveShortSegments : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the RemoveShortSegments class.
        /// </summary>
        public RemoveShortSegments()
          : base("Remove Short Segments", "RmvShortSgmnt",
              "Removes short segments of a curve",
              "Parakeet", "Curve")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Input curve",GH_ParamAccess.item);
            // Segments shorter than this tolerance are removed; the default is 0.01 in model
            // units.
            pManager.AddNumberParameter("tolerance", "T", "Tolerance which defines short segments.", GH_ParamAccess.item, 0.01);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Output curve",GH_ParamAccess.item);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time timeCheck = new Time();
            if (!timeCheck.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timeCheck.GetMessage());
                return;
            }

            Curve crv = null;
            double  tol = 0.01;

            // If either input is missing the component ends without setting any output.
            if (!DA.GetData(0, ref crv)) { return; }
            if (!DA.GetData(1, ref tol)) { return; }
            if (crv == null) { return; }
            // Changes the curve in place, so the same object goes to the output.
            crv.RemoveShortSegments(tol);
            var result2 = crv;
            
            DA.SetData(0, result2);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.removeshortsegments24;
            }
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.primary; }
        }
       
        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("E92796CF-ED1E-43AD-97E5-830B743C93F2"); }
        }
    }
}
