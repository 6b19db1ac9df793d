// Stand-in for Grasshopper's special objects (Grasshopper.Kernel.Special: groups, value lists,
// buttons): the host can't be had here. Nothing is drawn; their state and data are real.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

namespace Grasshopper.Kernel.Special
{
    public class GH_Group : GH_DocumentObject
    {
        public GH_Group() : base("Group", "Group", "A group of Grasshopper objects", "Params", "Util") { }

        public override Guid ComponentGuid => SpecialIds.Of(GetType());
        public List<Guid> ObjectIDs { get; } = new List<Guid>();
        public Color Colour { get; set; } = Color.FromArgb(150, 170, 135, 255);

        public void AddObject(Guid id) { if (!ObjectIDs.Contains(id)) ObjectIDs.Add(id); }

        // Members are looked up in the document on each call, so there is no cache to expire.
        public List<IGH_DocumentObject> Objects()
        {
            var doc = OnPingDocument();
            if (doc == null) return new List<IGH_DocumentObject>();
            return ObjectIDs.Select(id => doc.FindObject(id, false)).Where(o => o != null).ToList();
        }

        public void ExpireCaches() { }
        public override void CreateAttributes() => m_attributes = new GH_GroupAttributes(this);
    }

    public class GH_ValueListItem
    {
        public GH_ValueListItem(string name, string expression) { Name = name; Expression = expression; }

        public string Name { get; set; }
        public string Expression { get; set; }
        public bool Selected { get; set; }

        // The expression read as a number where it is one, else as text.
        public IGH_Goo Value =>
            double.TryParse(Expression, NumberStyles.Float, CultureInfo.InvariantCulture, out double d)
                ? (IGH_Goo)new GH_Number(d) : new GH_String(Expression?.Trim('"'));
    }

    public class GH_ValueList : GH_Param<IGH_Goo>
    {
        public GH_ValueList() : base("Value List", "List", "Provides a list of preset values to choose from", "Params", "Input", GH_ParamAccess.item) { }

        public override Guid ComponentGuid => SpecialIds.Of(GetType());
        public List<GH_ValueListItem> ListItems { get; } = new List<GH_ValueListItem>();

        // The selected items give the data; with none selected, the first.
        public override void CollectData()
        {
            m_data.Clear();
            var selected = ListItems.Where(i => i.Selected).ToList();
            if (selected.Count == 0) selected = ListItems.Take(1).ToList();
            m_data.AppendRange(selected.Select(i => i.Value), new GH_Path(0));
        }
    }

    public class GH_ButtonObject : GH_Param<GH_Boolean>
    {
        public GH_ButtonObject() : base("Button", "Button", "Button object with two values", "Params", "Input", GH_ParamAccess.item) { }

        public override Guid ComponentGuid => SpecialIds.Of(GetType());
        public bool ButtonDown { get; set; }

        public override void CollectData()
        {
            m_data.Clear();
            m_data.Append(new GH_Boolean(ButtonDown), new GH_Path(0));
        }
    }

    internal static class SpecialIds
    {
        public static Guid Of(Type t) => new Guid(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(t.FullName)));
    }
}
