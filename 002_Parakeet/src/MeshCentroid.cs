/*
 * Returns the area centroid of a mesh, optionally moved to the nearest point on that mesh.
 * SolveInstance reads the mesh and the flag and passes both to CentroidPoint, which computes area
 * mass properties and, when asked, calls ClosestPoint.
 */
using System;
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    /// <summary>
    /// Outputs the centroid of a mesh, optionally projected onto the mesh.
    /// </summary>
    public class MeshCentroid : GH_Component
    {
        public MeshCentroid()
          : base("Mesh Centroid", "MeshCentroid",
                "Returns the centroid of a mesh. Optionally projects it onto the mesh surface.",
                "Parakeet", "Mesh")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Input mesh", GH_ParamAccess.item);
            pManager.AddBooleanParameter("On Mesh", "OM", "If True, projects the centroid onto the nearest mesh point", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Centroid", "C", "Centroid of the mesh (or closest point on mesh if On Mesh is True)", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage());
                return;
            }

            Mesh mesh = null;
            bool onMesh = false;

            if (!DA.GetData(0, ref mesh)) return;
            if (!DA.GetData(1, ref onMesh)) return;

            DA.SetData(0, CentroidPoint(mesh, onMesh));
        }

        /// <summary>
        /// A null mesh, a mesh with no vertices and a failed mass-property computation all give
        /// Point3d.Unset rather than an error message.
        /// </summary>
        private Point3d CentroidPoint(Mesh mesh, bool onMesh)
        {
            if (mesh == null || mesh.Vertices.Count == 0) return Point3d.Unset;

            // The centroid is weighted by face area, not averaged over vertices, so regions with
            // many small faces do not pull it toward them.
            AreaMassProperties props = AreaMassProperties.Compute(mesh);
            if (props == null) return Point3d.Unset;

            Point3d centroid = props.Centroid;
            // For a ring-shaped or concave mesh the centroid can lie off the surface; ClosestPoint
            // moves it onto the nearest point of the mesh.
            return onMesh ? mesh.ClosestPoint(centroid) : centroid;
        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources.meshcentroid24;
        public override Guid ComponentGuid => new Guid("A7C9FD46-8BCD-4D0E-3F6A-4CBD7E5B8F92");
    }
}
