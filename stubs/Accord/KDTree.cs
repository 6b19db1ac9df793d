// Stand-in for the few Accord.NET KD-tree members the plug-ins call (Accord.Collections): Accord.NET
// isn't served here. The "tree" keeps its points in a list and answers Nearest by an exact linear
// scan (Euclidean distance), nearest first; results are the same as a real KD-tree's.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Accord.Collections
{
    public class KDTreeNode<T>
    {
        public double[] Position { get; set; }
        public T Value { get; set; }
    }

    public struct NodeDistance<TNode>
    {
        public NodeDistance(TNode node, double distance) { Node = node; Distance = distance; }
        public TNode Node { get; }
        internal double Distance { get; }
    }

    public class KDTreeNodeCollection<TNode> : IEnumerable<NodeDistance<TNode>>
    {
        readonly List<NodeDistance<TNode>> items;
        internal KDTreeNodeCollection(List<NodeDistance<TNode>> list) { items = list; }
        public int Count => items.Count;
        public NodeDistance<TNode> this[int index] => items[index];
        public IEnumerator<NodeDistance<TNode>> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class KDTree<T>
    {
        readonly List<KDTreeNode<T>> nodes = new List<KDTreeNode<T>>();
        public KDTree(int dimensions) { Dimensions = dimensions; }
        internal int Dimensions { get; }

        public KDTreeNode<T> Add(double[] position, T value)
        {
            if (position == null || position.Length != Dimensions) throw new ArgumentException("position must have " + Dimensions + " dimensions");
            var n = new KDTreeNode<T> { Position = position, Value = value };
            nodes.Add(n);
            return n;
        }

        public KDTreeNodeCollection<KDTreeNode<T>> Nearest(double[] position, int neighbors)
        {
            var list = nodes.Select(n => new NodeDistance<KDTreeNode<T>>(n, Distance(n.Position, position)))
                .OrderBy(d => d.Distance).Take(Math.Max(0, neighbors)).ToList();
            return new KDTreeNodeCollection<KDTreeNode<T>>(list);
        }

        static double Distance(double[] a, double[] b)
        {
            double s = 0;
            for (int i = 0; i < a.Length; i++) s += (a[i] - b[i]) * (a[i] - b[i]);
            return Math.Sqrt(s);
        }
    }

    public static class KDTree
    {
        public static KDTree<T> FromData<T>(double[][] points, T[] values, bool inPlace)
        {
            var tree = new KDTree<T>(points.Length > 0 ? points[0].Length : 0);
            for (int i = 0; i < points.Length; i++) tree.Add(inPlace ? points[i] : (double[])points[i].Clone(), values[i]);
            return tree;
        }
    }
}

// The plug-ins import these namespaces without using a member from them; an internal type is
// enough for the namespaces to exist.
namespace Accord.MachineLearning.Structures
{
    internal static class NamespaceAnchor { }
}
