/*
 * Offsets a single Brep by a distance, on one side or symmetrically on both sides. It can also cap
 * the result into a solid, keep corners round or sharp, and merge coplanar faces. SolveInstance
 * reads the six inputs, runs the shared expiry check, and picks one of two paths on the Both Sides
 * flag. Each path calls Brep.CreateOffsetBrep and collects what should be output into one list.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Drawing;
using Parakeet.Properties;

namespace Parakeet
{
    public class BrepOffset : GH_Component
    {
        public BrepOffset() : base("Offset Brep", "BrepOffset", "Offset a Brep with variable parameters", "Parakeet", "Surface")
        {
        }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBrepParameter("Brep", "B", "Brep to Offset", GH_ParamAccess.item);
            pManager.AddNumberParameter("Distance", "D", "Offset Distance", GH_ParamAccess.item, 1);
            pManager.AddBooleanParameter("Solid", "S", "Set 'True' to create a Solid (Capped) brep", GH_ParamAccess.item, false);
            pManager.AddBooleanParameter("Both Sides", "B", "Offset both sides?", GH_ParamAccess.item, false);
            pManager.AddBooleanParameter("Round Corners", "C", "Set 'True' for corners to be round", GH_ParamAccess.item, true);
            pManager.AddBooleanParameter("MergeFaces", "M", "Set 'True' for coplanar faces to be merged", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddBrepParameter("Brep"   , "B", "Resaulted Brep"      , GH_ParamAccess.list    );
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time t = new ArabesquePattern.Time();
            if (!t.TimeChecking()) { this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, t.GetMessage()); return; }

            // Input Variables
            Brep[] brep = new Brep[1];
            Brep[] brep2 = new Brep[1];
            Brep[] brep3 = new Brep[1];
            Brep[] B = new Brep[1];
            Brep[] SB = new Brep[1];
            double distance = 1.0;
            bool solid = false;
            bool merge = false;
            bool both = false;
            bool round = false;

            if (!DA.GetData(0, ref brep[0])) return;
            if (!DA.GetData(1, ref distance)) return;
            if (!DA.GetData(2, ref solid)) return;
            if (!DA.GetData(4, ref round)) return;
            if (!DA.GetData(3, ref both)) return;
            if (!DA.GetData(5, ref merge)) return;

            // Main Code
            Brep[] o = new Brep[1]; 
            Brep[] o2 = new Brep[1];
            List<Brep> sp = new List<Brep> { };


            // Both-sides mode first offsets by -distance, then offsets that result by 2*distance.
            // With distance 1 the two surfaces lie at -1 and +1 from the original, and a capped
            // result spans between them.
            if (both)
            {
                // A closed input disables capping here, which also means the inner offset o2 is
                // added to the output below whenever the input is solid.
                if (brep[0].IsSolid) solid = false;
                o2 =   Brep.CreateOffsetBrep(brep[0],-1 * distance, false, true, 0.01,out brep2,out brep3);
                // Round corners are requested by passing !round as the extend flag, while the
                // first, inner offset always passes true for it.
                o = Brep.CreateOffsetBrep(o2[0], 2 * distance, solid, !round, 0.01, out brep3, out B);
                
                if (merge) { o[0].MergeCoplanarFaces(0.01); }
                sp.AddRange(o);
                if (!solid) { 
                // The inner offset is output only when the result was not capped, since a capped
                // solid already contains both sides.
                sp.AddRange(o2);}
            }
            else
            {
                // For a closed input the offset is never capped; when Solid is set, the original
                // Brep is emitted alongside the open offset instead.
                if (brep[0].IsSolid)
                {
                    if (solid)
                    {
                        solid = false;
                        sp.Add(brep[0]);
                    }
                    else
                    {
                        solid = false;
                    }
                }
                o = Brep.CreateOffsetBrep(brep[0], distance, solid, !round, 0.01, out brep2, out B);
                // Merging applies only to the first returned Brep; any further Breps from the
                // offset call are added unmerged.
                if (merge) { o[0].MergeCoplanarFaces(0.01); }
                sp.AddRange(o);
            }
            
            DA.SetDataList(0, sp);
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources.Z_brepoffset;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("7911ec4f-4392-4780-ba73-835ad0fdb494"); }
        }
    }
}
