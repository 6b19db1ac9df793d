// Stand-in for the CAD host's geometry base classes (CommonObject, GeometryBase) and the point object
// (the host can't be had here). Subclasses override Transform, GetBoundingBox(bool) and Duplicate.
using System;

namespace Rhino.Runtime
{
    public abstract class CommonObject : IDisposable
    {
        /// <summary>
        /// Dispose does nothing in this stub, while in RhinoCommon it releases the native object
        /// behind the managed one.
        /// </summary>
        public void Dispose() { }
    }
}

namespace Rhino.Geometry
{
    public abstract class GeometryBase : Runtime.CommonObject
    {
        public virtual bool Transform(Transform xform) => false;
        public bool Translate(Vector3d translationVector) => Transform(Geometry.Transform.Translation(translationVector));
        public bool Rotate(double angleRadians, Vector3d rotationAxis, Point3d rotationCenter) =>
            Transform(Geometry.Transform.Rotation(angleRadians, rotationAxis, rotationCenter));
        public bool Scale(double scaleFactor) => Transform(Geometry.Transform.Scale(Point3d.Origin, scaleFactor));
        public virtual BoundingBox GetBoundingBox(bool accurate) => BoundingBox.Empty;
        public BoundingBox GetBoundingBox(Transform xform)
        {
            var g = Duplicate();
            return g.Transform(xform) ? g.GetBoundingBox(true) : BoundingBox.Empty;
        }
        // box in the plane's own coordinates
        public BoundingBox GetBoundingBox(Plane plane) => GetBoundingBox(Geometry.Transform.PlaneToPlane(plane, Plane.WorldXY));
        public virtual GeometryBase Duplicate() => (GeometryBase)MemberwiseClone();
    }

    public class Point : GeometryBase
    {
        public Point(Point3d location) { Location = location; }
        public Point3d Location { get; set; }

        public override bool Transform(Transform xform) { Location = xform * Location; return true; }
        public override BoundingBox GetBoundingBox(bool accurate) => new BoundingBox(Location, Location);
        public override GeometryBase Duplicate() => new Point(Location);
    }
}
