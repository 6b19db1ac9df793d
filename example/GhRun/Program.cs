// GhRun: the host's part on the command line.
//   GhRun list
//   GhRun run "<name or nickname>" [NICK=VALUE | NICK{0;1}=VALUE]... [--beside "<name>"]...
//             [--solutions N] [--menu "<item text>"] [--doubleclick] [--valuelist NICK "name=value;..."]
//             [--press] (press every button in the document after the first solution)
//             [--view NAME] (make that Rhino view active first) [--then NICK=VALUE...] (replace those inputs, solve again)
//   GhRun chart FILE [theme] [type]
using System;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Special;

namespace GhRun
{
    public static class Program
    {
        /// <summary>
        /// Windows Forms, used by the editor, the chart dialog and the context menu, needs a
        /// single-threaded apartment.
        /// </summary>
        [STAThread]
        public static int Main(string[] args)
        {
            try
            {
                // Exit code 0 on success, 2 for usage, 1 when an ArgumentException escapes; run
                // and chart without a further argument fall through to the usage line.
                switch (args.FirstOrDefault())
                {
                    case "list": List(); return 0;
                    case "run" when args.Length >= 2: return Run(args);
                    case "chart" when args.Length >= 2: return Chart.Show(args[1], args.ElementAtOrDefault(2), args.ElementAtOrDefault(3));
                }
                Console.Error.WriteLine("usage: GhRun list | run \"<name or nickname>\" [NICK=VALUE]... [--beside NAME] [--solutions N] [--menu TEXT] [--doubleclick] | chart FILE [theme] [type]");
                return 2;
            }
            catch (ArgumentException e)
            {
                // Only the message is printed, e.g. a missing component, input, view or menu item.
                Console.Error.WriteLine(e.Message);
                return 1;
            }
        }

        private static void List()
        {
            // Components are built once here, so the listing and the counts below agree.
            var all = Loader.All().ToList();
            foreach (var (plugin, c) in all.OrderBy(x => x.plugin.Name).ThenBy(x => x.component.Category)
                         .ThenBy(x => x.component.SubCategory).ThenBy(x => x.component.Name))
                Console.Write(Printer.Component(plugin, c));
            // GroupBy keeps first-appearance order, so the per-plugin counts follow load order.
            foreach (var g in all.GroupBy(x => x.plugin))
                Console.WriteLine($"{g.Key.Name} {g.Key.Version}: {g.Count()} components");
            Console.WriteLine($"total: {all.Count} components");
        }

        private static int Run(string[] args)
        {
            // Created before the options are read because --beside places components while
            // parsing.
            var session = new Session();
            int solutions = 1;
            string menu = null;
            bool doubleClick = false;
            bool press = false;
            string view = null;
            // Inputs per solution: the first list holds those before any --then, and each --then
            // starts another.
            var steps = new System.Collections.Generic.List<System.Collections.Generic.List<string>> { new System.Collections.Generic.List<string>() };
            var lists = new System.Collections.Generic.List<(string nick, string items)>();
            // Options start at index 2, after the command and the component name; those taking
            // values consume the following arguments.
            for (int i = 2; i < args.Length; i++)
            {
                switch (args[i])
                {
                    // Placed in argument order, so every --beside component lies left of the main
                    // one, which is placed after the loop.
                    case "--beside": session.Place(args[++i]); break;
                    case "--solutions": solutions = int.Parse(args[++i]); break;
                    case "--menu": menu = args[++i]; break;
                    case "--doubleclick": doubleClick = true; break;
                    // Consumes two arguments: the input nickname and the items text.
                    case "--valuelist": lists.Add((args[i + 1], args[i + 2])); i += 2; break;
                    case "--press": press = true; break;
                    case "--view": view = args[++i]; break;
                    case "--then": steps.Add(new System.Collections.Generic.List<string>()); break;
                    default: steps[steps.Count - 1].Add(args[i]); break;
                }
            }
            // Placed last, so it sits to the right of every --beside component.
            var comp = session.Place(args[1]);
            var rhino = Rhino.RhinoDoc.ActiveDoc;
            // The view is chosen before the camera is recorded, so choosing it isn't a camera
            // change, though --view alone still brings up the Rhino section.
            if (view != null)
                rhino.Views.ActiveView = rhino.Views.FirstOrDefault(v => v.ActiveViewport.Name == view) ?? throw new ArgumentException($"No view \"{view}\"");
            // Units and camera are recorded as baselines for the comparison at the end.
            var units = rhino.ModelUnitSystem;
            string camera = Printer.Camera(rhino);
            void Feed(System.Collections.Generic.List<string> inputs, bool replace)
            {
                foreach (var a in inputs)
                {
                    // The nick runs up to the first '=' or '{', optional braces hold a path and
                    // the value is the rest, newlines included; e.g. "P{0;1}=1,2" feeds "1,2" to P
                    // on branch {0;1}.
                    var m = Regex.Match(a, @"^([^={]+)(\{([\d;]+)\})?=(.*)$", RegexOptions.Singleline);
                    if (!m.Success) throw new ArgumentException($"Input must be NICK=VALUE or NICK{{0;1}}=VALUE: {a}");
                    var path = m.Groups[3].Success ? new GH_Path(m.Groups[3].Value.Split(';').Select(int.Parse).ToArray()) : null;
                    // For --then steps the feeder's earlier data is cleared first, so the new
                    // values replace it instead of being appended.
                    if (replace)
                        foreach (var src in Session.Input(comp, m.Groups[1].Value).Sources.OfType<Grasshopper.Kernel.Parameters.Param_GenericObject>())
                            if (src.NickName == "GhRun " + m.Groups[1].Value) src.PersistentData.Clear();
                    session.FeedText(comp, m.Groups[1].Value, path, m.Groups[4].Value);
                }
            }
            Feed(steps[0], false);
            foreach (var (nick, items) in lists)
            {
                var list = session.Place(new GH_ValueList());
                // Items are split on ';' and each at its first '=' into name and expression; an
                // item without '=' uses its text for both, e.g. "a=1;b" gives a=1 and b=b.
                foreach (var kv in items.Split(';').Select(x => x.Split(new[] { '=' }, 2)))
                    list.ListItems.Add(new GH_ValueListItem(kv[0], kv.Length > 1 ? kv[1] : kv[0]));
                // Value lists are wired before the first solution, alongside the fed inputs.
                Session.Input(comp, nick).AddSource(list);
            }
            // With several solutions, the outputs after each one but the last (printed below).
            int k = 1;
            // Headers are printed only with more than one solution; e.g. one --then prints
            // "Solution 1:" with its outputs, then "Solution 2:" ahead of the final outputs.
            bool several = steps.Count > 1 || solutions > 1;
            session.Solve();
            // Each pass prints the outputs of the solution just run, then feeds the next step and
            // solves again.
            for (int s = 1; s < steps.Count; s++)
            {
                Console.Write($"Solution {k++}:\n" + Printer.Outputs(comp));
                Feed(steps[s], true);
                session.Solve();
            }
            for (int n = 1; n < solutions; n++)
            {
                // Stops as soon as nothing is scheduled, so fewer than N solutions may run.
                if (!session.Document.SolutionScheduled) break;
                Console.Write($"Solution {k++}:\n" + Printer.Outputs(comp));
                session.SolveScheduled(1);
            }
            // k now numbers the last solution, whose outputs are printed after the button, menu
            // and double-click steps.
            if (several) Console.WriteLine($"Solution {k}:" + (session.Document.SolutionScheduled ? "" : " (no solution scheduled after it)"));
            // The buttons are taken as a list first, so the loop works on the buttons present at
            // that point.
            if (press)
                foreach (var button in session.Document.Objects.OfType<GH_ButtonObject>().ToList())
                {
                    // A press is modelled as down then up, each expiring the button, followed by
                    // one scheduled solution.
                    button.ButtonDown = true;
                    button.ExpireSolution(true);
                    button.ButtonDown = false;
                    button.ExpireSolution(true);
                    session.SolveScheduled(1);
                }
            // The listing before the menu click or double click lets their effect be compared with
            // the one printed after.
            if (menu != null || doubleClick)
                Console.Write("Document before:\n" + Printer.Document(session.Document));
            if (menu != null)
            {
                var dropDown = new ContextMenuStrip();
                comp.AppendMenuItems(dropDown);
                // Only top-level menu items are searched, by exact text.
                var item = dropDown.Items.OfType<ToolStripMenuItem>().FirstOrDefault(x => x.Text == menu)
                           ?? throw new ArgumentException($"{comp.Name} has no menu item \"{menu}\"");
                item.PerformClick();
            }
            if (doubleClick)
                comp.Attributes.RespondToMouseDoubleClick(Grasshopper.Instances.ActiveCanvas, new GH_CanvasMouseEvent());
            Console.Write(Printer.Outputs(comp));
            // The document is listed only when it holds something besides the component and its
            // feeders, or after a menu click or double click.
            if (session.Document.Objects.Any(o => o != comp && !o.NickName.StartsWith("GhRun ")) || menu != null || doubleClick)
            {
                Console.WriteLine("Document:");
                Console.Write(Printer.Document(session.Document));
            }
            if (!Grasshopper.Instances.DocumentEditor.Visible) Console.WriteLine("Editor: hidden");
            var rhinoDoc = Rhino.RhinoDoc.ActiveDoc;
            // What the mouse callbacks do with a mouse-down of each button and with a mouse move in the active view.
            var cancelled = rhinoDoc == null ? "" : string.Join(", ", new[] { MouseButtons.Left, MouseButtons.Middle, MouseButtons.Right }
                .Where(b => Rhino.UI.MouseCallback.RaiseMouseDown(rhinoDoc.Views.ActiveView, b)));
            // Captured before the mouse move, so moveSolves is true only when the move itself
            // scheduled a solution.
            bool scheduled = session.Document.SolutionScheduled;
            if (rhinoDoc != null) Rhino.UI.MouseCallback.RaiseMouseMove(rhinoDoc.Views.ActiveView, MouseButtons.None);
            bool moveSolves = !scheduled && session.Document.SolutionScheduled;
            // The Rhino section appears only when something changed or was asked for: objects,
            // units, camera, a chosen view, a cancelled mouse-down or a move that schedules a
            // solution.
            if (rhinoDoc != null && (rhinoDoc.Objects.Any() || rhinoDoc.ModelUnitSystem != units || view != null
                                     || Printer.Camera(rhinoDoc) != camera || cancelled != "" || moveSolves))
            {
                Console.WriteLine($"Rhino document: units {rhinoDoc.ModelUnitSystem}");
                // The earlier camera is shown only when it differs from the current one.
                Console.WriteLine("  view " + Printer.Camera(rhinoDoc) + (Printer.Camera(rhinoDoc) != camera ? $" (was {camera})" : ""));
                foreach (var o in rhinoDoc.Objects) Console.WriteLine("  " + Rhino.RhinoApp.Describe(rhinoDoc, o));
                if (cancelled != "") Console.WriteLine("  mouse-down cancelled: " + cancelled);
                if (moveSolves) Console.WriteLine("  a mouse move schedules a solution");
            }
            return 0;
        }
    }
}
