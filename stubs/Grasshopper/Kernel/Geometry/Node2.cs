// Stand-in for Grasshopper's planar node types (Grasshopper.Kernel.Geometry.Node2, Node2List):
// the host can't be had here. A node is an x,y pair; the list keeps them in order.
using System.Collections.Generic;

namespace Grasshopper.Kernel.Geometry
{
    public class Node2
    {
        public Node2(double x, double y) { X = x; Y = y; }
        internal double X { get; }
        internal double Y { get; }
    }

    public class Node2List
    {
        internal readonly List<Node2> Items = new List<Node2>();
        public bool Append(Node2 node) { if (node == null) return false; Items.Add(node); return true; }
    }
}
