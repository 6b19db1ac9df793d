// Stand-in for Grasshopper's document (Grasshopper.Kernel.GH_Document): the host can't be had
// here. The document keeps its objects in order, raises ObjectsAdded/ObjectsDeleted, solves
// expired objects (upstream first) and runs scheduled solutions when asked to.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Grasshopper.Kernel
{
    public class GH_DocObjectEventArgs : EventArgs
    {
        public GH_DocObjectEventArgs(IEnumerable<IGH_DocumentObject> objects) { Objects = objects.ToList().AsReadOnly(); }

        public IList<IGH_DocumentObject> Objects { get; }
    }

    public class GH_Document
    {
        public delegate void GH_ScheduleDelegate(GH_Document doc);

        private readonly List<IGH_DocumentObject> m_objects = new List<IGH_DocumentObject>();
        private readonly List<GH_ScheduleDelegate> m_scheduled = new List<GH_ScheduleDelegate>();
        private DateTime m_due = DateTime.MaxValue;
        internal bool m_solving;
        internal readonly List<string> m_undoNames = new List<string>();

        public event EventHandler<GH_DocObjectEventArgs> ObjectsAdded;
        public event EventHandler<GH_DocObjectEventArgs> ObjectsDeleted;

        public IList<IGH_DocumentObject> Objects => m_objects.AsReadOnly();
        public int ObjectCount => m_objects.Count;
        public bool SolutionScheduled => m_scheduled.Count > 0;

        // An index outside the list appends.
        public bool AddObject(IGH_DocumentObject obj, bool update, int index = -1)
        {
            if (obj == null || m_objects.Contains(obj)) return false;
            if (obj.Attributes == null) obj.CreateAttributes();
            if (index < 0 || index >= m_objects.Count) m_objects.Add(obj); else m_objects.Insert(index, obj);
            if (obj is GH_DocumentObject d) d.m_document = this;
            obj.AddedToDocument(this);
            ObjectsAdded?.Invoke(this, new GH_DocObjectEventArgs(new[] { obj }));
            return true;
        }

        public bool RemoveObjects(IEnumerable<IGH_DocumentObject> objects, bool update)
        {
            var removed = objects.Where(o => m_objects.Contains(o)).Distinct().ToList();
            foreach (var obj in removed)
            {
                m_objects.Remove(obj);
                foreach (var p in ParamsOf(obj))
                {
                    p.RemoveAllSources();
                    foreach (var r in p.Recipients.ToList()) r.Sources.Remove(p);
                    p.Recipients.Clear();
                }
                obj.RemovedFromDocument(this);
                if (obj is GH_DocumentObject d) d.m_document = null;
            }
            if (removed.Count > 0) ObjectsDeleted?.Invoke(this, new GH_DocObjectEventArgs(removed));
            return removed.Count > 0;
        }

        private static IEnumerable<IGH_Param> ParamsOf(IGH_DocumentObject obj) =>
            obj is IGH_Component c ? c.Params.Input.Concat(c.Params.Output)
            : obj is IGH_Param p ? new[] { p } : Enumerable.Empty<IGH_Param>();

        public IGH_DocumentObject FindObject(Guid id, bool topLevelOnly)
        {
            foreach (var obj in m_objects)
            {
                if (obj.InstanceGuid == id) return obj;
                if (!topLevelOnly && obj is IGH_Component)
                    foreach (var p in ParamsOf(obj)) if (p.InstanceGuid == id) return p;
            }
            return null;
        }

        // Solves every expired object in document order; sources are solved before their
        // recipients. A call during a running solution does nothing.
        public void NewSolution(bool expireAllObjects)
        {
            if (m_solving) return;
            if (expireAllObjects)
                foreach (var obj in m_objects.OfType<GH_ActiveObject>()) obj.ExpireDownstream();
            // Grasshopper raises SolutionStart and SolutionEnd events around a solution. This stub
            // raises no such events.
            m_solving = true;
            try
            {
                foreach (var obj in m_objects.ToList())
                    if (m_objects.Contains(obj)) obj.ComputeIfExpired();
            }
            finally { m_solving = false; }
        }

        public void ScheduleSolution(int delay, GH_ScheduleDelegate callback)
        {
            if (callback != null) m_scheduled.Add(callback);
            var due = DateTime.Now.AddMilliseconds(Math.Max(0, delay));
            if (due < m_due) m_due = due;
        }

        // Waits for a scheduled solution, calls its callbacks, then solves. False if none is
        // scheduled. (The host does this from its UI timer.)
        public bool RunScheduledSolution()
        {
            if (m_scheduled.Count == 0) return false;
            var wait = m_due - DateTime.Now;
            if (wait > TimeSpan.Zero) Thread.Sleep(wait);
            var callbacks = m_scheduled.ToList();
            m_scheduled.Clear();
            m_due = DateTime.MaxValue;
            foreach (var cb in callbacks) cb(this);
            NewSolution(false);
            return true;
        }
    }
}
