/*
 * Cancels chosen mouse-button presses in Rhino through a MouseCallback while any of three Boolean
 * inputs is True. SolveInstance creates and enables the nested BlockMouse callback when first
 * needed and updates its three flags on each solve. Once every input is False, it disables and
 * drops the callback. RemovedFromDocument and DocumentContextChanged turn the callback off, or
 * back on, as the component leaves, unloads or reloads with its document.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino.UI;

namespace Parakeet
{
    /// <summary>
    /// Blocks left/right/middle mouse button clicks in the Rhino viewport based on toggle inputs.
    /// </summary>
    public class MouseButtonsBlocker : GH_Component
    {
        /// <summary>
        /// Null whenever no button is blocked. A live instance is the only state shared between
        /// solves and the document hooks.
        /// </summary>
        private BlockMouse _mouse;

        public MouseButtonsBlocker()
          : base("Mouse Buttons Blocker", "MouseBlock",
                "Selectively blocks left, right, and/or middle mouse button clicks in the Rhino viewport.",
                "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBooleanParameter("Block Left",   "L", "Block left mouse button",   GH_ParamAccess.item, false);
            pManager.AddBooleanParameter("Block Right",  "R", "Block right mouse button",  GH_ParamAccess.item, false);
            pManager.AddBooleanParameter("Block Middle", "M", "Block middle mouse button", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage());
                return;
            }

            bool blockLeft   = false;
            bool blockRight  = false;
            bool blockMiddle = false;

            // If any input lacks data the solve returns early, and an existing callback keeps its
            // previous flags.
            if (!DA.GetData(0, ref blockLeft))  return;
            if (!DA.GetData(1, ref blockRight)) return;
            if (!DA.GetData(2, ref blockMiddle)) return;

            bool anyBlocked = blockLeft || blockRight || blockMiddle;

            if (anyBlocked)
            {
                // The callback is created once and reused; later solves only change its flags and
                // do not enable it again.
                if (_mouse == null)
                {
                    _mouse = new BlockMouse();
                    _mouse.Enabled = true;
                }
                _mouse.DisableLeft   = blockLeft;
                _mouse.DisableRight  = blockRight;
                _mouse.DisableMiddle = blockMiddle;
            }
            else
            {
                // All three inputs are False, so the callback is disabled and released; the next
                // blocking solve builds a new one.
                StopMouse();
            }
        }

        private void StopMouse()
        {
            if (_mouse != null)
            {
                _mouse.Enabled = false;
                _mouse = null;
            }
        }

        /// <summary>
        /// Disabling the callback here keeps it from cancelling clicks after the component is
        /// deleted.
        /// </summary>
        public override void RemovedFromDocument(GH_Document document)
        {
            StopMouse();
            base.RemovedFromDocument(document);
        }

        /// <summary>
        /// The callback is paused while the document is unloaded, resumed when it loads again,
        /// and dropped when the document closes.
        /// </summary>
        public override void DocumentContextChanged(GH_Document document, GH_DocumentContext context)
        {
            base.DocumentContextChanged(document, context);
            // Unloaded disables the callback but keeps the instance and its flags, so Loaded can
            // re-enable it unchanged. Close releases it the same way as RemovedFromDocument.
            if (_mouse == null) return;
            if (context == GH_DocumentContext.Close) StopMouse();
            else if (context == GH_DocumentContext.Unloaded) _mouse.Enabled = false;
            else if (context == GH_DocumentContext.Loaded) _mouse.Enabled = true;
        }

        private class BlockMouse : MouseCallback
        {
            public bool DisableLeft   = false;
            public bool DisableRight  = false;
            public bool DisableMiddle = false;

            /// <summary>
            /// Each button is checked on its own, so any combination can be blocked. Only presses
            /// are cancelled, since OnMouseDown is the only handler overridden.
            /// </summary>
            protected override void OnMouseDown(MouseCallbackEventArgs e)
            {
                if (DisableLeft   && e.Button == MouseButtons.Left)   e.Cancel = true;
                if (DisableRight  && e.Button == MouseButtons.Right)  e.Cancel = true;
                if (DisableMiddle && e.Button == MouseButtons.Middle) e.Cancel = true;
            }
        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources.mousebuttonsblocker24;
        public override Guid ComponentGuid => new Guid("EB0DC180-2FAB-4B4C-7D0E-8AFB1C9F2D36");
    }
}
