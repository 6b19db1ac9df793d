// Stand-in for Rhino's spatial search tree (Rhino.Geometry.RTree): the CAD host can't be had here.
// Items are boxes with an id; on the first search after an insert, a bounding-volume tree is built
// by splitting at the median of the longest axis, and searches descend only into boxes that meet
// the query.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
    /// <summary>
    /// This stub has no Cancel property, so a search always reports every item in range, whereas
    /// Rhino's RTreeEventArgs lets the callback set Cancel to end the search early.
    /// </summary>
    public class RTreeEventArgs : EventArgs
    {
        internal RTreeEventArgs(int id) { Id = id; }
        public int Id { get; }
    }

    public class RTree
    {
        class Node
        {
            public double[] Min = new double[3], Max = new double[3];
            public int Id = -1;
            public Node Left, Right;
        }

        readonly List<Node> _items = new List<Node>();
        Node _root;

        public bool Insert(Point3d point, int elementId)
        {
            if (!point.IsValid) return false;
            var n = new Node { Id = elementId };
            n.Min[0] = n.Max[0] = point.X;
            n.Min[1] = n.Max[1] = point.Y;
            n.Min[2] = n.Max[2] = point.Z;
            _items.Add(n);
            _root = null;
            return true;
        }

        public bool Search(Sphere sphere, EventHandler<RTreeEventArgs> callback)
        {
            if (callback == null || _items.Count == 0) return false;
            if (_root == null) _root = Build(_items.ToList());
            double[] c = { sphere.Center.X, sphere.Center.Y, sphere.Center.Z };
            double r2 = sphere.Radius * sphere.Radius;
            var stack = new Stack<Node>();
            stack.Push(_root);
            while (stack.Count > 0)
            {
                var n = stack.Pop();
                double d2 = 0;
                for (int k = 0; k < 3; k++)
                {
                    double d = Math.Max(0, Math.Max(n.Min[k] - c[k], c[k] - n.Max[k]));
                    d2 += d * d;
                }
                if (d2 > r2) continue;
                if (n.Left == null) callback(this, new RTreeEventArgs(n.Id));
                else { stack.Push(n.Right); stack.Push(n.Left); }
            }
            return true;
        }

        static Node Build(List<Node> items)
        {
            if (items.Count == 1) return items[0];
            var n = new Node();
            for (int k = 0; k < 3; k++)
            {
                n.Min[k] = items.Min(i => i.Min[k]);
                n.Max[k] = items.Max(i => i.Max[k]);
            }
            int axis = 0;
            for (int k = 1; k < 3; k++)
                if (n.Max[k] - n.Min[k] > n.Max[axis] - n.Min[axis]) axis = k;
            items.Sort((a, b) => (a.Min[axis] + a.Max[axis]).CompareTo(b.Min[axis] + b.Max[axis]));
            int half = items.Count / 2;
            n.Left = Build(items.GetRange(0, half));
            n.Right = Build(items.GetRange(half, items.Count - half));
            return n;
        }
    }
}
