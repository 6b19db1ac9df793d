/*
 * Hides the Grasshopper document editor window whenever a solve receives True on the Hide input.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using static Parakeet.ArabesquePattern;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.GUI;

namespace Parakeet
{
    /// <summary>
    /// Hides the Grasshopper editor window when the input is True.
    /// </summary>
    public class HideCanvas : GH_Component
    {
        public HideCanvas()
          : base("Hide Canvas", "HideGH",
                "Hides the Grasshopper editor window.",
                "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBooleanParameter("Hide", "H", "Set True to hide the Grasshopper window", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // If TimeChecking fails, an error is shown and the window is left alone.
            Time time = new Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage());
                return;
            }

            bool hide = false;
            if (!DA.GetData(0, ref hide)) return;

            // Only hiding is done: False leaves the window as it is, and this component never
            // shows it again.
            if (hide)
            {
                // DocumentEditor can be null; then nothing is hidden and no message is given.
                var editor = Instances.DocumentEditor;
                if (editor != null) editor.Hide();
            }
        }

        protected override Bitmap Icon => Properties.Resources.hidecanvas24;

        public override Guid ComponentGuid => new Guid("E5A7DB24-6FAB-4B8C-1D4E-2A9B5C3F6D70");
    }
}
