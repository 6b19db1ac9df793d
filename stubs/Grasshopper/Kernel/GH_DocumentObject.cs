// Stand-in for Grasshopper's document objects (Grasshopper.Kernel): the host can't be had here.
// Objects know their document, expire and recompute through it, keep runtime messages and build
// their context menu with Windows Forms.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using GH_IO.Serialization;

namespace Grasshopper.Kernel
{
    public interface IGH_DocumentObject
    {
        string Name { get; set; }
        string NickName { get; set; }
        Guid InstanceGuid { get; }
        Guid ComponentGuid { get; }
        IGH_Attributes Attributes { get; set; }
        void CreateAttributes();
        void ExpireSolution(bool recompute);
        GH_Document OnPingDocument();
        void AddedToDocument(GH_Document document);
        void RemovedFromDocument(GH_Document document);
    }

    public interface IGH_ActiveObject : IGH_DocumentObject
    {
        IList<string> RuntimeMessages(GH_RuntimeMessageLevel level);
        void ClearData();
    }

    public abstract class GH_DocumentObject : IGH_DocumentObject
    {
        protected IGH_Attributes m_attributes;
        internal GH_Document m_document;

        protected GH_DocumentObject(string name, string nickname, string description, string category, string subCategory)
        {
            Name = name; NickName = nickname; Description = description; Category = category; SubCategory = subCategory;
        }

        public string Name { get; set; }
        public string NickName { get; set; }
        public string Description { get; set; }
        public string Category { get; set; }
        public string SubCategory { get; set; }
        public Guid InstanceGuid { get; internal set; } = Guid.NewGuid();
        public abstract Guid ComponentGuid { get; }
        public virtual GH_Exposure Exposure => GH_Exposure.primary;
        public IGH_Attributes Attributes { get => m_attributes; set => m_attributes = value; }

        protected virtual Bitmap Icon => Internal_Icon_24x24;
        protected virtual Bitmap Internal_Icon_24x24 => null;

        public abstract void CreateAttributes();
        public virtual void ExpireSolution(bool recompute) { if (recompute) m_document?.NewSolution(false); }
        public virtual GH_Document OnPingDocument() => m_document;
        public virtual void AddedToDocument(GH_Document document) { }
        public virtual void RemovedFromDocument(GH_Document document) { }
        public virtual void DocumentContextChanged(GH_Document document, GH_DocumentContext context) { }

        // Undo is not kept here: the record only notes the name.
        public void RecordUndoEvent(string name) => m_document?.m_undoNames.Add(name);

        public static ToolStripMenuItem Menu_AppendItem(ToolStripDropDown menu, string text, EventHandler click, bool enabled, bool @checked)
        {
            var item = new ToolStripMenuItem(text) { Enabled = enabled, Checked = @checked };
            if (click != null) item.Click += click;
            menu.Items.Add(item);
            return item;
        }

        public virtual bool AppendMenuItems(ToolStripDropDown menu) => false;

        public virtual bool Write(GH_IWriter writer)
        {
            writer.SetString("Name", Name);
            writer.SetString("NickName", NickName);
            writer.SetString("InstanceGuid", InstanceGuid.ToString());
            return true;
        }

        public virtual bool Read(GH_IReader reader)
        {
            string text = null;
            if (reader.TryGetString("NickName", ref text)) NickName = text;
            if (reader.TryGetString("InstanceGuid", ref text)) InstanceGuid = new Guid(text);
            return true;
        }
    }

    public abstract class GH_ActiveObject : GH_DocumentObject, IGH_ActiveObject
    {
        private readonly List<KeyValuePair<GH_RuntimeMessageLevel, string>> m_messages = new List<KeyValuePair<GH_RuntimeMessageLevel, string>>();
        internal bool m_expired = true;

        protected GH_ActiveObject(string name, string nickname, string description, string category, string subCategory)
            : base(name, nickname, description, category, subCategory) { }

        public IList<string> RuntimeMessages(GH_RuntimeMessageLevel level) =>
            m_messages.Where(m => m.Key == level).Select(m => m.Value).ToList();

        public void AddRuntimeMessage(GH_RuntimeMessageLevel level, string text)
        {
            if (!m_messages.Any(m => m.Key == level && m.Value == text))
                m_messages.Add(new KeyValuePair<GH_RuntimeMessageLevel, string>(level, text));
        }

        public virtual void ClearData() => m_messages.Clear();

        // Expiring clears this object's data and that of everything downstream of it; with
        // recompute a new solution runs (inside a running solution the expired objects are
        // picked up by that solution instead).
        public override void ExpireSolution(bool recompute)
        {
            ExpireDownstream();
            if (recompute && m_document != null && !m_document.m_solving) m_document.NewSolution(false);
        }

        internal void ExpireDownstream()
        {
            if (m_expired) return;
            m_expired = true;
            ClearData();
            foreach (var p in OutputParams())
                foreach (var r in p.Recipients.ToList())
                    (((IGH_ParamOwned)r).Owner as GH_ActiveObject)?.ExpireDownstream();
        }

        internal abstract IEnumerable<IGH_Param> OutputParams();

        public abstract void ComputeData();
    }
}
