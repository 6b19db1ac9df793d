using System;
using System.Drawing;
using Grasshopper.Kernel;
using Parakeet.Properties;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Creates an instance of a component
    /// </summary>
    public class RemoveHoles : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the RemoveHolesComponent class.
        /// </summary>
        public RemoveHoles()
            : base("Brep Remove Holes", "BrepRemoveHoles",
                "Removes Holes of a B-rep (Works with both Trimmed and Untrimmed Nurbs Surface(s))",
                "Parakeet", "Surface")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        /// <param name="pManager">The Parameter list to add the parameters to.</param>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddBrepParameter("Brep", "B", "Brep (or Surface(s) to Fill it's Holes)", GH_ParamAccess.item);
            // The default of 0.01 applies when nothing is connected to T.
            pManager.AddNumberParameter("Tolerance", "T", "Tolerance", GH_ParamAccess.item, 0.01);
        }


        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        /// <param name="pManager">The Parameter list to add the parameters to.</param>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddBrepParameter("Brep", "B", "Filled Brep", GH_ParamAccess.item);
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

            // These starting values are replaced by GetData below.
            Brep inputbrep = new Brep();
            Brep outputbrep = new Brep();
            double Tolerance = 0.01;

            // If either input is missing, the component returns and sets no output.
            if (!DA.GetData(0 , ref inputbrep)) { return ; }
            if (!DA.GetData(1,ref Tolerance)) { return; }
            // The tolerance goes to RhinoCommon unchanged. Whatever RemoveHoles returns is sent to
            // the output with no check on it.
            outputbrep =inputbrep.RemoveHoles(Tolerance);
            DA.SetData(0, outputbrep);

        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources.fillholes;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("ae605e78-473f-4245-a76e-7815d990bd81"); }
        }

      
    }



}
