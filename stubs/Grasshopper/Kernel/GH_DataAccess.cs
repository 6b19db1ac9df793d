// Stand-in for Grasshopper's solve-time data access (Grasshopper.Kernel.IGH_DataAccess): the host
// can't be had here. One SolveInstance call per iteration: branches are matched by index
// (longest list: a shorter input repeats its last branch), items within a branch likewise; list
// inputs get the whole branch, tree inputs the whole tree. Outputs go to the path of the input
// with the most branches ({0} with none); list outputs of a branch solved several times get the
// iteration index appended to that path.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

namespace Grasshopper.Kernel
{
    public interface IGH_DataAccess
    {
        bool GetData<T>(int index, ref T destination);
        bool GetData<T>(string name, ref T destination);
        bool GetDataList<T>(int index, List<T> list);
        bool GetDataTree<T>(int index, out GH_Structure<T> tree) where T : IGH_Goo;
        bool SetData(int index, object data);
        bool SetDataList(int index, IEnumerable data);
        bool SetDataList(string name, IEnumerable data);
        bool SetDataTree(int index, IGH_DataTree tree);
    }

    internal class GH_DataAccess : IGH_DataAccess
    {
        private readonly GH_Component m_owner;
        private readonly List<IGH_Param> m_in, m_out;
        private int m_branch, m_item;
        private GH_Path m_itemPath, m_listPath;
        private readonly Dictionary<int, int> m_slots = new Dictionary<int, int>();

        public GH_DataAccess(GH_Component owner)
        {
            m_owner = owner; m_in = owner.Params.Input; m_out = owner.Params.Output;
        }

        public void Run(Action<IGH_DataAccess> solve)
        {
            int branches = 1, master = -1;
            for (int i = 0; i < m_in.Count; i++)
            {
                if (m_in[i].Access == GH_ParamAccess.tree) continue;
                int pc = m_in[i].VolatileData.PathCount;
                if (pc > 0 && (master < 0 || pc > m_in[master].VolatileData.PathCount)) master = i;
                branches = Math.Max(branches, pc);
            }
            for (m_branch = 0; m_branch < branches; m_branch++)
            {
                int items = 1;
                for (int i = 0; i < m_in.Count; i++)
                    if (m_in[i].Access == GH_ParamAccess.item) items = Math.Max(items, Branch(i)?.Count ?? 0);
                m_itemPath = master < 0 ? new GH_Path(0) : PathOf(master);
                for (m_item = 0; m_item < items; m_item++)
                {
                    m_listPath = items > 1 ? m_itemPath.AppendElement(m_item) : m_itemPath;
                    m_slots.Clear();
                    solve(this);
                }
            }
        }

        private GH_Path PathOf(int input)
        {
            var d = m_in[input].VolatileData;
            return d.PathCount == 0 ? null : d.Paths[Math.Min(m_branch, d.PathCount - 1)];
        }

        private IList Branch(int input)
        {
            var path = PathOf(input);
            return path == null ? null : m_in[input].VolatileData.get_Branch(path);
        }

        private bool Convert<T>(object item, out T result)
        {
            result = default(T);
            if (item == null) return false;
            if (item is T t) { result = t; return true; }
            if (item is IGH_Goo goo && goo.CastTo(ref result)) return true;
            if (GH_GooCast.To(item, typeof(T), out object r)) { result = (T)r; return true; }
            m_owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error,
                $"Data conversion failed from {(item as IGH_Goo)?.TypeName ?? item.GetType().Name} to {typeof(T).Name}");
            return false;
        }

        private int IndexOf(List<IGH_Param> list, string name)
        {
            int i = list.FindIndex(p => p.Name == name);
            if (i < 0) throw new ArgumentException($"No parameter named {name}");
            return i;
        }

        public bool GetData<T>(int index, ref T destination)
        {
            var br = Branch(index);
            if (br == null || br.Count == 0) return false;
            object item = m_in[index].Access == GH_ParamAccess.item ? br[Math.Min(m_item, br.Count - 1)] : br[0];
            if (!Convert(item, out T value)) return false;
            destination = value;
            return true;
        }

        public bool GetData<T>(string name, ref T destination) => GetData(IndexOf(m_in, name), ref destination);

        public bool GetDataList<T>(int index, List<T> list)
        {
            var br = Branch(index);
            if (br == null) return false;
            list.Clear();
            foreach (var item in br)
                if (Convert(item, out T value)) list.Add(value);
            return true;
        }

        public bool GetDataTree<T>(int index, out GH_Structure<T> tree) where T : IGH_Goo
        {
            tree = new GH_Structure<T>();
            var data = m_in[index].VolatileData;
            foreach (var path in data.Paths)
            {
                var branch = tree.EnsurePath(path);
                foreach (var item in data.get_Branch(path))
                    if (Convert(item, out T value)) branch.Add(value);
            }
            return true;
        }

        // A second SetData in the same iteration replaces the first.
        public bool SetData(int index, object data)
        {
            var p = m_out[index];
            var path = p.Access == GH_ParamAccess.item ? m_itemPath : m_listPath;
            if (!m_slots.TryGetValue(index, out int slot))
            {
                var branch = p.VolatileData.get_Branch(path);
                slot = branch == null ? 0 : branch.Count;
                m_slots[index] = slot;
            }
            p.AddVolatileData(path, slot, data);
            return true;
        }

        public bool SetDataList(int index, IEnumerable data)
        {
            if (data == null) return false;
            var p = m_out[index];
            foreach (var item in data) p.AddVolatileData(m_listPath, -1, item);
            return true;
        }

        public bool SetDataList(string name, IEnumerable data) => SetDataList(IndexOf(m_out, name), data);

        public bool SetDataTree(int index, IGH_DataTree tree)
        {
            if (tree == null) return false;
            foreach (var path in tree.Paths)
                foreach (var item in tree.get_Branch(path)) m_out[index].AddVolatileData(path, -1, item);
            return true;
        }
    }
}
