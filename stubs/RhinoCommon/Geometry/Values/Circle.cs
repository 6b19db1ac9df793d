// Stand-in for the CAD host's Circle, Arc, Sphere and Rectangle3d value types (the host can't be had here). Exact geometry.
using System;

namespace Rhino.Geometry
{
    public struct Circle
    {
        public Plane Plane;
        public double Radius;
        public Circle(double radius) { Plane = Plane.WorldXY; Radius = radius; }
        public Circle(Plane plane, double radius) { Plane = plane; Radius = radius; }
        public Circle(Point3d center, double radius) { Plane = Plane.WorldXY; Plane.Origin = center; Radius = radius; }
        public Circle(Plane plane, Point3d center, double radius) { Plane = plane; Plane.Origin = center; Radius = radius; }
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
        public Point3d Center { get => Plane.Origin; set => Plane.Origin = value; }
        public Vector3d Normal => Plane.ZAxis;
        public bool IsValid => Plane.IsValid && Radius > 0 && RhinoMath.IsValidDouble(Radius);
        public BoundingBox BoundingBox
        {
            get
            {
                var c = Center; var x = Plane.XAxis; var y = Plane.YAxis;
                var d = new Vector3d(Radius * Math.Sqrt(x.X * x.X + y.X * y.X), Radius * Math.Sqrt(x.Y * x.Y + y.Y * y.Y), Radius * Math.Sqrt(x.Z * x.Z + y.Z * y.Z));
                return new BoundingBox(c - d, c + d);
            }
        }
        public Point3d PointAt(double t) => Plane.PointAt(Radius * Math.Cos(t), Radius * Math.Sin(t));
        public Vector3d TangentAt(double t) { var v = -Math.Sin(t) * Plane.XAxis + Math.Cos(t) * Plane.YAxis; v.Unitize(); return v; }
        public bool ClosestParameter(Point3d p, out double t)
        {
            Plane.ClosestParameter(p, out double u, out double v);
            t = (u == 0 && v == 0) ? 0 : Math.Atan2(v, u);
            if (t < 0) t += 2 * Math.PI;
            return true;
        }
        public Point3d ClosestPoint(Point3d p) { ClosestParameter(p, out double t); return PointAt(t); }
        public NurbsCurve ToNurbsCurve() => NurbsCurve.CreateFromCircle(this);
        public bool Transform(Transform xf)
        {
            var c = xf * Center; var px = xf * PointAt(0); var py = xf * PointAt(Math.PI / 2);
            Plane = new Plane(c, px - c, py - c); Radius = c.DistanceTo(px);
            return true;
        }
        public bool Translate(Vector3d delta) => Plane.Translate(delta);
        public bool Rotate(double angle, Vector3d axis, Point3d center) => Plane.Rotate(angle, axis, center);
        public void Reverse() { Plane.YAxis = -Plane.YAxis; Plane.ZAxis = -Plane.ZAxis; }
        public static Circle Unset => new Circle(Plane.Unset, RhinoMath.UnsetValue);
    }

    public struct Arc
    {
        public Plane Plane;
        public double Radius;
        public Interval AngleDomain;
        public Arc(Plane plane, double radius, double angleRadians) { Plane = plane; Radius = radius; AngleDomain = new Interval(0, angleRadians); }
        public Arc(Plane plane, Point3d center, double radius, double angleRadians) : this(plane, radius, angleRadians) { Plane.Origin = center; }
        public Arc(Circle circle, double angleRadians) { Plane = circle.Plane; Radius = circle.Radius; AngleDomain = new Interval(0, angleRadians); }
        public Arc(Circle circle, Interval angleIntervalRadians) { Plane = circle.Plane; Radius = circle.Radius; AngleDomain = angleIntervalRadians; }
        public Arc(Point3d startPoint, Point3d pointOnInterior, Point3d endPoint)
        {
            var c = new Circle(startPoint, pointOnInterior, endPoint);
            Plane = c.Plane; Radius = c.Radius;
            c.ClosestParameter(endPoint, out double t);
            AngleDomain = new Interval(0, t);
            if (!c.IsValid) AngleDomain = Interval.Unset;
        }
        // arc leaving start along the tangent and ending at end
        public Arc(Point3d pointA, Vector3d tangentA, Point3d pointB)
        {
            var chord = pointB - pointA;
            var t = tangentA; t.Unitize();
            var n = Vector3d.CrossProduct(t, chord);
            var toCenter = Vector3d.CrossProduct(n, t); toCenter.Unitize();
            double d = toCenter * chord;
            if (n.IsZero || d == 0) { this = Unset; return; }
            double r = (chord * chord) / (2 * d);
            var center = pointA + toCenter * r;
            Plane = new Plane(center, pointA - center, t);
            Radius = Math.Abs(r);
            var c = new Circle(Plane, Radius);
            c.ClosestParameter(pointB, out double e);
            AngleDomain = new Interval(0, e);
        }
        public static Arc Unset => new Arc { Plane = Plane.Unset, Radius = RhinoMath.UnsetValue, AngleDomain = Interval.Unset };
        public bool IsValid => Plane.IsValid && Radius > 0 && AngleDomain.IsValid && AngleDomain.Length > 0;
        public Point3d Center { get => Plane.Origin; set => Plane.Origin = value; }
        public double StartAngle => AngleDomain.T0;
        public double Angle { get => AngleDomain.Length; set => AngleDomain = new Interval(AngleDomain.T0, AngleDomain.T0 + value); }
        public double Length => Math.Abs(Angle * Radius);
        public bool IsCircle => Math.Abs(Angle - 2 * Math.PI) <= RhinoMath.ZeroTolerance;
        public Point3d StartPoint => PointAt(AngleDomain.T0);
        public Point3d MidPoint => PointAt(AngleDomain.Mid);
        public Point3d EndPoint => PointAt(AngleDomain.T1);
        public Point3d PointAt(double t) => new Circle(Plane, Radius).PointAt(t);
        public Vector3d TangentAt(double t) => new Circle(Plane, Radius).TangentAt(t);
        public double ClosestParameter(Point3d p)
        {
            new Circle(Plane, Radius).ClosestParameter(p, out double t);
            while (t < AngleDomain.T0) t += 2 * Math.PI;
            while (t > AngleDomain.T0 + 2 * Math.PI) t -= 2 * Math.PI;
            if (t <= AngleDomain.T1) return t;
            // outside the arc: the nearer end
            return PointAt(AngleDomain.T0).DistanceTo(p) <= PointAt(AngleDomain.T1).DistanceTo(p) ? AngleDomain.T0 : AngleDomain.T1;
        }
        public Point3d ClosestPoint(Point3d p) => PointAt(ClosestParameter(p));
        public bool Transform(Transform xf)
        {
            var c = new Circle(Plane, Radius);
            var s = xf * StartPoint; var e = xf * EndPoint; var m = xf * MidPoint;
            if (!c.Transform(xf)) return false;
            var a = new Arc(s, m, e);
            if (!a.IsValid) return false;
            this = a;
            return true;
        }
        public void Reverse()
        {
            double t0 = AngleDomain.T0, t1 = AngleDomain.T1;
            Plane.YAxis = -Plane.YAxis; Plane.ZAxis = -Plane.ZAxis;
            AngleDomain = new Interval(-t1, -t0);
        }
        public BoundingBox BoundingBox
        {
            get
            {
                var bb = new BoundingBox(new[] { StartPoint, EndPoint });
                for (int k = -8; k <= 8; k++)
                {
                    // extreme angles of each coordinate
                    for (int i = 0; i < 3; i++)
                    {
                        double a = Math.Atan2(Plane.YAxis[i], Plane.XAxis[i]) + k * Math.PI;
                        if (a > AngleDomain.T0 && a < AngleDomain.T1) bb.Union(PointAt(a));
                    }
                }
                return bb;
            }
        }
    }

    public struct Sphere
    {
        public Plane EquatorialPlane;
        public double Radius;
        public Sphere(Point3d center, double radius) { EquatorialPlane = Plane.WorldXY; EquatorialPlane.Origin = center; Radius = radius; }
        public Sphere(Plane equatorialPlane, double radius) { EquatorialPlane = equatorialPlane; Radius = radius; }
        public Point3d Center { get => EquatorialPlane.Origin; set => EquatorialPlane.Origin = value; }
        public bool IsValid => EquatorialPlane.IsValid && Radius > 0;
        public BoundingBox BoundingBox => new BoundingBox(Center - new Vector3d(Radius, Radius, Radius), Center + new Vector3d(Radius, Radius, Radius));
        // longitude, latitude in radians
        public Point3d PointAt(double longitude, double latitude) =>
            EquatorialPlane.PointAt(Radius * Math.Cos(latitude) * Math.Cos(longitude), Radius * Math.Cos(latitude) * Math.Sin(longitude), Radius * Math.Sin(latitude));
        public Vector3d NormalAt(double longitude, double latitude) { var v = PointAt(longitude, latitude) - Center; v.Unitize(); return v; }
        public Point3d ClosestPoint(Point3d p)
        {
            var d = p - Center;
            if (!d.Unitize()) d = EquatorialPlane.XAxis;
            return Center + d * Radius;
        }
        public bool Transform(Transform xf)
        {
            var c = xf * Center; var px = xf * (Center + EquatorialPlane.XAxis * Radius); var py = xf * (Center + EquatorialPlane.YAxis * Radius);
            EquatorialPlane = new Plane(c, px - c, py - c); Radius = c.DistanceTo(px);
            return true;
        }
    }

    public struct Rectangle3d
    {
        public Plane Plane;
        public Interval X, Y;
        public Rectangle3d(Plane plane, double width, double height) { Plane = plane; X = new Interval(0, width); Y = new Interval(0, height); }
        public Rectangle3d(Plane plane, Interval width, Interval height) { Plane = plane; X = width; Y = height; }
        public Rectangle3d(Plane plane, Point3d cornerA, Point3d cornerB)
        {
            Plane = plane;
            plane.ClosestParameter(cornerA, out double a0, out double a1);
            plane.ClosestParameter(cornerB, out double b0, out double b1);
            X = new Interval(a0, b0); Y = new Interval(a1, b1);
        }
        public double Width => Math.Abs(X.Length);
        public double Height => Math.Abs(Y.Length);
        public double Area => Width * Height;
        public bool IsValid => Plane.IsValid && X.IsValid && Y.IsValid && X.Length != 0 && Y.Length != 0;
        public Point3d Center => Plane.PointAt(X.Mid, Y.Mid);
        // corners counterclockwise from (X.T0, Y.T0)
        public Point3d Corner(int index) =>
            index == 0 ? Plane.PointAt(X.T0, Y.T0) : index == 1 ? Plane.PointAt(X.T1, Y.T0) : index == 2 ? Plane.PointAt(X.T1, Y.T1) : Plane.PointAt(X.T0, Y.T1);
        public BoundingBox BoundingBox => new BoundingBox(new[] { Corner(0), Corner(1), Corner(2), Corner(3) });
        public Polyline ToPolyline() => new Polyline(new[] { Corner(0), Corner(1), Corner(2), Corner(3), Corner(0) });
        public NurbsCurve ToNurbsCurve() => ToPolyline().ToNurbsCurve();
        public Point3d PointAt(double x, double y) => Plane.PointAt(X.ParameterAt(x), Y.ParameterAt(y));
        public bool Transform(Transform xf)
        {
            var c0 = xf * Corner(0); var c1 = xf * Corner(1); var c3 = xf * Corner(3);
            var pl = new Plane(c0, c1 - c0, c3 - c0);
            Plane = pl; X = new Interval(0, c0.DistanceTo(c1)); Y = new Interval(0, c0.DistanceTo(c3));
            return true;
        }
    }
}
