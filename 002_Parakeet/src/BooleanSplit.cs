/*
 * Splits solid Breps from two input sets against each other. It returns three kinds of pieces: the
 * parts of A outside B, the parts of B outside A, and the parts shared by both. SolveInstance
 * first runs the expiry check shared with the other components. It then keeps only closed Breps
 * from each input, runs the three Boolean operations at a tolerance of 0.01, and outputs every
 * result in one flat list.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Drawing;

namespace Parakeet
{
    public class BooleanSplit : GH_Component
    {

        public BooleanSplit() : base("BooleanSplit", "BooleanSplit", "Splits a Brep with Other Brep(s) [Brep|Brep Split]", "Parakeet", "Surface")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddBrepParameter("A", "A", "First set of Brep(s)", GH_ParamAccess.list);
            pManager.AddBrepParameter("B", "B", "Second set of Brep(s)", GH_ParamAccess.list);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddBrepParameter("Breps", "SB", "Splitted Breps", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time t = new ArabesquePattern.Time();
            // Stops the solve with a warning when the shared check in ArabesquePattern.Time
            // reports that the cutoff has passed; no output is set in that case.
            if (!t.TimeChecking()) { this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, t.GetMessage()); return; }

            // Input variables
            List<Brep> ABreps = new List<Brep>();
            List<Brep> BBreps = new List<Brep>();

            // Retrieving input variables
            if (!DA.GetDataList(0, ABreps)) return;
            if (!DA.GetDataList(1, BBreps)) return;

            // Main Code
            List<Brep> SolidABreps = new List<Brep> { };
            List<Brep> SolidBBreps = new List<Brep> { };
            List<Brep> SplitedBreps = new List<Brep> { };

            // Open Breps are dropped without any message, so only closed Breps from either list
            // take part in the Boolean operations below.
            foreach (Brep a in ABreps)
            {
                if (a.IsSolid)
                {
                    SolidABreps.Add(a);
                }
                
            }
            foreach (Brep b in BBreps)
            {
                if (b.IsSolid)
                {
                    SolidBBreps.Add(b);
                }
            }
            // Output order is A minus B, then B minus A, then A intersect B; the pieces are
            // grouped by kind but carry no marker of which group they came from.
            SplitedBreps.AddRange(Brep.CreateBooleanDifference(SolidABreps,SolidBBreps,0.01));
            SplitedBreps.AddRange(Brep.CreateBooleanDifference(SolidBBreps, SolidABreps, 0.01));
            SplitedBreps.AddRange(Brep.CreateBooleanIntersection(SolidABreps, SolidBBreps, 0.01));
            DA.SetDataList(0,SplitedBreps);
        }
       
        protected override Bitmap Icon
        {
            get
            {
                return Properties.Resources.booleansplit2;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("b4f86e32-d72f-48d0-a17f-26242bdb316f"); }
        }
    }
}
