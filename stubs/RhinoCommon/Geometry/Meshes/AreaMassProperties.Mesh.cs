// Stand-in for RhinoCommon's AreaMassProperties.Compute(Mesh) (the CAD host can't be had here):
// exact area and area centroid of the mesh's triangles (quads split along A-C).
namespace Rhino.Geometry
{
    public partial class AreaMassProperties
    {
        public static AreaMassProperties Compute(Mesh mesh)
        {
            if (mesh == null || mesh.F.Count == 0) return null;
            double area = 0;
            var c = new Vector3d();
            for (int f = 0; f < mesh.F.Count; f++)
                foreach (var t in mesh.Triangles(f))
                {
                    double a = Vector3d.CrossProduct(t.b - t.a, t.c - t.a).Length / 2;
                    area += a;
                    c += a / 3 * ((Vector3d)t.a + (Vector3d)t.b + (Vector3d)t.c);
                }
            return area > 0 ? new AreaMassProperties(area, (Point3d)(c / area)) : null;
        }
    }
}
