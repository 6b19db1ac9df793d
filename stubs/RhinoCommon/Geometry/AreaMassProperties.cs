// Stand-in for the CAD host's AreaMassProperties (the host can't be had here). This part holds the class;
// other partial files add Compute for breps and meshes through the internal constructor.
namespace Rhino.Geometry
{
    public partial class AreaMassProperties
    {
        internal AreaMassProperties(double area, Point3d centroid) { Area = area; Centroid = centroid; }
        public double Area { get; }
        public Point3d Centroid { get; }
    }
}
