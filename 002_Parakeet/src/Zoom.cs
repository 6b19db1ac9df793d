using Grasshopper.Kernel;
using Rhino.Geometry;
using System;

namespace Parakeet
{
    /// <summary>
    /// Component to control the viewport camera.
    /// </summary>
    public class Zoom : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Zoom class.
        /// </summary>
        public Zoom()
          : base("Zoom to", "Zoom",
                "Sets Camera to a certain Distance Targeting a Point",
                "Parakeet", "Util")
        { }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Target point", "P", "Target point for Camera", GH_ParamAccess.item, new Point3d(0.0,0.0,0.0));
            pManager.AddBooleanParameter("Reset", "R", "Set ‘True’ to run ", GH_ParamAccess.item, false);
            pManager.AddNumberParameter("Distance", "D", "Camera distance from Target point", GH_ParamAccess.item, 200);
        }

        /// <summary>
        /// Registers all the output parameters 
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {

        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage()); return; }

            var reset = false;
            var location = new Point3d(0.0,0.0,0.0);
            var distance = 200.0;

            // Retrieve input values from Grasshopper
            if (!DA.GetData(0, ref location)) return;
            if (!DA.GetData(1, ref reset)) return;
            if (!DA.GetData(2, ref distance)) return;

            // The camera moves only while Reset is True; a False input leaves the view unchanged.
            if (reset)
            {
                Plane plane;
                // Acts on whatever view is active in the active Rhino document when the solution
                // runs.
                Rhino.RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.GetCameraFrame(out plane);
                // The camera frame normal is used as the offset direction so the viewing direction
                // stays the same and only the position changes.
                Vector3d camDirection = plane.Normal;
                camDirection.Unitize();

                // Per SetCameraLocations(target, camera): the first point is the target and the
                // second is the camera, placed Distance along that direction from it, e.g.
                // Distance 200 gives a camera 200 units from the point.
                Rhino.RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.SetCameraLocations(
                    new Point3d(location.X, location.Y, location.Z),
                    camDirection*distance + new Point3d(location.X, location.Y, location.Z)
                );
            }
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.Z_zoom;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("cbaecdf9-d917-4f59-981a-3075687bc261"); }
        }
    }
}
