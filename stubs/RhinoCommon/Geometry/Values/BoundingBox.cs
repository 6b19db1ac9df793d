// Stand-in for the CAD host's BoundingBox and Box value types (the host can't be had here). Exact geometry.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
    public struct BoundingBox
    {
        public Point3d Min, Max;
        public BoundingBox(Point3d min, Point3d max) { Min = min; Max = max; }
        public BoundingBox(double minX, double minY, double minZ, double maxX, double maxY, double maxZ)
        { Min = new Point3d(minX, minY, minZ); Max = new Point3d(maxX, maxY, maxZ); }
        public BoundingBox(IEnumerable<Point3d> points)
        {
            this = Empty;
            foreach (var p in points) Union(p);
        }
        public BoundingBox(IEnumerable<Point3d> points, Transform xform)
        {
            this = Empty;
            foreach (var p in points) Union(xform * p);
        }
        public static BoundingBox Empty => new BoundingBox(new Point3d(1, 0, 0), new Point3d(-1, 0, 0));
        public static BoundingBox Unset => new BoundingBox(Point3d.Unset, Point3d.Unset);
        public bool IsValid => Min.IsValid && Max.IsValid && Min.X <= Max.X && Min.Y <= Max.Y && Min.Z <= Max.Z;
        public Point3d Center => new Point3d(0.5 * (Min.X + Max.X), 0.5 * (Min.Y + Max.Y), 0.5 * (Min.Z + Max.Z));
        public Vector3d Diagonal => Max - Min;
        public double Area { get { var d = Diagonal; return 2 * (d.X * d.Y + d.Y * d.Z + d.Z * d.X); } }
        public double Volume { get { var d = Diagonal; return d.X * d.Y * d.Z; } }
        public Point3d Corner(bool minX, bool minY, bool minZ) => new Point3d(minX ? Min.X : Max.X, minY ? Min.Y : Max.Y, minZ ? Min.Z : Max.Z);
        // bottom four counterclockwise, then top four
        public Point3d[] GetCorners() => new[]
        {
            new Point3d(Min.X, Min.Y, Min.Z), new Point3d(Max.X, Min.Y, Min.Z), new Point3d(Max.X, Max.Y, Min.Z), new Point3d(Min.X, Max.Y, Min.Z),
            new Point3d(Min.X, Min.Y, Max.Z), new Point3d(Max.X, Min.Y, Max.Z), new Point3d(Max.X, Max.Y, Max.Z), new Point3d(Min.X, Max.Y, Max.Z),
        };
        public Point3d PointAt(double tx, double ty, double tz) =>
            new Point3d((1 - tx) * Min.X + tx * Max.X, (1 - ty) * Min.Y + ty * Max.Y, (1 - tz) * Min.Z + tz * Max.Z);
        public Point3d ClosestPoint(Point3d p) =>
            new Point3d(RhinoMath.Clamp(p.X, Min.X, Max.X), RhinoMath.Clamp(p.Y, Min.Y, Max.Y), RhinoMath.Clamp(p.Z, Min.Z, Max.Z));
        public bool Contains(Point3d p) => Contains(p, false);
        public bool Contains(Point3d p, bool strict) => strict
            ? Min.X < p.X && p.X < Max.X && Min.Y < p.Y && p.Y < Max.Y && Min.Z < p.Z && p.Z < Max.Z
            : Min.X <= p.X && p.X <= Max.X && Min.Y <= p.Y && p.Y <= Max.Y && Min.Z <= p.Z && p.Z <= Max.Z;
        public bool Contains(BoundingBox b) => Contains(b.Min) && Contains(b.Max);
        public void Union(Point3d p)
        {
            if (!IsValid) { Min = Max = p; return; }
            Min = new Point3d(Math.Min(Min.X, p.X), Math.Min(Min.Y, p.Y), Math.Min(Min.Z, p.Z));
            Max = new Point3d(Math.Max(Max.X, p.X), Math.Max(Max.Y, p.Y), Math.Max(Max.Z, p.Z));
        }
        public void Union(BoundingBox b)
        {
            if (!b.IsValid) return;
            if (!IsValid) { this = b; return; }
            Union(b.Min); Union(b.Max);
        }
        public static BoundingBox Union(BoundingBox a, BoundingBox b) { a.Union(b); return a; }
        public static BoundingBox Intersection(BoundingBox a, BoundingBox b)
        {
            var r = new BoundingBox(Math.Max(a.Min.X, b.Min.X), Math.Max(a.Min.Y, b.Min.Y), Math.Max(a.Min.Z, b.Min.Z),
                Math.Min(a.Max.X, b.Max.X), Math.Min(a.Max.Y, b.Max.Y), Math.Min(a.Max.Z, b.Max.Z));
            return r.IsValid ? r : Empty;
        }
        public bool Transform(Transform xf)
        {
            if (!IsValid) return false;
            this = new BoundingBox(GetCorners(), xf);
            return true;
        }
        public override string ToString() => Min + " - " + Max;
    }

    public struct Box
    {
        public Plane Plane;
        public Interval X, Y, Z;
        public Box(Plane basePlane, Interval xSize, Interval ySize, Interval zSize) { Plane = basePlane; X = xSize; Y = ySize; Z = zSize; }
        public Box(BoundingBox bbox)
        {
            Plane = Plane.WorldXY;
            X = new Interval(bbox.Min.X, bbox.Max.X); Y = new Interval(bbox.Min.Y, bbox.Max.Y); Z = new Interval(bbox.Min.Z, bbox.Max.Z);
        }
        public Box(Plane basePlane, BoundingBox bbox)
        {
            Plane = basePlane;
            X = new Interval(bbox.Min.X, bbox.Max.X); Y = new Interval(bbox.Min.Y, bbox.Max.Y); Z = new Interval(bbox.Min.Z, bbox.Max.Z);
        }
        // box aligned with the plane, holding the points
        public Box(Plane basePlane, IEnumerable<Point3d> points)
        {
            Plane = basePlane;
            var bb = BoundingBox.Empty;
            foreach (var p in points) { basePlane.RemapToPlaneSpace(p, out Point3d q); bb.Union(q); }
            X = new Interval(bb.Min.X, bb.Max.X); Y = new Interval(bb.Min.Y, bb.Max.Y); Z = new Interval(bb.Min.Z, bb.Max.Z);
        }
        public static Box Empty => new Box(Plane.WorldXY, Interval.Unset, Interval.Unset, Interval.Unset);
        public bool IsValid => Plane.IsValid && X.IsValid && Y.IsValid && Z.IsValid;
        public Point3d Center => Plane.PointAt(X.Mid, Y.Mid, Z.Mid);
        public double Volume => Math.Abs(X.Length * Y.Length * Z.Length);
        public double Area => 2 * Math.Abs(X.Length * Y.Length) + 2 * Math.Abs(Y.Length * Z.Length) + 2 * Math.Abs(Z.Length * X.Length);
        public BoundingBox BoundingBox => new BoundingBox(GetCorners());
        public Point3d PointAt(double x, double y, double z) => Plane.PointAt(X.ParameterAt(x), Y.ParameterAt(y), Z.ParameterAt(z));
        public Point3d[] GetCorners() => new[]
        {
            Plane.PointAt(X.T0, Y.T0, Z.T0), Plane.PointAt(X.T1, Y.T0, Z.T0), Plane.PointAt(X.T1, Y.T1, Z.T0), Plane.PointAt(X.T0, Y.T1, Z.T0),
            Plane.PointAt(X.T0, Y.T0, Z.T1), Plane.PointAt(X.T1, Y.T0, Z.T1), Plane.PointAt(X.T1, Y.T1, Z.T1), Plane.PointAt(X.T0, Y.T1, Z.T1),
        };
        public bool Contains(Point3d p)
        {
            Plane.RemapToPlaneSpace(p, out Point3d q);
            return X.IncludesParameter(q.X) && Y.IncludesParameter(q.Y) && Z.IncludesParameter(q.Z);
        }
        public Brep ToBrep() => Brep.CreateFromBox(this);
        public bool Transform(Transform xf)
        {
            var c = GetCorners();
            for (int i = 0; i < c.Length; i++) c[i] = xf * c[i];
            var x = c[1] - c[0]; var y = c[3] - c[0]; var z = c[4] - c[0];
            double lx = x.Length, ly = y.Length, lz = z.Length;
            if (lx == 0 || ly == 0 || lz == 0 || Math.Abs(x * y) > 1e-9 * lx * ly) return false;
            var pl = new Plane(c[0], x, y);
            double sz = (z * pl.ZAxis) >= 0 ? lz : -lz;
            Plane = pl; X = new Interval(0, lx); Y = new Interval(0, ly); Z = new Interval(0, sz);
            return true;
        }
    }
}
