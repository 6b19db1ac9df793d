/*
 * Outputs a one-solve True pulse when the input integer list differs from the list it last stored.
 * _prevList keeps that stored copy across solves, and _cooldown marks that the next solve must
 * clear the pulse. After a change, SolveInstance schedules that follow-up solve itself, so Changed
 * returns to False without new input.
 */
using System;
using System.Collections.Generic;
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;

namespace Parakeet
{
    /// <summary>
    /// Outputs True when the input list of integers differs from the previous solve.
    /// </summary>
    public class IfValueChanged : GH_Component
    {
        /// <summary>
        /// Null until the first solve, which only records the list, so the first input never counts
        /// as a change.
        /// </summary>
        private List<int> _prevList = null;
        private bool _cooldown = false;

        public IfValueChanged()
          : base("If Value Changed", "ValChanged",
                "Outputs a True pulse whenever the input list of integers changes.",
                "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddIntegerParameter("Values", "V",
                "List of integers to monitor for changes",
                GH_ParamAccess.list);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddBooleanParameter("Changed", "C",
                "True for one solve when the input changes, then False",
                GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage());
                return;
            }

            List<int> current = new List<int>();
            // Missing input is treated as an empty list, so going from some items to none counts
            // as a change.
            if (!DA.GetDataList(0, current)) current = new List<int>();

            if (_prevList == null)
            {
                _prevList = new List<int>(current);
                DA.SetData(0, false);
                return;
            }

            // The cooldown solve outputs False without comparing or updating _prevList. A change
            // arriving in this solve is therefore seen only when the component solves again.
            if (_cooldown)
            {
                _cooldown = false;
                DA.SetData(0, false);
                return;
            }

            bool changed = false;
            // Lists are equal only with the same length and the same value at every index, so
            // [1,2,3] against [3,2,1] is a change.
            if (current.Count != _prevList.Count)
            {
                changed = true;
            }
            else
            {
                for (int i = 0; i < current.Count; i++)
                {
                    if (current[i] != _prevList[i]) { changed = true; break; }
                }
            }

            if (changed)
            {
                _prevList = new List<int>(current);
                _cooldown = true;
                DA.SetData(0, true);
                var doc = OnPingDocument();
                // Expires this component about 1 ms later so the cooldown branch can reset the
                // output. With no document, nothing is scheduled and True stays until the next
                // solve.
                doc?.ScheduleSolution(1, d => ExpireSolution(false));
            }
            else
            {
                DA.SetData(0, false);
            }
        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources.ifvaluechanged24;
        public override Guid ComponentGuid => new Guid("F6B8EC35-7ABC-4C9D-2E5F-3BAC6D4A7E81");
    }
}
