/*
 * Grasshopper component that asks every object on the active canvas's document to recompute when
 * its boolean input is true. If nothing is wired to that input, BeforeSolveInstance creates a
 * button beside the component and connects it through a scheduled callback, so the component
 * supplies its own trigger. The input parameter is stored at registration so later calls can check
 * and wire its sources.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Special;
using Grasshopper;
using System.Drawing;

namespace Parakeet
{
    public class RefreshAll : GH_Component
    {
        /// <summary>
        /// Holds the button created when the input has no source; it is replaced each time that
        /// happens.
        /// </summary>
        GH_ButtonObject btn1 = null;
        /// <summary>
        /// Set in RegisterInputParams and read by BeforeSolveInstance, which runs later.
        /// </summary>
        IGH_Param parameter1 = null;
        public RefreshAll()
          : base("RefreshAll", "Rfrsh", "Recompute or Refresh all the components in the current canvas", "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBooleanParameter("Base Polylines", "B", "Base Polylines (Cells)", GH_ParamAccess.item, false);
            parameter1 = pManager[0];
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time t = new ArabesquePattern.Time();
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
            }
            else
            {
                bool flag1 = false;
                if (!DA.GetData(0, ref flag1)) return;

                // The loop visits every document object even when flag1 is false, and in that case
                // it schedules nothing. When flag1 is true, it makes one ScheduleSolution call per
                // object.
                foreach (IGH_DocumentObject obj in Instances.ActiveCanvas.Document.Objects)

                {
                    if (flag1)
                    {
                        // Each object, this component included, is expired once the current solution ends.
                        Instances.ActiveCanvas.Document.ScheduleSolution(1, doc => obj.ExpireSolution(false));
                    }
                }
            }
        }
        protected override void BeforeSolveInstance()
        {
            // Runs before every solve, but the wiring happens only while the input has no source,
            // so once the button is connected, later solves skip it.
            if (parameter1.SourceCount < 1)
            {
                btn1 = new GH_ButtonObject();

                btn1.CreateAttributes();
                // Offsets the button by -150 in X and -11 in Y from this component's pivot.
                btn1.Attributes.Pivot = new PointF(Attributes.Pivot.X - 150, Attributes.Pivot.Y - 11);

                // Adding the button and rewiring are deferred to a solution scheduled 1 ms later
                // rather than done during the current solve. The callback then gathers the
                // button's value into the input and expires this component so it solves again with
                // that value.
                Instances.ActiveCanvas.Document.ScheduleSolution(1, doc =>
                {
                    doc.AddObject(btn1, false, Int32.MaxValue);
                    parameter1.AddSource(btn1);

                    parameter1.CollectData();
                    this.ExpireSolution(false);
                });
            }
        }
        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.rsz_5651_200;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("8175fb03-030b-46ea-8bd4-8dfa81967515"); }
        }
    }
}
