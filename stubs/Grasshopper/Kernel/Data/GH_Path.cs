// Stand-in for Grasshopper's data paths and trees (Grasshopper.Kernel.Data, Grasshopper.DataTree):
// the host can't be had here. Paths are kept sorted, as the host shows them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel.Types;

namespace Grasshopper.Kernel.Data
{
    public class GH_Path : IComparable<GH_Path>
    {
        private readonly int[] m_indices;

        public GH_Path(params int[] indices) { m_indices = indices == null || indices.Length == 0 ? new[] { 0 } : (int[])indices.Clone(); }
        public GH_Path(GH_Path other) : this(other.m_indices) { }

        public int Length => m_indices.Length;

        public GH_Path AppendElement(int index) => new GH_Path(m_indices.Concat(new[] { index }).ToArray());

        public int CompareTo(GH_Path other)
        {
            for (int i = 0; i < Math.Min(Length, other.Length); i++)
                if (m_indices[i] != other.m_indices[i]) return m_indices[i].CompareTo(other.m_indices[i]);
            return Length.CompareTo(other.Length);
        }

        public override bool Equals(object obj) => obj is GH_Path p && CompareTo(p) == 0;
        public override int GetHashCode() => m_indices.Aggregate(17, (h, i) => h * 31 + i);
        public override string ToString() => "{" + string.Join(";", m_indices) + "}";
    }

    public interface IGH_DataTree
    {
        IList<GH_Path> Paths { get; }
        IList get_Branch(GH_Path path);
    }

    public interface IGH_Structure : IGH_DataTree
    {
        int PathCount { get; }
        int DataCount { get; }
        IEnumerable<IGH_Goo> AllData(bool skipNulls);
    }

    // Branches kept in path order; shared by GH_Structure and DataTree.
    public abstract class GH_SortedTree<T>
    {
        protected readonly List<GH_Path> m_paths = new List<GH_Path>();
        protected readonly List<List<T>> m_branches = new List<List<T>>();

        public IList<GH_Path> Paths => m_paths.AsReadOnly();
        public int PathCount => m_paths.Count;
        public int BranchCount => m_paths.Count;
        public int DataCount => m_branches.Sum(b => b.Count);

        public List<T> EnsurePath(GH_Path path)
        {
            int i = m_paths.BinarySearch(path);
            if (i >= 0) return m_branches[i];
            i = ~i;
            m_paths.Insert(i, new GH_Path(path));
            m_branches.Insert(i, new List<T>());
            return m_branches[i];
        }

        public IList get_Branch(GH_Path path)
        {
            int i = m_paths.BinarySearch(path);
            return i >= 0 ? m_branches[i] : null;
        }

        public void Clear() { m_paths.Clear(); m_branches.Clear(); }
    }

    public class GH_Structure<T> : GH_SortedTree<T>, IGH_Structure where T : IGH_Goo
    {
        public IList<List<T>> Branches => m_branches.AsReadOnly();

        public void Append(T data, GH_Path path) => EnsurePath(path).Add(data);
        public void AppendRange(IEnumerable<T> data, GH_Path path) => EnsurePath(path).AddRange(data);

        public IEnumerable<IGH_Goo> AllData(bool skipNulls) =>
            m_branches.SelectMany(b => b).Cast<IGH_Goo>().Where(g => !skipNulls || g != null);
    }
}

namespace Grasshopper
{
    using Grasshopper.Kernel.Data;

    public class DataTree<T> : GH_SortedTree<T>, IGH_DataTree
    {
        public void Add(T data, GH_Path path) => EnsurePath(path).Add(data);
        public void AddRange(IEnumerable<T> data, GH_Path path) => EnsurePath(path).AddRange(data);
        public List<T> Branch(int index) => m_branches[index];
    }
}
