// Stand-in for Grasshopper's parameters (Grasshopper.Kernel): the host can't be had here.
// A parameter holds volatile data (a tree of goo), collects it from its sources or, with no
// wires, from its persistent data, and casts whatever it receives into its own goo type.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

namespace Grasshopper.Kernel
{
    public interface IGH_Param : IGH_ActiveObject
    {
        string TypeName { get; }
        GH_ParamAccess Access { get; set; }
        bool Optional { get; set; }
        bool Hidden { get; set; }
        GH_ParamWireDisplay WireDisplay { get; set; }
        IList<IGH_Param> Sources { get; }
        IList<IGH_Param> Recipients { get; }
        int SourceCount { get; }
        void AddSource(IGH_Param source);
        void RemoveAllSources();
        IGH_Structure VolatileData { get; }
        int VolatileDataCount { get; }
        void AddVolatileData(GH_Path path, int index, object data);
        void CollectData();
    }

    public abstract class GH_Param<T> : GH_ActiveObject, IGH_Param, IGH_ParamOwned where T : class, IGH_Goo
    {
        protected GH_Structure<T> m_data = new GH_Structure<T>();
        private readonly List<IGH_Param> m_sources = new List<IGH_Param>();
        private readonly List<IGH_Param> m_recipients = new List<IGH_Param>();
        internal IGH_DocumentObject m_owner;

        protected GH_Param(string name, string nickname, string description, string category, string subCategory, GH_ParamAccess access)
            : base(name, nickname, description, category, subCategory) { Access = access; }

        public virtual string TypeName => typeof(T).Name.Substring(3);
        public GH_ParamAccess Access { get; set; }
        public bool Optional { get; set; }
        public bool Hidden { get; set; }
        public GH_ParamWireDisplay WireDisplay { get; set; }
        public IList<IGH_Param> Sources => m_sources;
        public IList<IGH_Param> Recipients => m_recipients;
        public int SourceCount => m_sources.Count;
        public IGH_Structure VolatileData => m_data;
        public int VolatileDataCount => m_data.DataCount;
        IGH_DocumentObject IGH_ParamOwned.Owner => m_owner ?? this;
        public override GH_Document OnPingDocument() => m_owner?.OnPingDocument() ?? m_document;

        // A component's param expires with its component.
        public override void ExpireSolution(bool recompute)
        {
            if (m_owner is GH_ActiveObject owner) owner.ExpireSolution(recompute);
            else base.ExpireSolution(recompute);
        }

        public override void CreateAttributes() => m_attributes = new GH_FloatingParamAttributes(this);

        public void AddSource(IGH_Param source)
        {
            if (m_sources.Contains(source)) return;
            m_sources.Add(source);
            source.Recipients.Add(this);
            ExpireSolution(false);
        }

        public void RemoveAllSources()
        {
            foreach (var s in m_sources) s.Recipients.Remove(this);
            m_sources.Clear();
            ExpireSolution(false);
        }

        public void AddVolatileData(GH_Path path, int index, object data)
        {
            var branch = m_data.EnsurePath(path);
            var goo = Cast(data);
            if (index < 0 || index >= branch.Count) branch.Add(goo); else branch[index] = goo;
        }

        // Data that cannot be cast gives an error and a null item, as the host does.
        protected T Cast(object data)
        {
            if (data == null) return null;
            if (data is T t) return t;
            if (GH_GooCast.To(data, typeof(T), out object r)) return (T)r;
            var goo = GH_GooCast.Wrap(data);
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Data conversion failed from {goo.TypeName} to {TypeName}");
            return null;
        }

        public override void ClearData() { base.ClearData(); m_data.Clear(); }

        public virtual void CollectData()
        {
            m_data.Clear();
            foreach (var src in m_sources)
                foreach (var path in src.VolatileData.Paths)
                {
                    var branch = m_data.EnsurePath(path);
                    foreach (IGH_Goo item in src.VolatileData.get_Branch(path)) branch.Add(Cast(item?.Duplicate()));
                }
        }

        internal override IEnumerable<IGH_Param> OutputParams() { yield return this; }

        // A floating param computes its sources first; a component's input is handled by its owner.
        public override void ComputeData()
        {
            if (!m_expired) return;
            m_expired = false;
            foreach (var src in m_sources) ((IGH_ParamOwned)src).Owner.ComputeIfExpired();
            CollectData();
        }
    }

    internal interface IGH_ParamOwned { IGH_DocumentObject Owner { get; } }

    internal static class GH_ActiveExtensions
    {
        public static void ComputeIfExpired(this IGH_DocumentObject obj)
        {
            if (obj is GH_ActiveObject a && a.m_expired) a.ComputeData();
        }
    }

    public abstract class GH_PersistentParam<T> : GH_Param<T> where T : class, IGH_Goo
    {
        private readonly GH_Structure<T> m_persistent = new GH_Structure<T>();

        protected GH_PersistentParam(string name, string nickname, string description, string category, string subCategory)
            : base(name, nickname, description, category, subCategory, GH_ParamAccess.item) { }

        public GH_Structure<T> PersistentData => m_persistent;

        public void SetPersistentData(params object[] values)
        {
            m_persistent.Clear();
            foreach (var v in values) m_persistent.Append(Cast(v), new GH_Path(0));
        }

        public override void CollectData()
        {
            base.CollectData();
            if (SourceCount > 0) return;
            foreach (var path in m_persistent.Paths)
                m_data.AppendRange(((List<T>)m_persistent.get_Branch(path)).Select(g => g?.Duplicate() as T), path);
        }
    }
}
