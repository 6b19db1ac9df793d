using System;
using System.Drawing;
using Grasshopper.Kernel;
using Parakeet.Properties;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Creates an instance of a component
    /// </summary>
    public class ScientificNumbers : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the ScientificNumbers class.
        /// </summary>
        public ScientificNumbers()
            : base("Clean Number", "CleanNumber",
                "Converts scientific format (and other numercial formats) to plain numbers ",
                "Parakeet", "Util")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        /// <param name="pManager">The Parameter list to add the parameters to.</param>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddNumberParameter("Number", "N", "Number in scientific format", GH_ParamAccess.item);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        /// <param name="pManager">The Parameter list to add the parameters to.</param>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddTextParameter("Number", "N", "Number in general number format(Text)", GH_ParamAccess.item);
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

            // This default is replaced by GetData below.
            double Number = 0;
            if (!DA.GetData(0, ref Number)) { return; }
            // The custom format always gives fixed notation with exactly 18 decimals, never an
            // exponent. For example, 1.5E-05 becomes "0.000015000000000000" and 1E+20 becomes
            // "100000000000000000000.000000000000000000". The format has no group separators. The
            // decimal separator follows the current culture, so it may be a comma.
            string casualnumber = Number.ToString("0.000000000000000000");
            DA.SetData(0, casualnumber);






        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources.clearnumber;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("1e54f476-d28e-40fa-b095-a396e34c47bd"); }
        }
    }
}
