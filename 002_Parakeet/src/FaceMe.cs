/*
 * Outputs a plane at the input point whose normal points from that point toward the active Rhino
 * viewport's camera, and also outputs the camera location. While On is true, a nested mouse
 * callback asks Grasshopper to re-solve the component whenever the mouse moves, so the plane
 * follows the view as it orbits. The callback lives in one field: SolveInstance creates it on
 * demand, and StopWatcher clears it when On turns false or when the component leaves its document.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.UI;
using System.Drawing;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Data;
using Grasshopper;

namespace Parakeet
{
    public class FaceMe : GH_Component
    {
        /// <summary>
        /// Null whenever tracking is off; SolveInstance creates a callback only while this is null,
        /// so at most one is live per component.
        /// </summary>
        private MouseWatcher _watcher;

        public FaceMe()
          : base("FaceMe Plane",
                "FaceMe",
                "Generates a Plane facing the active camera. Mouse movement auto-updates the result while On is True.",
                "Parakeet",
                "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Point", "P", "Origin point of the face-me plane", GH_ParamAccess.item, new Point3d(0, 0, 0));
            pManager.AddBooleanParameter("On", "On", "True to enable mouse-tracking, False to deactivate", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "FP", "Plane facing the active camera", GH_ParamAccess.item);
            pManager.AddPointParameter("CameraPosition", "CP", "Active camera position", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When the ArabesquePattern.Time check fails, its message is shown as a warning and
            // neither output is set.
            ArabesquePattern.Time t = new ArabesquePattern.Time();
            if (!t.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, t.GetMessage()); return; }

            Point3d pt = new Point3d(0, 0, 0);
            bool on = false;

            if (!DA.GetData(0, ref pt)) return;
            if (!DA.GetData(1, ref on)) return;

            if (on)
            {
                // Each mouse move triggers another solve, so solves with On still true reuse the
                // existing callback rather than stacking new ones.
                if (_watcher == null)
                {
                    _watcher = new MouseWatcher(this);
                    _watcher.Enabled = true;
                }
            }
            else
            {
                StopWatcher();
            }

            // Tracking is already started or stopped by this point, so with no active view the
            // outputs stay empty but the callback still follows On.
            RhinoView view = Rhino.RhinoDoc.ActiveDoc?.Views?.ActiveView;
            if (view == null) return;

            Point3d camPos = view.ActiveViewport.CameraLocation;
            // The normal runs from the point to the camera; if the two coincide the vector is zero
            // and Unitize cannot scale it.
            Vector3d normal = camPos - pt;
            normal.Unitize();

            DA.SetData(0, new Plane(pt, normal));
            DA.SetData(1, camPos);
        }

        private void StopWatcher()
        {
            if (_watcher != null)
            {
                _watcher.Enabled = false;
                _watcher = null;
            }
        }

        public override void RemovedFromDocument(GH_Document document)
        {
            // Disabling the callback here stops mouse moves from scheduling solutions for a
            // component that is no longer in the document.
            StopWatcher();
            base.RemovedFromDocument(document);
        }

        protected override System.Drawing.Bitmap Icon => Parakeet.Properties.Resources.Z_FaceMe;
        public override Guid ComponentGuid => new Guid("699e61c3-2bce-47f6-a06d-e90893a49db5");

        private class MouseWatcher : MouseCallback
        {
            private readonly GH_Component _owner;
            public MouseWatcher(GH_Component owner) => _owner = owner;

            protected override void OnMouseMove(MouseCallbackEventArgs e)
            {
                // OnPingDocument can return null, and then the mouse move is ignored.
                var doc = _owner.OnPingDocument();
                // The solution runs 1 ms later, and the callback only expires this component
                // without recomputing, leaving the recompute to that scheduled solution.
                doc?.ScheduleSolution(1, d => _owner.ExpireSolution(false));
            }
        }
    }
}
