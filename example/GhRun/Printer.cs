// Text for GhRun's output: components with their params, and data with geometry as numbers.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace GhRun
{
    public static class Printer
    {
        /// <summary>
        /// Rounded to six decimals and written without trailing zeros in invariant culture:
        /// 1.23456789 prints "1.234568", 2.0 prints "2".
        /// </summary>
        public static string Num(double d) => Math.Round(d, 6).ToString("0.######", CultureInfo.InvariantCulture);
        public static string Pt(Point3d p) => $"{Num(p.X)},{Num(p.Y)},{Num(p.Z)}";
        public static string Vec(Vector3d v) => $"{Num(v.X)},{Num(v.Y)},{Num(v.Z)}";

        public static string Param(IGH_Param p)
        {
            // Name, nickname, type name and access kind, then flags and any default values.
            var s = $"{p.Name} ({p.NickName}) {p.TypeName} {p.Access}";
            if (p.Optional) s += " optional";
            if (p.Hidden) s += " hidden";
            // Defaults are the persistent data (GH_PersistentParam<T>, read without knowing T).
            if (p.GetType().GetProperty("PersistentData")?.GetValue(p) is Grasshopper.Kernel.Data.IGH_Structure data && data.DataCount > 0)
                s += " = " + string.Join(" | ", data.AllData(false).Select(Goo));
            return s;
        }

        public static string Component(PlugIn plugin, GH_Component c)
        {
            var sb = new StringBuilder();
            string shortName = Grasshopper.Instances.ComponentServer.GetCategoryShortName(c.Category);
            // The short name is shown in parentheses only when it differs from the full category
            // name.
            string cat = shortName == c.Category ? c.Category : $"{c.Category} ({shortName})";
            sb.AppendLine($"{plugin.Name} {plugin.Version} | {cat} / {c.SubCategory} | {c.Name} ({c.NickName})");
            foreach (var p in c.Params.Input) sb.AppendLine("    in:  " + Param(p));
            foreach (var p in c.Params.Output) sb.AppendLine("    out: " + Param(p));
            return sb.ToString();
        }

        /// <summary>
        /// A surface prints by its corners; every other goo is unwrapped by ScriptVariable and
        /// printed by Value.
        /// </summary>
        public static string Goo(IGH_Goo goo) => goo == null ? "<null>" : goo is GH_Surface s ? Surface(s.Value) : Value(goo.ScriptVariable());

        public static string Value(object v)
        {
            // Matched by runtime type in order; anything unmatched is written in invariant
            // culture, so other numeric types still use '.'.
            switch (v)
            {
                case null: return "<null>";
                case double d: return Num(d);
                case Point3d p: return Pt(p);
                case Vector3d vec: return "vector " + Vec(vec);
                case Plane pl: return $"plane origin {Pt(pl.Origin)} x {Vec(pl.XAxis)} y {Vec(pl.YAxis)} z {Vec(pl.ZAxis)}";
                case Line l: return $"line {Pt(l.From)} to {Pt(l.To)} length {Num(l.Length)}";
                case Interval i: return $"{Num(i.T0)} to {Num(i.T1)}";
                // Channels R, G, B and alpha last, unlike the group line in Document, which puts
                // alpha first.
                case System.Drawing.Color c: return $"colour {c.R},{c.G},{c.B},{c.A}";
                case Curve crv: return Curve(crv);
                case Brep b: return Brep(b);
                case Mesh m: return Mesh(m);
                default: return Convert.ToString(v, CultureInfo.InvariantCulture);
            }
        }

        public static string Curve(Curve c)
        {
            var s = $"{c.GetType().Name} {(c.IsClosed ? "closed" : "open")} length {Num(c.GetLength())} start {Pt(c.PointAtStart)} end {Pt(c.PointAtEnd)}";
            // Segments are one fewer than the points: a closed square lists 5 points, the start
            // repeated at the end, and 4 segments.
            if (c.TryGetPolyline(out Polyline pl))
                s += $" segments {pl.Count - 1} points " + string.Join(" ; ", pl.Select(Pt));
            return s;
        }

        public static string Surface(Brep b)
        {
            // Anything but a one-face brep falls back to Value, which prints it as a Brep, or
            // <null>.
            if (b == null || b.Faces.Count != 1) return Value(b);
            var srf = b.Faces[0].DuplicateSurface();
            Interval u = srf.Domain(0), v = srf.Domain(1);
            // Corners taken in the order (u0,v0), (u1,v0), (u1,v1), (u0,v1) of the face's
            // untrimmed surface domain.
            var corners = new[] { srf.PointAt(u.T0, v.T0), srf.PointAt(u.T1, v.T0), srf.PointAt(u.T1, v.T1), srf.PointAt(u.T0, v.T1) };
            return $"Surface corners {string.Join(" ; ", corners.Select(Pt))} area {Num(Area(b))}";
        }

        public static string Brep(Brep b) =>
            $"Brep faces {b.Faces.Count} edges {b.Edges.Count} vertices {b.Vertices.Count} area {Num(Area(b))} {(b.IsSolid ? "solid" : "open")}";

        /// <summary>
        /// Area is 0 when AreaMassProperties.Compute returns null.
        /// </summary>
        public static string Mesh(Mesh m) =>
            $"Mesh vertices {m.Vertices.Count} faces {m.Faces.Count} area {Num(AreaMassProperties.Compute(m)?.Area ?? 0)}";

        private static double Area(Brep b) => AreaMassProperties.Compute(b)?.Area ?? 0;

        // Each output branch by branch, then the runtime messages.
        public static string Outputs(GH_Component c)
        {
            var sb = new StringBuilder();
            foreach (var p in c.Params.Output)
            {
                sb.AppendLine($"{p.Name} ({p.NickName}):");
                // Every branch in path order, each item with its index inside the branch.
                foreach (var path in p.VolatileData.Paths)
                {
                    var branch = p.VolatileData.get_Branch(path);
                    for (int i = 0; i < branch.Count; i++) sb.AppendLine($"  {path} [{i}] {Goo(branch[i] as IGH_Goo)}");
                }
            }
            if (!string.IsNullOrEmpty(c.Message)) sb.AppendLine($"Message: {c.Message}");
            foreach (var m in Session.Messages(c)) sb.AppendLine(m);
            return sb.ToString();
        }

        public static string Camera(Rhino.RhinoDoc doc)
        {
            var vp = doc.Views.ActiveView?.ActiveViewport;
            // Program compares this text before and after the run to notice a camera change.
            return vp == null ? "none" : $"{vp.Name} camera {Pt(vp.CameraLocation)} target {Pt(vp.CameraTarget)}";
        }

        // Where an object sits on the canvas and where its wires go (GhRun's own feeders aside).
        private static string Place(GH_Document doc, IGH_DocumentObject obj)
        {
            // A component contributes all its outputs and a loose parameter itself; other objects
            // have no wires to list.
            var outs = obj is IGH_Component c ? c.Params.Output : obj is IGH_Param p ? new List<IGH_Param> { p } : new List<IGH_Param>();
            // A recipient that belongs to a component's input prints as Component.Input, any other
            // by its own nickname.
            var to = outs.SelectMany(o => o.Recipients).Select(r =>
                doc.Objects.OfType<IGH_Component>().FirstOrDefault(x => x.Params.Input.Contains(r)) is IGH_Component owner ? $"{owner.Name}.{r.NickName}" : r.NickName);
            // Feeders print nothing here, so their position and wires stay out of the listing.
            return obj.NickName.StartsWith("GhRun ") ? "" : $" at {Num(obj.Attributes.Pivot.X)},{Num(obj.Attributes.Pivot.Y)}" + string.Concat(to.Select(t => " -> " + t));
        }

        // The document's objects, groups with their members.
        public static string Document(GH_Document doc)
        {
            var sb = new StringBuilder();
            foreach (var obj in doc.Objects)
            {
                if (obj is GH_Group g)
                    sb.AppendLine($"  group \"{g.NickName}\" colour {g.Colour.A},{g.Colour.R},{g.Colour.G},{g.Colour.B} members: {string.Join(", ", g.Objects().Select(o => o.Name))}");
                else if (obj is GH_ValueList list)
                    sb.AppendLine($"  {obj.Name} ({obj.NickName}){Place(doc, obj)} items: {string.Join(", ", list.ListItems.Select(i => $"{i.Name}={i.Expression}{(i.Selected ? " (selected)" : "")}"))}{(list.Recipients.Any(r => r.WireDisplay == GH_ParamWireDisplay.faint) ? ", wire faint" : "")}");
                else
                    sb.AppendLine($"  {obj.Name} ({obj.NickName}){Place(doc, obj)}");
                // A floating parameter's data, unless it is one GhRun placed to feed an input.
                if (obj is IGH_Param p && !p.NickName.StartsWith("GhRun "))
                    foreach (var path in p.VolatileData.Paths)
                    {
                        // Same branch and index layout as Outputs, one level deeper under the
                        // object's line.
                        var branch = p.VolatileData.get_Branch(path);
                        for (int i = 0; i < branch.Count; i++) sb.AppendLine($"    {path} [{i}] {Goo(branch[i] as IGH_Goo)}");
                    }
            }
            return sb.ToString();
        }
    }
}
