// Stand-in for the CAD host's Circle, Arc, Sphere and Rectangle3d value types (the host can't be had here). Exact geometry.
using System;

namespace Rhino.Geometry
{
    public struct Circle
    {
        public Plane Plane;
        public double Radius;
        public Circle(Plane plane, double radius) { Plane = plane; Radius = radius; }
        public Circle(Point3d center, double radius) { Plane = Plane.WorldXY; Plane.Origin = center; Radius = radius; }
        public Circle(Point3d a, Point3d b, Point3d c)
        {
            // circumcircle; the plane's x axis points at a
            var u = b - a; var v = c - a;
            var n = Vector3d.CrossProduct(u, v);
            double n2 = n * n;
            if (n2 == 0) { Plane = Plane.Unset; Radius = RhinoMath.UnsetValue; return; }
            var center = a + (Vector3d.CrossProduct(n, u) * (v * v) + Vector3d.CrossProduct(v, n) * (u * u)) / (2 * n2);
            Radius = center.DistanceTo(a);
            Plane = new Plane(center, a - center, Vector3d.CrossProduct(n, a - center));
        }
        public Point3d Center => Plane.Origin;
        public bool IsValid => Plane.IsValid && Radius > 0 && RhinoMath.IsValidDouble(Radius);
        public Point3d PointAt(double t) => Plane.PointAt(Radius * Math.Cos(t), Radius * Math.Sin(t));
        public bool ClosestParameter(Point3d p, out double t)
        {
            Plane.ClosestParameter(p, out double u, out double v);
            t = (u == 0 && v == 0) ? 0 : Math.Atan2(v, u);
            if (t < 0) t += 2 * Math.PI;
            return true;
        }
        public NurbsCurve ToNurbsCurve() => NurbsCurve.CreateFromCircle(this);
    }

    public struct Arc
    {
        public Plane Plane;
        public double Radius;
        public Interval AngleDomain;
        public Arc(Circle circle, double angleRadians) { Plane = circle.Plane; Radius = circle.Radius; AngleDomain = new Interval(0, angleRadians); }
        public Arc(Point3d startPoint, Point3d pointOnInterior, Point3d endPoint)
        {
            var c = new Circle(startPoint, pointOnInterior, endPoint);
            Plane = c.Plane; Radius = c.Radius;
            c.ClosestParameter(endPoint, out double t);
            AngleDomain = new Interval(0, t);
            if (!c.IsValid) AngleDomain = Interval.Unset;
        }
        public bool IsValid => Plane.IsValid && Radius > 0 && AngleDomain.IsValid && AngleDomain.Length > 0;
        public double StartAngle => AngleDomain.T0;
        public double Angle => AngleDomain.Length;
        public Point3d PointAt(double t) => new Circle(Plane, Radius).PointAt(t);
        public void Reverse()
        {
            double t0 = AngleDomain.T0, t1 = AngleDomain.T1;
            Plane.YAxis = -Plane.YAxis; Plane.ZAxis = -Plane.ZAxis;
            AngleDomain = new Interval(-t1, -t0);
        }
    }

    public struct Sphere
    {
        public Plane EquatorialPlane;
        public double Radius;
        public Sphere(Point3d center, double radius) { EquatorialPlane = Plane.WorldXY; EquatorialPlane.Origin = center; Radius = radius; }
        public Point3d Center => EquatorialPlane.Origin;
        public Point3d ClosestPoint(Point3d p)
        {
            var d = p - Center;
            if (!d.Unitize()) d = EquatorialPlane.XAxis;
            return Center + d * Radius;
        }
    }

    public struct Rectangle3d
    {
        public Plane Plane;
        public Interval X, Y;
        public Rectangle3d(Plane plane, double width, double height) { Plane = plane; X = new Interval(0, width); Y = new Interval(0, height); }
        // corners counterclockwise from (X.T0, Y.T0)
        public Point3d Corner(int index) =>
            index == 0 ? Plane.PointAt(X.T0, Y.T0) : index == 1 ? Plane.PointAt(X.T1, Y.T0) : index == 2 ? Plane.PointAt(X.T1, Y.T1) : Plane.PointAt(X.T0, Y.T1);
        public Polyline ToPolyline() => new Polyline(new[] { Corner(0), Corner(1), Corner(2), Corner(3), Corner(0) });
        public NurbsCurve ToNurbsCurve() => ToPolyline().ToNurbsCurve();
    }
}
