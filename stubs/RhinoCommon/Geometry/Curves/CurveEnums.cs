// Stand-in for the CAD host's curve enums (the host can't be had here): only the names the plug-ins use.
namespace Rhino.Geometry
{
    public enum CurveEnd { Start = 1, End = 2, Both = 3 }
    public enum CurveExtensionStyle { Smooth = 2 }
    public enum CurveOffsetCornerStyle { None = 0, Sharp = 1, Round = 2 }
    public enum CurveOrientation { Undefined = 0, Clockwise = -1, CounterClockwise = 1 }
    public enum PointContainment { Unset, Inside, Outside, Coincident }
    public enum Continuity { G1_continuous = 4 }
    public enum SmoothingCoordinateSystem { CPlane = 1 }
}
