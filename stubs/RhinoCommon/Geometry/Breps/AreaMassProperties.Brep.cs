// Stand-in for the CAD host's area mass properties of breps; the host can't be had here.
// Summed over the faces' tessellation (exact for plane regions bounded by polylines).
using System.Linq;

namespace Rhino.Geometry
{
    public partial class AreaMassProperties
    {
        public static AreaMassProperties Compute(Brep brep)
        {
            if (brep == null || brep.F.Count == 0) return null;
            double a = 0; var m = Vector3d.Zero;
            foreach (var f in brep.F) { a += Brep.FaceArea(f, out var fm); m += fm; }
            return a > 0 ? new AreaMassProperties(a, Point3d.Origin + m / a) : null;
        }
    }
}
