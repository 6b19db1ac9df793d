/*
 * Extends a curve at both ends along a surface through RhinoCommon's Curve.ExtendOnSurface and
 * outputs the result. Both inputs are required, and the extended curve is passed to the output
 * without any check.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class extendCurveOnSurface : GH_Component
    {
        public extendCurveOnSurface()
         : base("Extend on surface", "Extend Cr",
             "Extends a curve on a surface",
             "Parakeet", "Curve")
        {

        }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve to extend", GH_ParamAccess.item);
            pManager.AddSurfaceParameter("Surface", "S", "Surface for extend operation", GH_ParamAccess.item);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Resulting extention", GH_ParamAccess.item);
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

            Curve crv = null;
            Surface s = null;

            if (!DA.GetData(0, ref crv)) return;
            if (!DA.GetData(1, ref s)) return;


            // CurveEnd.Both extends the start and the end in one call, and the call returns a new
            // curve.
            Curve tmp = crv.ExtendOnSurface(CurveEnd.Both, s);


            DA.SetData(0, tmp);

        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {

                return Parakeet.Properties.Resources.extendonsurface24;
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.primary; }
        }
        /// <summary>
        /// Saved definitions find this component by this id, so it must stay fixed.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("A790A224-9F5A-4A7F-B9A8-D1F78C8AD7D0"); }
        }
    }
}
