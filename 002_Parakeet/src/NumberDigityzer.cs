using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper.Kernel;
using Rhino.Geometry;



namespace Parakeet
{
    /// <summary>
    /// Rounds each number to the nearest multiple of Scope. For example, 0.37 with scope 0.25
    /// becomes 0.25 × round(1.48) = 0.25.
    /// </summary>
    public class NumberDigityzer : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the NumberDigityzer class.
        /// </summary>
        public NumberDigityzer()
          : base("Custom Round", "Custom Round",
              "Rounds a Number by custom scope",
              "Parakeet", "Util")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddNumberParameter("Numbers", "N", "Numbers to be rounded", GH_ParamAccess.list);
            pManager.AddNumberParameter("Scope", "S", "Scope of Rounding ", GH_ParamAccess.item);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddNumberParameter("Rounded Numbers", "N", "Rounded Numbers", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            //Time checking
            var Ttime = new ArabesquePattern.Time();
            if (!Ttime.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Ttime.GetMessage());
                return;
            };

            var outNumbers = new List<double>();

            List<double> inNumbers = new List<double>();
            double scale = 0.1;

            if (!DA.GetDataList(0, inNumbers)) return;
            // Scope has no default, so the component does nothing until a scope is connected.
            if (!DA.GetData(1, ref scale)) return;

            foreach (double number in inNumbers)
            {
                double inter1 = number;
                double inter2 = scale;
                double inter3 = inter1 / inter2;
                // Math.Round uses banker's rounding, so exact halves go to the even multiple:
                // 0.125 with scope 0.25 gives 0.25 × round(0.5) = 0.
                double inter4 = System.Math.Round(inter3);
                // A scope of zero makes the division infinite or NaN, and the result becomes NaN
                // for every number.
                outNumbers.Add(scale * inter4);
            }

            DA.SetDataList(0, outNumbers);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_customRound;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("d5c1e1d0-1e68-4c0f-8993-e39f6f01cbf7"); }
        }
    }
}
