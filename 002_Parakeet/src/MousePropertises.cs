/*
 * While the trigger is true, reads the mouse cursor and button state and outputs the cursor as a
 * point on the active view's construction plane, plus one flag per button. Each run schedules
 * another solution, so the outputs keep updating until the trigger turns false. When the trigger
 * is false, it outputs the origin and all flags false.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Parakeet
{
    public class MousePropertises : GH_Component
    {
        public MousePropertises()
          : base("Mouse", "Mouse", "Retrieves cursor coordinates and status of mouse buttons", "Parakeet", "Util")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddBooleanParameter("Triger", "T", "Set 'True' to run", GH_ParamAccess.item, false);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Cursor Position", "P", "Cartesian coordinates of Mouse cursor as a Point", GH_ParamAccess.item);
            pManager.AddBooleanParameter("Left Mouse Button", "L", "True if Left mouse button is pressed", GH_ParamAccess.item);
            pManager.AddBooleanParameter("Middle Mouse Button ", "M", "True if Middle mouse button is pressed", GH_ParamAccess.item);
            pManager.AddBooleanParameter("Right Mouse Button", "R", "True if Right mouse button is pressed", GH_ParamAccess.item);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time t = new Time();
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
                return;
            }

            bool IsActive = true;
            bool IsRight = false;
            bool IsMiddle = false;
            bool IsLeft = false;
            Point3d Position = new Point3d();
            // Returns with no output when the trigger can't be read.
            if (!DA.GetData(0, ref IsActive)) return;

            if (IsActive)
            {
                
                System.Drawing.Point pointOnScreen = Cursor.Position; // From System.Windows.Forms
                // The screen pixel is converted to the active view's client coordinates, and
                // ClientToWorld turns that pixel into a world-space line through the scene.
                System.Drawing.Point pointOnView = RhinoDoc.ActiveDoc.Views.ActiveView.ScreenToClient(pointOnScreen);
                Line line = RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ClientToWorld(pointOnView);
                Plane ContructionPlane = RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ConstructionPlane();
              
                double t2;
                // Intersecting that line with the construction plane gives parameter t2, and
                // PointAt(t2) places the cursor point on the plane.
                Intersection.LinePlane(line, ContructionPlane, out t2);
                
                Position = line.PointAt(t2);
                
                GH_Document doc = OnPingDocument();
                // Scheduling a solution 1 ms ahead that expires this component makes it solve
                // again, which keeps the readout live. Without it, the point would update only
                // when an input changes.
                if (doc != null) doc.ScheduleSolution(1, d => ExpireSolution(false));
                
                // MouseButtons is a flags value whose text joins several pressed buttons, as in
                // "Left, Right". Each flag is therefore true only when its button is the only one
                // pressed.
                if (Control.MouseButtons.ToString() == "Right")
                    IsRight = true;
                else
                    IsRight = false;

                if (Control.MouseButtons.ToString() == "Middle")
                    IsMiddle = true;
                else
                    IsMiddle = false;

                if (Control.MouseButtons.ToString() == "Left")
                    IsLeft = true;
                else
                    IsLeft = false;
            }
            else
            {
                Position = Point3d.Origin;
                IsRight = false;
                IsMiddle = false;
                IsLeft = false;
            }
            
            // Outputs 0 to 3 follow the registration order: point, left, middle, right.
            DA.SetData(0, Position);
            DA.SetData(1, IsLeft);
            DA.SetData(2, IsMiddle);
            DA.SetData(3, IsRight);
        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources._00_Mouse;

            }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("4501b5ad-929e-47fa-a40b-73e4592d5d4b"); }
        }
    }
}
