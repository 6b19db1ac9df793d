/*
 * Splits a mesh into pieces along its sharp edges. It reads one mesh and an integer angle in
 * degrees, unwelds a copy at edges sharper than that angle, and explodes the copy at those
 * unwelded edges. The pieces are output as a list.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Parakeet.Properties;

namespace Parakeet
{
    public class AngleSplitMesh : GH_Component
    {
        public AngleSplitMesh()
          : base("Angle Split Mesh", "AngSplitMesh",
              "Splits a mesh into separate pieces by unwelding edges that exceed a given angle threshold.",
              "Parakeet", "Mesh") { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Input mesh to split", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Angle", "A", "Angle threshold in degrees — edges sharper than this are split", GH_ParamAccess.item, 30);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("Meshes", "M", "Resulting mesh pieces", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When TimeChecking returns false, its message is shown as a warning and no output is
            // set.
            ArabesquePattern.Time Time = new ArabesquePattern.Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }

            Mesh inputMesh = null;
            int angleDeg = 30;

            if (!DA.GetData(0, ref inputMesh)) return;
            if (!DA.GetData(1, ref angleDeg)) return;

            // The duplicate is unwelded and exploded, so the mesh coming from upstream is left
            // unmodified.
            Mesh copy = inputMesh.DuplicateMesh();
            // Unweld takes radians, so 30 degrees becomes about 0.5236.
            double angleRad = Rhino.RhinoMath.ToRadians(angleDeg);

            // Passing false keeps the existing vertex normals.
            copy.Unweld(angleRad, false);
            Mesh[] pieces = copy.ExplodeAtUnweldedEdges();

            DA.SetDataList(0, pieces);
        }

        protected override System.Drawing.Bitmap Icon => Resources.anglesplitmesh24;

        public override Guid ComponentGuid => new Guid("C3E5B902-4D8E-4F6A-9B2C-0E7F3A1D4B58");
    }
}
