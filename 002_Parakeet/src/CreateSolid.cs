/*
 * Joins a list of surfaces and breps into closed solids. After the gating check, every input brep
 * is passed to Rhino's Brep.CreateSolid with a tolerance of 0.01, and all resulting breps are
 * written to the output.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class CreateSolid : GH_Component
    {

        public CreateSolid()
          : base("CreateSolid", "CreateSolid",
              "Creates a Solid (Closed Brep) Enclosed by Intersecting Surfaces and PolySurfaces",
              "Parakeet", "Surface")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {

            pManager.AddBrepParameter("Breps", "S", "Breps or Surfaces to Trim and Join", GH_ParamAccess.list);


        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddBrepParameter("Solid", "B", "Resaulted Closed Brep", GH_ParamAccess.item);

        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time AppTimer = new ArabesquePattern.Time();
            if (!AppTimer.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, AppTimer.GetMessage());
            }
            else
            {
                List<Brep> inputGeo = new List<Brep>();
                // If the list cannot be read, the solution ends with no output.
                if (!DA.GetDataList(0, inputGeo)) { return; }


                // The 0.01 tolerance is an absolute distance in model units, used when trimming
                // and joining the pieces.
                Brep[] Solid = Rhino.Geometry.Brep.CreateSolid(inputGeo, 0.01);

                // The output is declared with item access but receives the whole array, so each
                // resulting solid becomes its own item.
                DA.SetDataList(0, Solid);
            }
        }



        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.createsolid_A;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("9923582d-1059-4bd6-b704-bce5f88806c8"); }
        }
    }
}
