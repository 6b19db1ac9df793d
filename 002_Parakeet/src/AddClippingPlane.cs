/*
 * Removes every clipping plane object from the active Rhino document, then, when Show/Hide is
 * true, adds one new clipping plane from the input plane and outputs the id held in the field. The
 * plane is flipped first when Flip is true. If Time.TimeChecking fails, the component only raises
 * a warning with its message and leaves the document untouched.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using System;

namespace Parakeet
{
    public class AddClippingPlane : GH_Component
    {
        /// <summary>
        /// This field keeps its value across solves, so when Show/Hide is false the id from an
        /// earlier solve is output again, even though that plane was just deleted.
        /// </summary>
        private Guid id;
        public AddClippingPlane()
          : base("Add Clipping Plane", "Clip Plane", "Generates a clipping plane in Rhino", "Parakeet", "Util")
        {
        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources.clippingplane24;
        public override Guid ComponentGuid => new Guid("0E41EF5C-2811-49AC-8D99-B83047768AEC");

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Clipping plane", GH_ParamAccess.item, new Plane());
            pManager.AddBooleanParameter("Flip", "FP", "Flip the clipping plane", GH_ParamAccess.item, false);
            pManager.AddBooleanParameter("Show/Hide", "SH", "show or hide the clipping plane", GH_ParamAccess.item, true);
        }


        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddTextParameter("id", "id", "The clipping plane ID", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time TM = new Time();
            if (!TM.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TM.GetMessage());
            }
            else
            {
                Plane plane = new Plane();
                bool fp = false;
                bool sh = true;

                if (!DA.GetData(0, ref plane)) return;
                if (!DA.GetData(1, ref fp)) return;
                if (!DA.GetData(2, ref sh)) return;
                bool f = false;
                // The delete runs before the add, so each solve leaves at most one clipping plane.
                // It also removes clipping planes that this component never created.
                foreach (Rhino.DocObjects.RhinoObject o in RhinoDoc.ActiveDoc.Objects)
                {
                    if (o is Rhino.DocObjects.ClippingPlaneObject)
                        RhinoDoc.ActiveDoc.Objects.Delete(o.Id, true);
                }

                if (fp) plane.Flip();
                if (sh)
                {
                    // The plane gets a size of 10 by 10 and is tied only to the viewport that is
                    // active at solve time.
                    id=RhinoDoc.ActiveDoc.Objects.AddClippingPlane(plane, 10, 10, RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewportID);
                }

                DA.SetData(0, id);
            }
        }
    }
}
