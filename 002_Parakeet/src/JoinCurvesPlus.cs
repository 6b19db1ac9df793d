/*
 * Joins curves whose ends lie within a given distance by calling RhinoCommon's Curve.JoinCurves,
 * and outputs the joined curves together with any that found no partner. The inputs are the curve
 * list, the tolerance, and a flag that controls whether curve directions may be reversed to make
 * joins. If the Time check fails, the component stops with a warning.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

namespace Parakeet
{
    public class JoinCurvesPlus : GH_Component
    {
        public JoinCurvesPlus()
            : base("Join Curves Plus", "Join Curves +",
                "Join as many curves as possible being closer than a distance",
                "Parakeet", "Curve")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Curves to join", GH_ParamAccess.list);
            pManager.AddNumberParameter("Tolerance", "T", "Maximum distance between Curves to be joined together", GH_ParamAccess.item, 0.01);
            // When Preserve is false, the join may reverse curves so their ends match. When it is
            // true, curves join only where an end meets a start.
            pManager.AddBooleanParameter("Preserve", "P", "Preserve direction of input curves", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "JC", "Joined Curves and individual curves that could not be joined", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            // These starting values are replaced by the inputs, and any unreadable input ends the
            // solve.
            var tolerance = 0.1;
            var preserveFlag = false;
            var ICrvs = new List<Curve>();
            var JCrvs = new List<Curve>();
            if (!DA.GetDataList(0, ICrvs)) return;
            if (!DA.GetData(1, ref tolerance)) return;
            if (!DA.GetData(2, ref preserveFlag)) return;
            // The join tolerance is the maximum gap between end points that still counts as
            // touching.
            JCrvs.AddRange(Curve.JoinCurves(ICrvs, tolerance, preserveFlag));
            DA.SetDataList(0, JCrvs);

        }


        protected override System.Drawing.Bitmap Icon => Properties.Resources.curvejoinplus;

        /// <summary>
        /// Keep this GUID fixed so that saved definitions still resolve to this component.
        /// </summary>
        public override Guid ComponentGuid => new Guid("df7e047f-a115-4d2b-b943-9e8edfb39631");
    }
}
