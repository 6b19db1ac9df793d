// Stand-in for the Rhino document and application (RhinoDoc, RhinoApp, UnitSystem): the CAD host
// can't be had here. The document is plain but stateful: it keeps objects, layers, views and model
// units in memory; RhinoApp.RunScript carries out only the commands the plug-ins send (select a
// layer, export the selection as a plain-text listing, delete the selection).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;

namespace Rhino
{
    /// <summary>
    /// Holds a document's objects, layers, views and model units in memory, with a script runner
    /// that knows only a few selection, export and delete commands. The UnitSystem members here are
    /// numbered by their declared order, so Millimeters is 18. RhinoCommon gives each member a
    /// fixed number instead, with Millimeters as 2, so converting a value to or from int gives
    /// different numbers in this stub than in Rhino.
    /// </summary>
    public enum UnitSystem
    {
        None, Angstroms, AstronomicalUnits, Centimeters, CustomUnits, Decimeters, Dekameters, Feet,
        Gigameters, Hectometers, Inches, Kilometers, LightYears, Megameters, Meters, Microinches, Microns,
        Miles, Millimeters, Mils, Nanometers, NauticalMiles, Parsecs, PrinterPoints, PrinterPicas, Yards
    }

    public class RhinoDoc
    {
        public static RhinoDoc ActiveDoc { get; set; } = new RhinoDoc();

        public RhinoDoc()
        {
            Objects = new ObjectTable(this);
            Layers = new LayerTable(this);
            Views = new ViewTable();
        }

        public ObjectTable Objects { get; }
        public LayerTable Layers { get; }
        public ViewTable Views { get; }
        public UnitSystem ModelUnitSystem { get; private set; } = UnitSystem.Millimeters;

        // With scale, every object is scaled about the origin so it keeps its real size in the new
        // units; None and CustomUnits have no known length, so nothing is scaled to or from them.
        public void AdjustModelUnitSystem(UnitSystem newUnitSystem, bool scale)
        {
            double from = MetersPerUnit(ModelUnitSystem), to = MetersPerUnit(newUnitSystem);
            if (scale && from > 0 && to > 0 && from != to)
                Objects.ScaleAll(from / to);
            ModelUnitSystem = newUnitSystem;
        }

        static double MetersPerUnit(UnitSystem u)
        {
            switch (u)
            {
                case UnitSystem.Angstroms: return 1e-10;
                case UnitSystem.AstronomicalUnits: return 1.495978707e11;
                case UnitSystem.Centimeters: return 1e-2;
                case UnitSystem.Decimeters: return 1e-1;
                case UnitSystem.Dekameters: return 10;
                case UnitSystem.Feet: return 0.3048;
                case UnitSystem.Gigameters: return 1e9;
                case UnitSystem.Hectometers: return 100;
                case UnitSystem.Inches: return 0.0254;
                case UnitSystem.Kilometers: return 1000;
                case UnitSystem.LightYears: return 9.4607304725808e15;
                case UnitSystem.Megameters: return 1e6;
                case UnitSystem.Meters: return 1;
                case UnitSystem.Microinches: return 2.54e-8;
                case UnitSystem.Microns: return 1e-6;
                case UnitSystem.Miles: return 1609.344;
                case UnitSystem.Millimeters: return 1e-3;
                case UnitSystem.Mils: return 2.54e-5;
                case UnitSystem.Nanometers: return 1e-9;
                case UnitSystem.NauticalMiles: return 1852;
                case UnitSystem.Parsecs: return 3.0856775814913673e16;
                case UnitSystem.PrinterPoints: return 0.0254 / 72;
                case UnitSystem.PrinterPicas: return 0.0254 / 6;
                case UnitSystem.Yards: return 0.9144;
                default: return 0;
            }
        }
    }

    public static class RhinoApp
    {
        // Every script run, in order, with the result of its command.
        public static List<string> CommandHistory { get; } = new List<string>();

        // A script is a command name (prefixes '-', '_', '!' dropped) followed by its arguments;
        // "Enter" accepts a prompt. Known commands: SelNone, SelLayer "name", Export "file", Delete.
        public static bool RunScript(string script, bool echo)
        {
            var words = Split(script);
            var doc = RhinoDoc.ActiveDoc;
            Result r = Result.Failure;
            if (words.Count > 0 && doc != null)
            {
                string cmd = words[0].TrimStart('-', '_', '!').ToLowerInvariant();
                var args = words.Skip(1).Where(w => !w.Equals("Enter", StringComparison.OrdinalIgnoreCase)).ToList();
                if (cmd == "selnone") { foreach (var o in doc.Objects) o.IsSelected = false; r = Result.Success; }
                else if (cmd == "sellayer" && args.Count > 0) r = SelLayer(doc, args[0]);
                else if (cmd == "export" && args.Count > 0) r = Export(doc, args[0]);
                else if (cmd == "delete") r = Delete(doc);
            }
            CommandHistory.Add(script + " -> " + r);
            return r == Result.Success;
        }

        static List<string> Split(string s)
        {
            var words = new List<string>();
            var cur = new StringBuilder();
            bool quoted = false, any = false;
            foreach (char c in s ?? "")
            {
                if (c == '"') { quoted = !quoted; any = true; }
                else if (char.IsWhiteSpace(c) && !quoted)
                {
                    if (any) words.Add(cur.ToString());
                    cur.Clear(); any = false;
                }
                else { cur.Append(c); any = true; }
            }
            if (any) words.Add(cur.ToString());
            return words;
        }

        static Result SelLayer(RhinoDoc doc, string layer)
        {
            int index = doc.Layers.Find(layer, true);
            if (index < 0) return Result.Failure;
            foreach (var o in doc.Objects.Where(o => o.Attributes.LayerIndex == index))
                o.IsSelected = true;
            return Result.Success;
        }

        // Writes the selected objects as text, one line each; nothing selected or an unwritable
        // path fails, as the command would.
        static Result Export(RhinoDoc doc, string path)
        {
            var selected = doc.Objects.Where(o => o.IsSelected).ToList();
            if (selected.Count == 0) return Result.Cancel;
            var sb = new StringBuilder();
            sb.AppendLine("# " + selected.Count + " objects, units " + doc.ModelUnitSystem);
            foreach (var o in selected)
                sb.AppendLine(Describe(doc, o));
            try { File.WriteAllText(path, sb.ToString()); }
            catch (Exception) { return Result.Failure; }
            return Result.Success;
        }

        static Result Delete(RhinoDoc doc)
        {
            var selected = doc.Objects.Where(o => o.IsSelected).ToList();
            foreach (var o in selected)
                doc.Objects.Delete(o.Id, true);
            return selected.Count > 0 ? Result.Success : Result.Cancel;
        }

        static string F(double d) => d.ToString("0.######", CultureInfo.InvariantCulture);
        static string F(Point3d p) => F(p.X) + "," + F(p.Y) + "," + F(p.Z);

        // One line for an object: kind, id, name, layer, colour and the geometry's own numbers.
        public static string Describe(RhinoDoc doc, RhinoObject o)
        {
            var a = o.Attributes;
            var c = a.ColorSource == ObjectColorSource.ColorFromObject || a.LayerIndex < 0 || a.LayerIndex >= doc.Layers.Count
                ? a.ObjectColor : doc.Layers[a.LayerIndex].Color;
            string layer = a.LayerIndex >= 0 && a.LayerIndex < doc.Layers.Count ? doc.Layers[a.LayerIndex].Name : "?";
            string head = "name=\"" + a.Name + "\" layer=\"" + layer + "\" color=" + c.R + "," + c.G + "," + c.B + " id=" + o.Id + " ";
            switch (o.Geometry)
            {
                case Rhino.Geometry.Point p:
                    return "point " + head + F(p.Location);
                case Curve cv:
                    return "curve " + head + (cv.IsClosed ? "closed" : "open") + " length=" + F(cv.GetLength())
                        + " start=" + F(cv.PointAtStart) + " end=" + F(cv.PointAtEnd);
                case Brep b:
                    return "brep " + head + "faces=" + b.Faces.Count + " edges=" + b.Edges.Count + " vertices=" + b.Vertices.Count
                        + (b.IsSolid ? " solid" : " open");
                case Mesh m:
                    return "mesh " + head + "vertices=" + m.Vertices.Count + " faces=" + m.Faces.Count;
            }
            if (o is ClippingPlaneObject cp)
                return "clippingplane " + head + "origin=" + F(cp.Plane.Origin) + " normal=" + F(new Point3d(cp.Plane.Normal.X, cp.Plane.Normal.Y, cp.Plane.Normal.Z))
                    + " size=" + F(cp.Width) + "x" + F(cp.Height) + " viewports=" + string.Join(";", cp.ViewportIds);
            return "object " + head;
        }
    }
}

namespace Rhino.Commands
{
    public enum Result { Success, Cancel, Failure }
}
