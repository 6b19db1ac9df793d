using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using System.Collections.Generic;

namespace Parakeet
{
    /// <summary>
    /// Grasshopper component that sweeps a straight profile around a circle while twisting it, then
    /// fits a NURBS surface through the profile end points.
    /// </summary>
    public class Modius_ : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public Modius_()
          : base("Mobius Surface", "Mobius", "Creates a Mobius surface with variable parameters", "Parakeet", "Primitive")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Base Plane", "P", "Base Plane", GH_ParamAccess.item, Plane.WorldXY);
            pManager.AddNumberParameter("Radius", "R", "Radius", GH_ParamAccess.item, 1);
            pManager.AddNumberParameter("InnerRotation", "Ir", "Inner Rotation in Radians|Note: Odd factors of Pi are recommended", GH_ParamAccess.item, Math.PI);
            pManager.AddNumberParameter("OuterRotation", "Or", "Outer Rotation in Radians|Note: Odd factors of Pi are recommended", GH_ParamAccess.item, 2 * Math.PI);
            pManager.AddNumberParameter("Length", "L", "Length of profile line", GH_ParamAccess.item, 1);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Mobius Surface", "S", "Mobius Surface", GH_ParamAccess.item);
            pManager.AddPlaneParameter("Mobius Planes", "P", "Mobius Planes", GH_ParamAccess.list);
            pManager.HideParameter(1);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time t = new Time();

            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
                return;
            }

            Plane basep = new Plane();
            double MobiusAngle = 2 * System.Math.PI;
            double InnerRotation = System.Math.PI;
            double Radius = 1;
            double Length = 0;

            if (!DA.GetData(0, ref basep)) return;

            if (!DA.GetData(1, ref Radius)) return;

            if (!DA.GetData(2, ref InnerRotation)) return;

            if (!DA.GetData(3, ref MobiusAngle)) return;

            if (!DA.GetData(4, ref Length)) return;

            // A zero or negative value gives no outputs at all; the 0.001 floor on the angles
            // keeps the step size above zero, so the sweep loop always ends.
            if (Radius > 0 && InnerRotation > 0.001 && MobiusAngle > 0.001 && Length > 0)
            {
                List<Point3d> Points = new List<Point3d>();
                List<Plane> Planes = new List<Plane>();

                double Ratation = 0.0;

                // The step is one 199th of the sweep, and the limit carries half a step of slack
                // so the last sample at th equal to MobiusAngle is not lost to rounding; this
                // gives 200 samples, matching the 200 passed to CreateFromPoints.
                for(double th = 0; th <= MobiusAngle + MobiusAngle / 398.0; th += (MobiusAngle / 199.0))
                {
                    // The section plane sits on the circle with its X axis pointing outward and
                    // its Y axis along world Z, so its normal is the tangent of the circle.
                    Plane CrossSection = new Plane(new Point3d(Radius * Math.Cos(th), Radius * Math.Sin(th), 0), new Vector3d(Radius * Math.Cos(th), Radius * Math.Sin(th), 0), new Vector3d(0, 0, 1));
                    // The profile runs radially through the circle point, Length/2 outward and
                    // Length/2 inward; with R=1 and L=1 at th=0 it goes from (1.5,0,0) to
                    // (0.5,0,0).
                    Line ProfileLine = new Line(new Point3d(Radius * Math.Cos(th) + Length / 2 * Math.Cos(th), Radius * Math.Sin(th) + Length / 2 * Math.Sin(th), 0), new Point3d(Radius * Math.Cos(th) - Length / 2 * Math.Cos(th), Radius * Math.Sin(th) - Length / 2 * Math.Sin(th), 0));
                    // The twist grows by InnerRotation/199 before each rotation, so even the first
                    // section is turned once and the last has turned 200/199 of InnerRotation.
                    Ratation += (InnerRotation / 199);

                    ProfileLine.Transform(Transform.Rotation(Ratation, CrossSection.Normal, new Point3d(Radius * Math.Cos(th), Radius * Math.Sin(th), 0)));
                    CrossSection.Transform(Transform.Rotation(Ratation, CrossSection.Normal, new Point3d(Radius * Math.Cos(th), Radius * Math.Sin(th), 0)));

                    Planes.Add(CrossSection);
                    // Points are added in pairs, start then end, so they form a 200 by 2 grid for
                    // the surface fit.
                    Points.Add(ProfileLine.From);
                    Points.Add(ProfileLine.To);
                }

                // Degree 3 across the 2-point direction is more than the point count supports, and
                // NurbsSurface.CreateFromPoints lowers it to fit.
                NurbsSurface Modius = NurbsSurface.CreateFromPoints(Points, 200, 2, 3, 3);
                // The surface is built around world XY at the origin and then mapped onto the
                // chosen base plane; the section planes are not mapped and stay in world
                // coordinates.
                Modius.Transform(Transform.PlaneToPlane(new Plane(new Point3d(0, 0, 0), new Vector3d(0, 0, 1)), basep));

                DA.SetData(0, Modius);
                DA.SetDataList(1, Planes);

            }
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources._00_mobius;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("fed74a96-3146-4b61-8555-ca0498e026db"); }
        }
    }
}
