/*
 * Rewrites the items of a Grasshopper value list wired into the first input, using paired name and
 * value lists. The value list is found as the first source of input 0. Its items are replaced in
 * order, and the old selection flags are reapplied by position. When the names or values actually
 * differ, a re-solve of the value list is scheduled after the current solution, and the wire is
 * drawn faint. Empty name or value lists restore four default items.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Grasshopper;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Parameters;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class ValueListControler : GH_Component
    {
        /// <summary>
        /// Value list last found on input 0, looked up again on every solution.
        /// </summary>
        public GH_ValueList valueList = null;
        /// <summary>
        /// Name and value lists last applied; they refer to the input lists of that solution.
        /// </summary>
        public List<string> opts = null;
        public List<string> vals = null;
        public ValueListControler() : base("Value List Controler", "VList Cntl", "Controling Names and Values of a valueList", "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            List<string> exNames = new List<string>() { "A", "B", "C", "D" };
            List<string> exVals = new List<string>() { "1", "2", "3", "4" };
            pManager.AddGenericParameter("< Value List", "<", "Connect a Value List here to control it", GH_ParamAccess.list);
            pManager.AddTextParameter("Items'Name", "INames", "List of Names for all items", GH_ParamAccess.list, exNames);
            pManager.AddTextParameter("Items'Value", "IValues", "List of Values for all items", GH_ParamAccess.list, exVals);
        }
        /// <summary>
        /// No outputs: the component acts only on the connected value list.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
           
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time t = new Time();
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, t.GetMessage());
                return;
            }
            List<object> D = new List<object>();
            List<string> I = new List<string>();
            List<string> M = new List<string>();
            if (!DA.GetDataList(0, D)) return;
            if (!DA.GetDataList(1, I)) return;
            if (!DA.GetDataList(2, M)) return;
                // Only the first wired source is examined; a source of any other type yields null
                // and nothing is changed.
                valueList = Params.Input[0].Sources[0] as GH_ValueList;
            // Names and values are paired by position, so differing counts end the solution with
            // no change.
            if (M.Count != I.Count) return;
           
            if (valueList != null)
            {
                if (I.Count > 0 && M.Count >0)
                {
                    // Selections are stored by position, not by name: if item 2 was selected, item
                    // 2 of the new list is selected whatever its name, and items past the old
                    // count keep the default.
                    List<bool> oldsels = new List<bool>();
                    foreach (GH_ValueListItem x in valueList.ListItems)
                    {
                        oldsels.Add(x.Selected);
                    }
                    opts = I; vals = M;
                    // Compares (name, expression) pairs in order; a difference in length also
                    // counts as a change.
                    bool changed = !valueList.ListItems.Select(x => Tuple.Create(x.Name, x.Expression)).SequenceEqual(I.Zip(M, (n, v) => Tuple.Create(n, v)));
                    valueList.ListItems.Clear();
                    for (int i=0; i<opts.Count;i++)
                    {
                        valueList.ListItems.Add(new GH_ValueListItem(opts[i],vals[i]));
                    }
                    for (int i = 0; i < valueList.ListItems.Count; i++)
                    {
                        if (oldsels.Count > i) valueList.ListItems[i].Selected = oldsels[i];
                    }

                    GH_ValueList target = valueList;
                    GH_Document doc = OnPingDocument();
                    // Expiring the value list re-solves this component downstream, so the expiry
                    // is queued for after the current solution and skipped when nothing changed,
                    // which stops the two from triggering each other endlessly.
                    if (doc != null && changed) doc.ScheduleSolution(1, d => target.ExpireSolution(false));
                    Params.Input[0].ClearData();
                    Params.Input[0].WireDisplay = GH_ParamWireDisplay.faint;
                }
                else if( I.Count ==0 ||  M.Count == 0)
                {
                    List<string> opts = new List<string>() { "A", "B", "C", "D" };
                    List<string> vals = new List<string>() { "1", "2", "3", "4" };
                    valueList.ListItems.Clear();
                    for (int i = 0; i < opts.Count; i++)
                    {
                        valueList.ListItems.Add(new GH_ValueListItem(opts[i], vals[i]));
                    }
                    valueList.ExpireSolution(true);
                    Params.Input[0].ClearData();
                    Params.Input[0].WireDisplay = GH_ParamWireDisplay.faint;
                }
            }
        }

        protected override System.Drawing.Bitmap Icon { get { return Properties.Resources.ValueListControler24; } }
        public override Guid ComponentGuid
        {
            get { return new Guid("4a55e715-0fa1-4255-bc41-83e0c13b0e47"); }
        }
    }
}
