// Stand-in for the CAD host's RhinoMath helpers (the host can't be had here).
using System;
using System.Globalization;

namespace Rhino
{
    public static class RhinoMath
    {
        public const double UnsetValue = -1.23432101234321e+308;
        public const double ZeroTolerance = 2.3283064365386963e-10;
        public static double ToRadians(double degrees) => degrees * Math.PI / 180.0;
        public static bool IsValidDouble(double x) => x != UnsetValue && !double.IsNaN(x) && !double.IsInfinity(x);
        internal static string Fmt(double v) => v == 0 ? "0" : v.ToString(CultureInfo.InvariantCulture);
    }
}
