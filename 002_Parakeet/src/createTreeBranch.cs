/*
 * Builds a data tree that puts each item into the single-index branch given by the integer at the
 * same list position. Both lists are read whole and checked for equal length, then paired index by
 * index. Items that share an index keep their input order within that branch.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using System;
using System.Collections.Generic;

namespace Parakeet
{
    public class createTreeBranch : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the createTreeBranch class.
        /// </summary>
        public createTreeBranch()
          : base("Construct Tree Branch", "TBranch",
              "creates a tree branch using a branch path and items",
              "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddIntegerParameter("Branch Index", "BP", "Branch index for each item — one integer per item (e.g. 0,0,1,1,2 → items go to branches {0},{1},{2})", GH_ParamAccess.list);
            pManager.AddGenericParameter("Branch Items", "BI", "Items to distribute into branches — must match BP count", GH_ParamAccess.list);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddGenericParameter("Tree Branch", "TB", "Tree Branch", GH_ParamAccess.tree);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time timechecking = new ArabesquePattern.Time();
            if (timechecking.TimeChecking() == false)
            { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timechecking.GetMessage()); return; }
            List<int> BR = new List<int>();
            List<IGH_Goo> BI = new List<IGH_Goo>();
            if (!DA.GetDataList(0, BR)) { return; }
            if (!DA.GetDataList(1, BI)) { return; }

            // Pairing by position needs one index per item, so unequal lengths stop the run with
            // an error and no output.
            if (BR.Count != BI.Count)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error,
                    String.Format("BP count ({0}) must match BI count ({1}).", BR.Count, BI.Count));
                return;
            }

            DataTree<IGH_Goo> helper = new DataTree<IGH_Goo>();
            // A branch path is created on first use, and indices need not be contiguous or sorted.
            // For indices 2,0,2 and items a,b,c, branch {0} holds b and branch {2} holds a then c.
            for (int i = 0; i < BR.Count; i++)
                helper.Add(BI[i], new GH_Path(BR[i]));
            DA.SetDataTree(0, helper);
        }


        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.CreateTreeBranch;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("89746a48-a947-49c9-88c2-90db45df1d6b"); }
        }
    }
}
