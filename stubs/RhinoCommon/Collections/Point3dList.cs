// Stand-in for the CAD host's Rhino.Collections point list (the host can't be had here). Plain List<T> subclasses with the called helpers.
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.Collections
{
    public class RhinoList<T> : List<T>
    {
        public RhinoList() { }
        public RhinoList(IEnumerable<T> items) : base(items) { }
    }

    public class Point3dList : RhinoList<Point3d>
    {
        public Point3dList() { }
        public Point3dList(IEnumerable<Point3d> points) : base(points) { }
        public void Transform(Transform xf) { for (int i = 0; i < Count; i++) this[i] = xf * this[i]; }
    }
}
