// Stand-in for Grasshopper's component base (Grasshopper.Kernel.GH_Component): the host can't be
// had here. Registration, data collection, the "failed to collect data" check and the iteration
// over branches and items with longest-list matching are done here as the host does them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace Grasshopper.Kernel
{
    public interface IGH_Component : IGH_ActiveObject
    {
        GH_ComponentParamServer Params { get; }
    }

    public class GH_ComponentParamServer
    {
        public List<IGH_Param> Input { get; } = new List<IGH_Param>();
        public List<IGH_Param> Output { get; } = new List<IGH_Param>();
    }

    public abstract class GH_Component : GH_ActiveObject, IGH_Component
    {
        protected GH_Component(string name, string nickname, string description, string category, string subCategory)
            : base(name, nickname, description, category, subCategory)
        {
            Params = new GH_ComponentParamServer();
            RegisterInputParams(new GH_InputParamManager(this, Params.Input));
            RegisterOutputParams(new GH_OutputParamManager(this, Params.Output));
            CreateAttributes();
        }

        public GH_ComponentParamServer Params { get; }
        public string Message { get; set; }

        protected abstract void RegisterInputParams(GH_InputParamManager pManager);
        protected abstract void RegisterOutputParams(GH_OutputParamManager pManager);
        protected abstract void SolveInstance(IGH_DataAccess DA);
        protected virtual void BeforeSolveInstance() { }
        protected virtual void AfterSolveInstance() { }
        protected virtual void AppendAdditionalComponentMenuItems(ToolStripDropDown menu) { }

        /// <summary>
        /// Only the component's own extra items go into the menu here and the call always succeeds;
        /// Grasshopper's GH_Component also adds its standard entries, such as the name field,
        /// Preview, Enabled, Bake and Help, around these items.
        /// </summary>
        public override bool AppendMenuItems(ToolStripDropDown menu)
        {
            AppendAdditionalComponentMenuItems(menu);
            return true;
        }

        public override void CreateAttributes() => m_attributes = new GH_ComponentAttributes(this);

        public override void ClearData()
        {
            base.ClearData();
            foreach (var p in Params.Output) p.ClearData();
        }

        internal override IEnumerable<IGH_Param> OutputParams() => Params.Output;

        public override void ComputeData()
        {
            if (!m_expired) return;
            m_expired = false;
            ClearData();
            BeforeSolveInstance();
            bool missing = false;
            foreach (var input in Params.Input)
            {
                foreach (var src in input.Sources) ((IGH_ParamOwned)src).Owner.ComputeIfExpired();
                input.ClearData();
                input.CollectData();
                CopyMessages(input);
                if (!input.Optional && input.VolatileDataCount == 0)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Input parameter {input.NickName} failed to collect data");
                    missing = true;
                }
            }
            if (!missing)
            {
                try { new GH_DataAccess(this).Run(SolveInstance); }
                catch (Exception e) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Solution exception:" + e.Message); }
            }
            foreach (var output in Params.Output) CopyMessages(output);
            AfterSolveInstance();
        }

        // Cast failures in a param show on its component, as the host shows them together.
        private void CopyMessages(IGH_Param p)
        {
            foreach (var level in new[] { GH_RuntimeMessageLevel.Error, GH_RuntimeMessageLevel.Warning })
                foreach (var text in p.RuntimeMessages(level)) AddRuntimeMessage(level, text);
        }

        public abstract class GH_ParamManager
        {
            private readonly GH_Component m_owner;
            private readonly List<IGH_Param> m_list;

            internal GH_ParamManager(GH_Component owner, List<IGH_Param> list) { m_owner = owner; m_list = list; }

            public IGH_Param this[int index] => m_list[index];
            public void HideParameter(int index) => m_list[index].Hidden = true;

            private int Add<G>(GH_PersistentParam<G> p, string name, string nickname, string description, GH_ParamAccess access, IEnumerable defaults = null)
                where G : class, IGH_Goo
            {
                p.Name = name; p.NickName = nickname; p.Description = description; p.Access = access;
                p.m_owner = m_owner;
                if (defaults != null) p.SetPersistentData(defaults.Cast<object>().ToArray());
                m_list.Add(p);
                return m_list.Count - 1;
            }

            public int AddBooleanParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Boolean(), n, nn, d, a);
            public int AddBooleanParameter(string n, string nn, string d, GH_ParamAccess a, bool def) => Add(new Param_Boolean(), n, nn, d, a, new[] { def });
            public int AddBrepParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Brep(), n, nn, d, a);
            public int AddColourParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Colour(), n, nn, d, a);
            public int AddColourParameter(string n, string nn, string d, GH_ParamAccess a, Color def) => Add(new Param_Colour(), n, nn, d, a, new[] { def });
            public int AddCurveParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Curve(), n, nn, d, a);
            public int AddGenericParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_GenericObject(), n, nn, d, a);
            public int AddIntegerParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Integer(), n, nn, d, a);
            public int AddIntegerParameter(string n, string nn, string d, GH_ParamAccess a, int def) => Add(new Param_Integer(), n, nn, d, a, new[] { def });
            public int AddIntegerParameter(string n, string nn, string d, GH_ParamAccess a, IEnumerable<int> def) => Add(new Param_Integer(), n, nn, d, a, def);
            public int AddIntervalParameter(string n, string nn, string d, GH_ParamAccess a, Interval def) => Add(new Param_Interval(), n, nn, d, a, new[] { def });
            public int AddLineParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Line(), n, nn, d, a);
            public int AddMeshParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Mesh(), n, nn, d, a);
            public int AddNumberParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Number(), n, nn, d, a);
            public int AddNumberParameter(string n, string nn, string d, GH_ParamAccess a, double def) => Add(new Param_Number(), n, nn, d, a, new[] { def });
            public int AddPlaneParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Plane(), n, nn, d, a);
            public int AddPlaneParameter(string n, string nn, string d, GH_ParamAccess a, Plane def) => Add(new Param_Plane(), n, nn, d, a, new[] { def });
            public int AddPointParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Point(), n, nn, d, a);
            public int AddPointParameter(string n, string nn, string d, GH_ParamAccess a, Point3d def) => Add(new Param_Point(), n, nn, d, a, new[] { def });
            public int AddPointParameter(string n, string nn, string d, GH_ParamAccess a, IEnumerable<Point3d> def) => Add(new Param_Point(), n, nn, d, a, def);
            public int AddSurfaceParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_Surface(), n, nn, d, a);
            public int AddTextParameter(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_String(), n, nn, d, a);
            public int AddTextParameter(string n, string nn, string d, GH_ParamAccess a, string def) => Add(new Param_String(), n, nn, d, a, new[] { def });
            public int AddTextParameter(string n, string nn, string d, GH_ParamAccess a, IEnumerable<string> def) => Add(new Param_String(), n, nn, d, a, def);
            public int Register_GenericParam(string n, string nn, string d) => Add(new Param_GenericObject(), n, nn, d, GH_ParamAccess.item);
            public int Register_GenericParam(string n, string nn, string d, GH_ParamAccess a) => Add(new Param_GenericObject(), n, nn, d, a);
        }

        public class GH_InputParamManager : GH_ParamManager
        {
            internal GH_InputParamManager(GH_Component owner, List<IGH_Param> list) : base(owner, list) { }
        }

        public class GH_OutputParamManager : GH_ParamManager
        {
            internal GH_OutputParamManager(GH_Component owner, List<IGH_Param> list) : base(owner, list) { }
        }
    }
}
