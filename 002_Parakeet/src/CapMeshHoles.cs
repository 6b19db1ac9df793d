/*
 * Fills the holes of each input mesh and outputs the meshes in input order.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Parakeet
{
    public class CapMeshHoles : GH_Component
    {

        public CapMeshHoles()
          : base("MeshCap", "MeshCap", "Caps all holes by covering Naked Edges", "Parakeet", "Mesh")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // List access brings the whole mesh list into a single solve, so all meshes go out as
            // one list.
            pManager.AddMeshParameter("Mesh", "M", "Mesh to Cap", GH_ParamAccess.list);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("Meshes", "M", "Capped Mesh", GH_ParamAccess.list);
        }


        /// <summary>
        /// A false result from the ArabesquePattern.Time check posts its message as a warning and
        /// stops before any output is set.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time timechecking = new ArabesquePattern.Time();
            if (timechecking.TimeChecking() == false)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timechecking.GetMessage());
                return;
            }
            List<Mesh> ListOfMesh = new List<Mesh>();
            List<Mesh> ListOfMesh1 = new List<Mesh>();
            List<Mesh> Capped_Mesh = new List<Mesh>();
            if (!DA.GetDataList(0, ListOfMesh)) { return; }
            // FillHoles is called on each mesh as received, with no duplicate made first. Its
            // boolean result is not checked, so every mesh is passed on whatever that call
            // returned.
            foreach (Mesh M in ListOfMesh)
            {
                M.FillHoles();
                ListOfMesh1.Add(M);
            }
            Capped_Mesh = ListOfMesh1;
            DA.SetDataList(0, Capped_Mesh);
        }


        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources._00_CapMesh;
            }
        }
        public override Guid ComponentGuid
        {
            get
            {
                return new Guid("3604fc01-b012-4045-a7cc-233c86850cae");
            }
        }
    }
}
