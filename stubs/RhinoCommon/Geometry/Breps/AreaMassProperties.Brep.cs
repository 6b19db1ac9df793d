// Stand-in for the CAD host's area (and volume) mass properties of breps and surfaces; the host can't be had
// here. Both are summed over the faces' tessellation (exact for plane regions bounded by polylines).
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

        public static AreaMassProperties Compute(Surface surface) => Compute(Brep.CreateFromSurface(surface));
    }

    public class VolumeMassProperties
    {
        VolumeMassProperties(double volume, Point3d centroid) { Volume = volume; Centroid = centroid; }
        public double Volume { get; }
        public Point3d Centroid { get; }

        public static VolumeMassProperties Compute(Brep brep)
        {
            if (brep == null || !brep.IsSolid) return null;
            double v = brep.SignedVolume(out var m);
            return v != 0 ? new VolumeMassProperties(System.Math.Abs(v), Point3d.Origin + m / v) : null;
        }
    }
}
