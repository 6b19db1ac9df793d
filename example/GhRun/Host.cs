// The host's part, shared by GhRun and the tests: load the plug-ins as the host does, place a
// component in a document, feed its inputs, solve, and read or print its outputs.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Grasshopper;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace GhRun
{
    public class PlugIn
    {
        public Assembly Assembly;
        public GH_AssemblyInfo Info;
        public List<Type> ComponentTypes;
        public string Name => Info?.Name ?? Assembly.GetName().Name;
        public string Version => Info?.Version ?? Assembly.GetName().Version.ToString();
    }

    public static class Loader
    {
        /// <summary>
        /// The plug-in files, looked up in this program's own folder; Load keeps them in this
        /// order, so listings and name searches follow it.
        /// </summary>
        public static readonly string[] Files = { "Bifocals.dll", "Parakeet.dll", "LunchBox.dll" };
        /// <summary>
        /// Filled by the first Load call and returned unchanged by every later one, so the type
        /// scan and the PriorityLoad calls happen once per process.
        /// </summary>
        private static List<PlugIn> s_loaded;

        // Loads the plug-ins next to this program: reads each GH_AssemblyInfo, runs every
        // GH_AssemblyPriority.PriorityLoad() and finds the component classes by type scan.
        public static List<PlugIn> Load()
        {
            if (s_loaded != null) return s_loaded;
            // CodeBase, not Location: a test host may run a shadow copy of this assembly.
            string dir = Path.GetDirectoryName(new Uri(typeof(Loader).Assembly.CodeBase).LocalPath);
            var loaded = new List<PlugIn>();
            foreach (var file in Files)
            {
                string name = Path.GetFileNameWithoutExtension(file);
                // An assembly already in the domain with the same simple name is reused instead of
                // being loaded again from the folder.
                var asm = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name)
                          ?? Assembly.LoadFrom(Path.Combine(dir, file));
                var types = asm.GetTypes().ToList();
                // The first concrete GH_AssemblyInfo subclass, if there is one; null leaves
                // PlugIn.Name and Version to fall back to the assembly's own name and version.
                var info = types.Where(t => typeof(GH_AssemblyInfo).IsAssignableFrom(t) && !t.IsAbstract)
                    .Select(t => (GH_AssemblyInfo)Activator.CreateInstance(t)).FirstOrDefault();
                var instruction = GH_LoadingInstruction.Proceed;
                // Every concrete priority class runs, even after one has returned Abort; a single
                // Abort is enough to leave the whole plug-in out of the list.
                foreach (var t in types.Where(t => typeof(GH_AssemblyPriority).IsAssignableFrom(t) && !t.IsAbstract))
                    if (((GH_AssemblyPriority)Activator.CreateInstance(t)).PriorityLoad() == GH_LoadingInstruction.Abort)
                        instruction = GH_LoadingInstruction.Abort;
                if (instruction == GH_LoadingInstruction.Abort) continue;
                // Only concrete components with a public parameterless constructor are kept,
                // because All and Create build them with Activator.CreateInstance.
                var comps = types.Where(t => typeof(GH_Component).IsAssignableFrom(t) && !t.IsAbstract
                                             && t.GetConstructor(Type.EmptyTypes) != null).ToList();
                loaded.Add(new PlugIn { Assembly = asm, Info = info, ComponentTypes = comps });
            }
            return s_loaded = loaded;
        }

        /// <summary>
        /// Builds a new instance of every component type on each call, paired with its plug-in, in
        /// load order.
        /// </summary>
        public static IEnumerable<(PlugIn plugin, GH_Component component)> All() =>
            Load().SelectMany(p => p.ComponentTypes.Select(t => (p, (GH_Component)Activator.CreateInstance(t))));

        // A component by name, else by nickname (case-insensitive).
        public static GH_Component Create(string nameOrNick)
        {
            var all = All().Select(x => x.component).ToList();
            // Three passes, each taking the first hit in load order: exact Name, then exact
            // NickName, then either one ignoring case; e.g. "addition" against a component named
            // "Addition" is found only in the third pass.
            var found = all.FirstOrDefault(c => c.Name == nameOrNick)
                        ?? all.FirstOrDefault(c => c.NickName == nameOrNick)
                        ?? all.FirstOrDefault(c => string.Equals(c.Name, nameOrNick, StringComparison.OrdinalIgnoreCase)
                                                   || string.Equals(c.NickName, nameOrNick, StringComparison.OrdinalIgnoreCase));
            if (found == null) throw new ArgumentException($"No component named \"{nameOrNick}\"");
            // Returns another new instance of the matched type rather than the instance used for
            // the search.
            return (GH_Component)Activator.CreateInstance(found.GetType());
        }
    }

    // One document on an active canvas, as in the host's editor.
    public class Session
    {
        public GH_Document Document { get; } = new GH_Document();
        /// <summary>
        /// X position for the next Place call; it starts at 0 and grows by 150 per placed object.
        /// </summary>
        private float m_x;

        public Session()
        {
            // Each session replaces the active canvas with one showing its own document.
            Instances.ActiveCanvas = new GH_Canvas { Document = Document };
            // One editor window for the process, shown, holding the active canvas.
            if (Instances.DocumentEditor == null)
            {
                Instances.DocumentEditor = new Grasshopper.GUI.GH_DocumentEditor();
                Instances.DocumentEditor.Show();
            }
            // The shared editor's previous canvas is removed, so it holds only this session's
            // canvas.
            Instances.DocumentEditor.Controls.Clear();
            Instances.DocumentEditor.Controls.Add(Instances.ActiveCanvas);
            // A fresh Rhino document per session, so objects and settings from an earlier session
            // are not carried over.
            Rhino.RhinoDoc.ActiveDoc = new Rhino.RhinoDoc();
        }

        // Places an object to the right of the previous one.
        public T Place<T>(T obj) where T : IGH_DocumentObject
        {
            // The pivot is set after adding: the first object sits at 0,0, the next at 150,0, and
            // so on, all at y 0.
            Document.AddObject(obj, false, -1);
            obj.Attributes.Pivot = new System.Drawing.PointF(m_x, 0);
            m_x += 150;
            return obj;
        }

        /// <summary>
        /// Creates the component through Loader.Create and places it like any other object.
        /// </summary>
        public GH_Component Place(string nameOrNick) => Place(Loader.Create(nameOrNick));

        /// <summary>
        /// Nickname wins over name; a param matching neither throws ArgumentException, which
        /// Program prints as an error.
        /// </summary>
        public static IGH_Param Input(GH_Component c, string nick) =>
            c.Params.Input.FirstOrDefault(p => p.NickName == nick) ?? c.Params.Input.FirstOrDefault(p => p.Name == nick)
            ?? throw new ArgumentException($"{c.Name} has no input {nick}");

        public static IGH_Param Output(GH_Component c, string nick) =>
            c.Params.Output.FirstOrDefault(p => p.NickName == nick) ?? c.Params.Output.FirstOrDefault(p => p.Name == nick)
            ?? throw new ArgumentException($"{c.Name} has no output {nick}");

        // Feeds values into an input through a wire from a generic parameter holding them.
        public void Feed(GH_Component c, string nick, GH_Path path, params object[] values)
        {
            var input = Input(c, nick);
            // A feeder is recognised by the nickname "GhRun " + nick among the input's
            // generic-object sources, so repeated calls for one input reuse one wire and append to
            // the same data; Printer and Program skip objects with this prefix.
            var source = input.Sources.OfType<Param_GenericObject>().FirstOrDefault(s => s.NickName == "GhRun " + nick);
            if (source == null)
            {
                source = new Param_GenericObject { NickName = "GhRun " + nick };
                // Inserted at index 0 of the document and drawn 100 units left of the component,
                // at the same height.
                Document.AddObject(source, false, 0);
                source.Attributes.Pivot = new System.Drawing.PointF(c.Attributes.Pivot.X - 100, c.Attributes.Pivot.Y);
                input.AddSource(source);
            }
            // Values that are already goo are appended as they are, others are wrapped by GooOf;
            // with no path every value goes to branch {0}.
            foreach (var v in values) source.PersistentData.Append(v as IGH_Goo ?? GooOf(v), path ?? new GH_Path(0));
            // Only expires the feeder, without recomputing; results appear after Solve or
            // SolveScheduled.
            source.ExpireSolution(false);
        }

        public void Feed(GH_Component c, string nick, params object[] values) => Feed(c, nick, null, values);

        /// <summary>
        /// The text is parsed by the input's TypeName, e.g. "1,2" for a Point input becomes
        /// Point3d(1,2,0).
        /// </summary>
        public void FeedText(GH_Component c, string nick, GH_Path path, string text) =>
            Feed(c, nick, path, ValueReader.Read(Input(c, nick).TypeName, text));

        private static IGH_Goo GooOf(object v)
        {
            // A throwaway parameter does the conversion: AddVolatileData turns the raw value into
            // goo through the parameter's own casting, and the first item is taken back out.
            var p = new Param_GenericObject();
            p.AddVolatileData(new GH_Path(0), 0, v);
            return p.VolatileData.AllData(false).First();
        }

        public void Solve() => Document.NewSolution(false);

        // Runs the solutions that the objects scheduled, up to count of them.
        public int SolveScheduled(int count)
        {
            // Returns how many ran, fewer than count when RunScheduledSolution reports nothing
            // scheduled; e.g. count 3 with one scheduled solution returns 1.
            int n = 0;
            while (n < count && Document.RunScheduledSolution()) n++;
            return n;
        }

        /// <summary>
        /// Every item of the output across all branches, in branch order, nulls included.
        /// </summary>
        public static List<IGH_Goo> Items(GH_Component c, string nick) =>
            Output(c, nick).VolatileData.AllData(false).ToList();

        public static List<T> Values<T>(GH_Component c, string nick)
        {
            var list = new List<T>();
            foreach (var goo in Items(c, nick))
            {
                T v = default(T);
                // Null items and items that don't cast to T are skipped, so the list can be
                // shorter than Items for the same output.
                if (goo != null && goo.CastTo(ref v)) list.Add(v);
            }
            return list;
        }

        /// <summary>
        /// Errors first, then warnings, remarks and blank-level messages, each prefixed with its
        /// level name.
        /// </summary>
        public static List<string> Messages(IGH_ActiveObject obj) =>
            new[] { GH_RuntimeMessageLevel.Error, GH_RuntimeMessageLevel.Warning, GH_RuntimeMessageLevel.Remark, GH_RuntimeMessageLevel.Blank }
                .SelectMany(l => obj.RuntimeMessages(l).Select(m => $"{l}: {m}")).ToList();
    }

    // Reads a value written on the command line by the type of the input it goes to.
    public static class ValueReader
    {
        /// <summary>
        /// Invariant culture keeps the decimal separator '.', whatever the machine's locale, so
        /// commas stay free to separate numbers.
        /// </summary>
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        /// <summary>
        /// Splits on commas and drops empty entries, so "1,,2" reads as two numbers; a part that
        /// isn't a number throws FormatException.
        /// </summary>
        private static double[] Numbers(string s) =>
            s.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(x => double.Parse(x.Trim(), Inv)).ToArray();

        public static Point3d Point(string s)
        {
            var n = Numbers(s);
            // Two numbers give a point on z = 0: "1,2" is (1,2,0); numbers past the third are
            // ignored.
            return new Point3d(n[0], n[1], n.Length > 2 ? n[2] : 0);
        }

        /// <summary>
        /// Points are separated by ';', the coordinates of each point by ','.
        /// </summary>
        private static List<Point3d> Points(string s) => s.Split(';').Select(Point).ToList();

        public static object Read(string type, string text)
        {
            // The trimmed copy is used for parsing; Text and File Path return the untrimmed text.
            string t = text.Trim();
            switch (type)
            {
                case "Number": return double.Parse(t, Inv);
                case "Integer": return int.Parse(t, Inv);
                case "Boolean": return bool.Parse(t);
                // Returned exactly as written, surrounding spaces kept.
                case "Text": case "File Path": return text;
                case "Point": return Point(t);
                case "Vector": return new Vector3d(Point(t));
                case "Domain": { var n = Numbers(t); return new Interval(n[0], n[1]); }
                // Only the first three numbers, read as red, green, blue and truncated to int; the
                // colour is opaque.
                case "Colour": { var n = Numbers(t); return System.Drawing.Color.FromArgb((int)n[0], (int)n[1], (int)n[2]); }
                case "Plane":
                    {
                        var n = Numbers(t);
                        var o = new Point3d(n[0], n[1], n[2]);
                        // Nine numbers give origin, X axis and Y axis; fewer give world XY
                        // orientation at that origin, e.g. "1,2,3" is a plane through (1,2,3)
                        // parallel to XY.
                        return n.Length >= 9 ? new Plane(o, new Vector3d(n[3], n[4], n[5]), new Vector3d(n[6], n[7], n[8]))
                                             : new Plane(o, Vector3d.XAxis, Vector3d.YAxis);
                    }
                // The first two points; any further points are ignored.
                case "Line": { var p = Points(t); return new Line(p[0], p[1]); }
                case "Curve": return Curve(t);
                case "Surface": case "Brep": return Brep(t);
                case "Mesh": return Mesh(t);
                default:
                    // Unknown type names are guessed from the text: a number first, then, with a
                    // comma, a curve when ';' is present or else a point; when that parse throws
                    // FormatException the text itself is returned.
                    if (double.TryParse(t, NumberStyles.Float, Inv, out double d)) return d;
                    if (t.Contains(",")) { try { return t.Contains(";") ? Curve(t) : (object)Point(t); } catch (FormatException) { } }
                    return text;
            }
        }

        // circle:x,y,z,r  or  p;p;p... (a polyline, closed when the last point equals the first).
        private static Curve Curve(string t)
        {
            // The 7 characters of "circle:" are cut off; the numbers are centre x, y, z and
            // radius, and the circle lies parallel to world XY through its centre.
            if (t.StartsWith("circle:"))
            {
                var n = Numbers(t.Substring(7));
                return new Circle(new Point3d(n[0], n[1], n[2]), n[3]).ToNurbsCurve();
            }
            var pts = Points(t);
            // Points in the given order; e.g. "0,0;1,0;1,1" is an open polyline of two segments.
            return new PolylineCurve(pts);
        }

        // box:x,y,z;x,y,z (two opposite corners), planar:CURVE|CURVE... (a plane region, inner loops are holes)
        // or  four corner points p;p;p;p.
        private static Brep Brep(string t)
        {
            // Each '|'-separated part is read by Curve; only the first brep that CreatePlanarBreps
            // returns is kept, at tolerance 0.01.
            if (t.StartsWith("planar:")) return Rhino.Geometry.Brep.CreatePlanarBreps(t.Substring(7).Split('|').Select(Curve), 0.01)[0];
            if (t.StartsWith("box:"))
            {
                var p = Points(t.Substring(4));
                // The two points span an axis-aligned box.
                return Rhino.Geometry.Brep.CreateFromBox(new Box(new BoundingBox(p[0], p[1])));
            }
            var c = Points(t);
            // The four points in the given order become the surface's corners.
            return NurbsSurface.CreateFromCorners(c[0], c[1], c[2], c[3]).ToBrep();
        }

        // grid:w,h,nx,ny on world XY from the origin (grid:w,h,nx,ny;r,g,b;r,g,b adds vertex colours ramping
        // from the first colour at x = 0 to the second at x = w)  or  box:x,y,z;x,y,z (openbox: without its top).
        private static Mesh Mesh(string t)
        {
            var mesh = new Mesh();
            // Both prefixes end at the first ':', so one corner reading serves box and openbox.
            if (t.StartsWith("box:") || t.StartsWith("openbox:"))
            {
                var p = Points(t.Substring(t.IndexOf(':') + 1));
                var bb = new BoundingBox(p[0], p[1]);
                // The eight bounding-box corners become vertices 0 to 7, the bottom four first,
                // then the top four.
                foreach (var corner in bb.GetCorners()) mesh.Vertices.Add(corner);
                int[][] quads = { new[] { 0, 3, 2, 1 }, new[] { 4, 5, 6, 7 }, new[] { 0, 1, 5, 4 }, new[] { 1, 2, 6, 5 }, new[] { 2, 3, 7, 6 }, new[] { 3, 0, 4, 7 } };
                // Quads are bottom, top, then four sides; the top quad, the only one starting at
                // index 4, is kept only when the text starts with 'b', that is for box:, and
                // dropped for openbox:.
                foreach (var q in quads.Where(q => q[0] != 4 || t[0] == 'b')) mesh.Faces.AddFace(q[0], q[1], q[2], q[3]);
            }
            else
            {
                // The "grid:" prefix is optional; part 0 holds width, height, nx and ny, parts 1
                // and 2 the two ramp colours.
                var parts = (t.StartsWith("grid:") ? t.Substring(5) : t).Split(';');
                var n = Numbers(parts[0]);
                // nx and ny count cells, so the grid has (nx+1)×(ny+1) vertices, added row by row
                // from y = 0.
                int nx = (int)n[2], ny = (int)n[3];
                for (int j = 0; j <= ny; j++)
                    for (int i = 0; i <= nx; i++)
                    {
                        // Vertex i of row j sits at (w·i/nx, h·j/ny); e.g. w 10 with nx 2 gives x
                        // 0, 5 and 10.
                        mesh.Vertices.Add(n[0] * i / nx, n[1] * j / ny, 0);
                        // Vertex colours are added only when both ramp colours are given.
                        if (parts.Length < 3) continue;
                        double[] c0 = Numbers(parts[1]), c1 = Numbers(parts[2]); // colour ramp along x
                        // Linear in x only; e.g. a red channel from 0 to 255 with nx 2 gives 0,
                        // 128, 255, since Math.Round takes 127.5 to the even 128.
                        int C(int k) => (int)Math.Round(c0[k] + (c1[k] - c0[k]) * i / nx);
                        mesh.VertexColors.Add(System.Drawing.Color.FromArgb(C(0), C(1), C(2)));
                    }
                for (int j = 0; j < ny; j++)
                    for (int i = 0; i < nx; i++)
                    {
                        // Index of the cell's lower-left vertex; with nx 2 a row has 3 vertices,
                        // so cell 1 of row 0 has a = 1 and face 1, 2, 5, 4, counterclockwise seen
                        // from +Z.
                        int a = j * (nx + 1) + i;
                        mesh.Faces.AddFace(a, a + 1, a + nx + 2, a + nx + 1);
                    }
            }
            // Normals are computed once all faces are in.
            mesh.Normals.ComputeNormals();
            return mesh;
        }
    }
}
