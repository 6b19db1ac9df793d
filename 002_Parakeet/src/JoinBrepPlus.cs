/*
 * Joins a list of Breps with a user tolerance through RhinoCommon's Brep.JoinBreps and outputs the
 * results as a list. If the Time check fails, the component shows a warning and leaves the output
 * unset.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

namespace Parakeet
{
    public class JoinBrepPlus : GH_Component
    {
        public JoinBrepPlus()
            : base("Brep join plus", "Brep join +",
                "Join a number of Beps together being closer than a distance",
                "Parakeet", "Surface")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddBrepParameter("Breps", "B", "Breps to join", GH_ParamAccess.list);
            pManager.AddNumberParameter("Tolerance", "T", "Maximum distance between Breps to be joined together", GH_ParamAccess.item, 0.01);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddBrepParameter("joinedBreps", "JB", "joined Breps", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            // This is a starting value only; the Tolerance input has a default of 0.01 and
            // replaces this value when it is read.
            var tolerance = 0.1;
            var IBreps = new List<Brep>();
            var JBreps = new List<Brep>();
            if (!DA.GetDataList(0, IBreps)) return;
            if (!DA.GetData(1, ref tolerance)) return;
            // JoinBreps merges Breps whose matching edges lie within the tolerance, and the array
            // it returns is copied into JBreps for output.
            JBreps.AddRange(Rhino.Geometry.Brep.JoinBreps(IBreps, tolerance));
            DA.SetDataList(0, JBreps);
        }


        protected override System.Drawing.Bitmap Icon => Properties.Resources.brepjoinplus1;

        /// <summary>
        /// Saved definitions find the component by this GUID, so it must not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("7a243ade-2abd-4033-bf9d-9570721aa390");
    }
}
