using System;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Parakeet.Properties;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Creates an instance of a component
    /// </summary>
    public class ReverseSurfaceDirection : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the ReverseSurfaceDirection class.
        /// </summary>
        public ReverseSurfaceDirection()
            : base("Reverse Surface", "ReverseSrf",
                "Reverses U and V direction (domain) of a surface",
                "Parakeet", "Surface")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        /// <param name="pManager">The Parameter list to add the parameters to.</param>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Surface", "S", "Surface", GH_ParamAccess.item);
            // Mode values below 0 act as 0 and values above 4 act as 4 (see the checks in
            // SolveInstance).
            pManager.AddIntegerParameter("Reverse Mode", "R", "0 = No changes in UV, 1 = Reverse first direction, 2 = reverse second direction, 3 = reverse both directions ,4 =Flip Surface", GH_ParamAccess.item);

        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        /// <param name="pManager">The Parameter list to add the parameters to.</param>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Surface", "S", "Reversed surface", GH_ParamAccess.item);
        }

        /// <summary>
        /// Called Each time the Component recalculates its outputs. This is the core of the component
        /// and the most important part of the computation of the computable instance in GH.
        /// </summary>
        /// <param name="DA">The Data Access instance in which we store Input and get buffered Output.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time timeclass = new Time();
            if (!timeclass.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timeclass.GetMessage());
                return;
            }
           
            // Slot 0 holds the input surface and slot 1 the result.
            Surface[] SR = new Surface[2];
            int Mode = 0;

            if (!DA.GetData(0,ref  SR[0])) { return; }
            if (!DA.GetData(1, ref Mode)) { return; }

            // The output is set only when a surface was received. With no surface, it stays empty.
            if (SR[0] != null)
            {
                // The mode checks are separate ifs rather than else-ifs. Their ranges don't
                // overlap, so exactly one branch runs for any integer.
                if (Mode <=0)
                {
                    SR[1] = SR[0];
                }
                if (Mode ==1)
                {

                     // Direction 0 is U, so this reverses U only.
                     SR[1] = SR[0].Reverse(0);

                }
                if (Mode ==2)
                {
                    SR[1] = SR[0].Reverse(1);
                }
                if (Mode==3)
                {
                    // Reversing U and then V turns both parameter directions around.
                    Surface c = SR[0].Reverse(0);
                    Surface b = c.Reverse(1);
                    SR[1] = b;

                }
                // Transpose swaps U and V, which flips the surface normal. Every value of 4 or
                // more takes this branch.
                if (Mode >=4)
                {
                    Surface s = SR[0].Transpose();
                    SR[1] = s;

                }

                DA.SetData(0, SR[1]);


            }
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources._00_reverssrf;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("9c42c0f8-ea4c-4479-befb-1b6804a74847"); }
        }


    }
}
