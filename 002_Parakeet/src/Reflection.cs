using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class Reflection : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Reflection class.
        /// </summary>
        public Reflection()
          : base("Reflection Point", "ReflectP", "Returnes Reflection of a [List of] Points from a Plane", "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Point", "P", "Point(s) to Reflect", GH_ParamAccess.item);
            pManager.AddPlaneParameter("Plane", "Pl", "Plane of Reflection", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
        }


        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Point", "P", "Rectlected Point(s)", GH_ParamAccess.item);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time t = new ArabesquePattern.Time();
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
            }
            else
            {
                // declaration for modifying as per need
                Plane p1 = new Plane();
                Point3d p2 = new Point3d();

                // input collection
                if (!DA.GetData(0, ref p2)) return;
                if (!DA.GetData(1, ref p1)) return;

                //calculation
                // The mirror plane is p1 itself.
                Transform t1 = Transform.Mirror(p1);
                // The transform is applied to p2 in place, and that value is what is output.
                p2.Transform(t1);

                // output
                DA.SetData(0, p2);
            }
        }


        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.reflection;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("10e6141d-f1ba-4b42-8785-844d802c65ff"); }
        }
    }
}
