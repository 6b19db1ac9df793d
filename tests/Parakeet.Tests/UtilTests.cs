/*
 * Exercises Grasshopper components end to end: each test places a component by name in a Session,
 * feeds its inputs, solves, and checks outputs, messages, added canvas objects, or changes to the
 * active Rhino document and its views. Run covers the place–feed–solve sequence, Set resets one
 * input before another Solve, and One, Near and V keep the assertions short. Components that add
 * wires or parameters, or that pulse, do so in a later scheduled solution, so those tests call
 * SolveScheduled before they inspect results. Tests share RhinoDoc.ActiveDoc, its views and the
 * document editor, so several of them restore or overwrite that state.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using GhRun;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Xunit;

namespace Parakeet.Tests
{
    public class UtilTests
    {
        // Replaces what an input holds (Session.Feed appends) and expires it.
        private static void Set(Session s, GH_Component c, string nick, params object[] values)
        {
            (Session.Input(c, nick).Sources.FirstOrDefault() as Param_GenericObject)?.PersistentData.Clear();
            s.Feed(c, nick, values);
        }

        /// <summary>
        /// Each call builds a fresh Session, so there is no component state from earlier tests. The
        /// inputs are fed in the given order and solved once, and both objects are returned so a
        /// test can Set inputs and solve again.
        /// </summary>
        private static (Session, GH_Component) Run(string name, params (string nick, object[] values)[] inputs)
        {
            var s = new Session();
            var c = s.Place(name);
            foreach (var (nick, values) in inputs) s.Feed(c, nick, values);
            s.Solve();
            return (s, c);
        }

        /// <summary>
        /// Lets a tuple element in a Run call carry several values, since a tuple element cannot be
        /// a params list.
        /// </summary>
        private static object[] V(params object[] v) => v;
        /// <summary>
        /// Fails the test unless the output holds exactly one value, so an empty or multi-item
        /// output cannot pass by accident.
        /// </summary>
        private static T One<T>(GH_Component c, string nick) => Assert.Single(Session.Values<T>(c, nick));
        /// <summary>
        /// A 1e-6 tolerance is used because points that come from camera or trigonometric math are
        /// rarely bit-exact.
        /// </summary>
        private static void Near(Point3d e, Point3d a) => Assert.True(e.DistanceTo(a) < 1e-6, $"{e} != {a}");

        /// <summary>
        /// First throws when no viewport has that name. The assignment expression returns the view
        /// it has just made active.
        /// </summary>
        private static Rhino.Display.RhinoView UseView(string name)
        {
            var views = RhinoDoc.ActiveDoc.Views;
            return views.ActiveView = views.First(v => v.ActiveViewport.Name == name);
        }

        [Fact]
        public void ClipPlane_ReplacesEveryClippingPlaneWithOneOnTheActiveView()
        {
            var s = new Session();
            var doc = RhinoDoc.ActiveDoc;
            // This plane is placed before the component exists, so the later Assert.Single shows
            // that solving removes it rather than adding a second plane next to it.
            doc.Objects.AddClippingPlane(new Plane(Point3d.Origin, Vector3d.YAxis, Vector3d.ZAxis), 5, 5, Guid.NewGuid());
            var c = s.Place("Add Clipping Plane");
            s.Feed(c, "P", new Plane(new Point3d(0, 0, 5), Vector3d.XAxis, Vector3d.YAxis));
            s.Feed(c, "FP", true);
            s.Solve();

            var cp = Assert.IsType<ClippingPlaneObject>(Assert.Single(doc.Objects));
            Assert.Equal(cp.Id.ToString(), One<string>(c, "id"));
            // The input plane's normal is XAxis × YAxis, which is +Z; with FP true the asserted
            // normal is -Z, the reverse.
            Assert.Equal(-1, cp.Plane.Normal.Z, 9);
            Assert.Equal(new Point3d(0, 0, 5), cp.Plane.Origin);
            Assert.Equal(10, cp.Width);
            // The plane is bound to the active viewport alone, not to every view.
            Assert.Equal(new[] { doc.Views.ActiveView.ActiveViewportID }, cp.ViewportIds);

            // Hidden: no plane remains, the last id is still output.
            Set(s, c, "SH", false);
            s.Solve();
            Assert.Empty(doc.Objects);
            Assert.Equal(cp.Id.ToString(), One<string>(c, "id"));
        }

        [Fact]
        public void ClipPlane_DefaultAllZeroPlaneAddsNothing()
        {
            var (s, c) = Run("Add Clipping Plane");
            Assert.Equal(Guid.Empty.ToString(), One<string>(c, "id"));
            Assert.Empty(RhinoDoc.ActiveDoc.Objects);
        }

        [Fact]
        public void CaseFormatter_SplitsAtSeparators()
        {
            // The text splits into the words XML, http and request. The joined cases re-case each
            // word, while low and UP only change the case of the original text, so they keep the
            // space and the hyphen.
            var (s, c) = Run("Case Formatter", ("T", V("XML http-request")));
            Assert.Equal("xml http-request", One<string>(c, "low"));
            Assert.Equal("XML HTTP-REQUEST", One<string>(c, "UP"));
            Assert.Equal("xmlHttpRequest", One<string>(c, "camel"));
            Assert.Equal("XmlHttpRequest", One<string>(c, "Pascal"));
            Assert.Equal("xml_http_request", One<string>(c, "snake"));
            Assert.Equal("xml-http-request", One<string>(c, "kebab"));

            // Blank text sets no output; a leading or trailing separator gives no empty word.
            Set(s, c, "T", "   ");
            s.Solve();
            Assert.Empty(Session.Items(c, "low"));
            Set(s, c, "T", "foo bar-");
            s.Solve();
            Assert.Equal("foo_bar", One<string>(c, "snake"));
            Set(s, c, "T", "-foo bar");
            s.Solve();
            Assert.Equal("fooBar", One<string>(c, "camel"));
        }

        [Fact]
        public void CleanNumber_FixedEighteenDecimals()
        {
            var (s, c) = Run("Clean Number", ("N", V(1.5e-5)));
            // Eighteen fixed decimals turn 1.5e-5 into "0.000015000000000000": one integer digit,
            // the point and 18 digits, which gives the length of 20 checked next.
            Assert.Equal((0.000015).ToString("0.000000000000000000"), One<string>(c, "N"));
            Assert.Equal(20, One<string>(c, "N").Length);
        }

        [Fact]
        public void ConstructTreeBranch_GroupsItemsByIndex_AndCountsMustMatch()
        {
            // Each item goes to the branch named by its paired index: {0} gets a and b, {1} gets c
            // and d, and {2} gets e. The paths come out in ascending order.
            var (s, c) = Run("Construct Tree Branch", ("BP", V(0, 0, 1, 1, 2)), ("BI", V("a", "b", "c", "d", "e")));
            var tree = Session.Output(c, "TB").VolatileData;
            Assert.Equal(new[] { "{0}", "{1}", "{2}" }, tree.Paths.Select(p => p.ToString()));
            Assert.Equal(new[] { "c", "d" }, tree.get_Branch(new GH_Path(1)).Cast<IGH_Goo>().Select(g => g.ToString()));

            // Only BP is replaced, so it has 2 entries against BI's 5, and the component reports
            // an error instead of building a partial tree.
            Set(s, c, "BP", 0, 1);
            s.Solve();
            Assert.Contains("Error: BP count (2) must match BI count (5).", Session.Messages(c));
            Assert.Empty(Session.Items(c, "TB"));
        }

        [Fact]
        public void CreateMaterial_WiresAFilePathParam_AndUsesColourAsReflection()
        {
            var (s, c) = Run("Create Material", ("C", V(Color.FromArgb(255, 0, 0))), ("R", V(1.7)), ("S", V(0.3)));
            // The file-path parameter is added and wired in a follow-up scheduled solution, not
            // during the first Solve.
            Assert.Equal(1, s.SolveScheduled(1));

            var file = Assert.Single(s.Document.Objects.OfType<Param_FilePath>());
            // The new parameter sits 100 units left of and 30 above the component's pivot.
            Assert.Equal(new PointF(c.Attributes.Pivot.X - 100, c.Attributes.Pivot.Y - 30), file.Attributes.Pivot);
            Assert.Same(file, Assert.Single(Session.Input(c, "TP").Sources));
            var m = One<GH_Material>(c, "M").Value.ToMaterial();
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), m.DiffuseColor.ToArgb());
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), m.ReflectionColor.ToArgb());
            // An R of 1.7 yields a reflectivity of exactly 1.
            Assert.Equal(1, m.Reflectivity);
            Assert.Equal(0.3, m.ReflectionGlossiness);
            Assert.Null(m.BitmapTexture);

            // Expiring the wired parameter re-solves the component with the path. The count that
            // follows shows that the re-solve does not add a second file parameter.
            file.SetPersistentData("tex.png");
            file.ExpireSolution(true);
            Assert.Equal("tex.png", One<GH_Material>(c, "M").Value.ToMaterial().BitmapTexture);
            Assert.Single(s.Document.Objects.OfType<Param_FilePath>());
        }

        [Fact]
        public void CustomRound_RoundsToScope_ZeroGivesNaN()
        {
            // With a scope of 0.25 the values are 1.48, 4.48, -2.4 and 0.5 steps, which come out
            // as 1, 4, -2 and 0 steps, i.e. 0.25, 1.0, -0.5 and 0.0. The half-step 0.125 goes down
            // to 0.
            var (s, c) = Run("Custom Round", ("N", V(0.37, 1.12, -0.6, 0.125)), ("S", V(0.25)));
            Assert.Equal(new[] { 0.25, 1.0, -0.5, 0.0 }, Session.Values<double>(c, "N"));
            Set(s, c, "S", 0.0);
            s.Solve();
            // A zero scope turns every output into NaN instead of raising an error.
            Assert.All(Session.Values<double>(c, "N"), d => Assert.True(double.IsNaN(d)));
        }

        // Outputs of a pulse component over its scheduled solutions, until it stops scheduling.
        private static bool[] Pulses(Session s, GH_Component c)
        {
            // The first output is taken from the solve already done. After that the loop runs one
            // scheduled solution at a time for as long as one is pending. The cap of 100 ends the
            // loop if a component keeps scheduling.
            var seen = new System.Collections.Generic.List<bool> { One<bool>(c, "O") };
            while (seen.Count < 100 && s.SolveScheduled(1) == 1) seen.Add(One<bool>(c, "O"));
            return seen.ToArray();
        }

        [Fact]
        public void Delay_FiresOneTruePulseAfterTheDelay()
        {
            var start = DateTime.Now;
            var (s, c) = Run("Delay", ("T", V(true)), ("S", V(0.1)));
            var o = Pulses(s, c);
            Assert.Equal(1, o.Count(x => x));
            // The pattern checked is: false first, true exactly once on the second-to-last
            // solution, and false on the last, after which nothing more is scheduled.
            Assert.True(o.Length >= 3 && !o[0] && o[o.Length - 2] && !o[o.Length - 1]);
            Assert.True((DateTime.Now - start).TotalSeconds >= 0.1);
        }

        [Fact]
        public void Timer_IsTrueForItsSeconds_AndHoldingTriggerDoesNotRestart()
        {
            var start = DateTime.Now;
            var (s, c) = Run("Timer", ("T", V(true)), ("S", V(0.1)));
            var o = Pulses(s, c);
            // The output stays true for every solution except the final one, which turns false and
            // ends the scheduling.
            Assert.True(o.Length >= 2 && o.Take(o.Length - 1).All(x => x) && !o.Last());
            Assert.True((DateTime.Now - start).TotalSeconds >= 0.1);
            // T is still true here, yet re-expiring gives false and schedules nothing, so a held
            // trigger does not start a second run.
            c.ExpireSolution(true);
            Assert.False(One<bool>(c, "O"));
            Assert.False(s.Document.SolutionScheduled);
        }

        [Fact]
        public void DeleteFiles_DeletesNamedFiles_AndListsTheRest()
        {
            // A GUID-named folder keeps parallel or repeated runs from touching each other's
            // files.
            string dir = Path.Combine(Path.GetTempPath(), "ut-del-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "1.txt"), "a");
            File.WriteAllText(Path.Combine(dir, "2.txt"), "b");
            var (s, c) = Run("Delete Files", ("FP", V(dir)));
            // Without del the files are only listed: both files are in EF.
            Assert.Equal(2, Session.Values<string>(c, "EF").Count);

            s.Feed(c, "del", true);
            // Feed appends, so FP still holds dir. 3.txt does not exist and is skipped without an
            // error, leaving only 2.txt.
            s.Feed(c, "FN", "1.txt", "3.txt");
            s.Solve();
            Assert.Equal(new[] { Path.Combine(dir, "2.txt") }, Session.Values<string>(c, "EF"));
            Assert.False(File.Exists(Path.Combine(dir, "1.txt")));

            // A folder that does not exist surfaces as a solution exception message, not as an
            // empty list.
            Set(s, c, "FP", dir + "-missing");
            s.Solve();
            Assert.Contains(Session.Messages(c), m => m.StartsWith("Error: Solution exception"));
            // The cleanup runs only if every earlier assertion passed.
            Directory.Delete(dir, true);
        }

        [Fact]
        public void FaceMe_PlaneFacesTheCamera_AndFollowsMouseMoves()
        {
            var s = new Session();
            var view = UseView("Top");
            var c = s.Place("FaceMe Plane");
            s.Feed(c, "P", new Point3d(3, 4, 0));
            s.Feed(c, "On", true);
            s.Solve();
            Assert.Equal(new Point3d(0, 0, 100), One<Point3d>(c, "CP"));
            var n = One<Plane>(c, "FP").Normal;
            // The direction from P (3,4,0) to the camera at (0,0,100) is (-3,-4,100), whose length
            // is √(9+16+10000) = √10025. Its components give the expected normal.
            Assert.Equal(-3 / Math.Sqrt(10025), n.X, 9);
            Assert.Equal(100 / Math.Sqrt(10025), n.Z, 9);

            // The camera now sits straight above P at (3,4,50), so the plane must face straight
            // up.
            view.ActiveViewport.SetCameraLocations(Point3d.Origin, new Point3d(3, 4, 50));
            // A mouse move is what makes the component pick up the new camera: it schedules one
            // solution and does not solve at once.
            MouseCallback.RaiseMouseMove(view, MouseButtons.None);
            Assert.Equal(1, s.SolveScheduled(1));
            Near(new Point3d(3, 4, 50), One<Point3d>(c, "CP"));
            Assert.Equal(1, One<Plane>(c, "FP").Normal.Z, 9);

            // Off drops the watcher; with no active view the outputs stay empty.
            Set(s, c, "On", false);
            // With On false and no active view, the later mouse move must schedule nothing and CP
            // must stay empty.
            RhinoDoc.ActiveDoc.Views.ActiveView = null;
            s.Solve();
            MouseCallback.RaiseMouseMove(view, MouseButtons.None);
            Assert.False(s.Document.SolutionScheduled);
            Assert.Empty(Session.Items(c, "CP"));
        }

        [Fact]
        public void FastClosestPoints_NearestPerPoint_InBranchPerItem()
        {
            var s = new Session();
            var c = s.Place("Fast Closest Points");
            // Each query point gets its own branch {0;i} under its source path {0}. (0,0,0) finds
            // indices 0 and 1 at distances 1 and 2; (10,0,0) finds 2 and 1 at distances 1 and 8,
            // listed nearest first.
            s.Feed(c, "P", new GH_Path(0), new Point3d(0, 0, 0), new Point3d(10, 0, 0));
            s.Feed(c, "C", new Point3d(1, 0, 0), new Point3d(2, 0, 0), new Point3d(9, 0, 0));
            s.Feed(c, "N", 2);
            s.Solve();
            var idx = Session.Output(c, "iCP").VolatileData;
            Assert.Equal(new[] { "{0;0}", "{0;1}" }, idx.Paths.Select(p => p.ToString()));
            Assert.Equal(new[] { 0, 1, 2, 1 }, Session.Values<int>(c, "iCP"));
            Assert.Equal(new[] { 1.0, 2, 1, 8 }, Session.Values<double>(c, "D"));
        }

        [Fact]
        public void FastClosestPoints_LargeCloudSearchesTheRTree()
        {
            var s = new Session();
            var c = s.Place("Fast Closest Points");
            s.Feed(c, "P", new Point3d(12.3449, 0, 0), new Point3d(-5, 3, 0));
            // There are 6000 cloud points spaced 0.01 apart along X. 12.3449 lies at 1234.49
            // steps, so the nearest are 1234 (0.0049), 1235 (0.0051) and 1233 (0.0149). (-5,3,0)
            // is nearest to 0, 1 and 2, at √(25+9) = √34 from index 0.
            s.Feed(c, "C", Enumerable.Range(0, 6000).Select(i => (object)new Point3d(i * 0.01, 0, 0)).ToArray());
            s.Feed(c, "N", 3);
            s.Solve();
            Assert.Equal(new[] { 1234, 1235, 1233, 0, 1, 2 }, Session.Values<int>(c, "iCP"));
            Assert.Equal(Math.Sqrt(34), Session.Values<double>(c, "D")[3], 9);
        }

        [Fact]
        public void GoldenPoint_DividesAtPhi()
        {
            var (s, c) = Run("Golden Point", ("A", V(new Point3d(1, 2, 3))), ("B", V(new Point3d(11, 2, 3))));
            var p = One<Point3d>(c, "C");
            // With φ ≈ 1.618, C lies 10/φ ≈ 6.18 from A, at x ≈ 7.18. The next assertion checks
            // that AC/CB equals φ.
            Assert.Equal(1 + 10 / ((1 + Math.Sqrt(5)) / 2), p.X, 9);
            Assert.Equal((1 + Math.Sqrt(5)) / 2, (p.X - 1) / (11 - p.X), 9);
        }

        [Fact]
        public void HideCanvas_HidesTheEditorOnlyWhenTrue()
        {
            var (s, c) = Run("Hide Canvas");
            // With H unset, solving leaves the editor visible.
            Assert.True(Instances.DocumentEditor.Visible);
            s.Feed(c, "H", true);
            s.Solve();
            Assert.False(Instances.DocumentEditor.Visible);
            // Shown again so later tests do not run with the editor hidden.
            Instances.DocumentEditor.Show();
        }

        [Fact]
        public void IfValueChanged_PulsesTrueOnceOnAChange()
        {
            var (s, c) = Run("If Value Changed", ("V", V(1, 2, 3)));
            // The first solve has nothing to compare against and reports false.
            Assert.False(One<bool>(c, "C"));
            Set(s, c, "V", 1, 2, 4);
            s.Solve();
            Assert.True(One<bool>(c, "C"));
            // The true pulse lasts one solution: the follow-up scheduled solve turns it back to
            // false.
            Assert.Equal(1, s.SolveScheduled(1));
            Assert.False(One<bool>(c, "C"));
            Set(s, c, "V", 1, 2, 4);
            s.Solve();
            Assert.False(One<bool>(c, "C"));
            // A shorter list with the same leading values still counts as a change.
            Set(s, c, "V", 1, 2);
            s.Solve();
            Assert.True(One<bool>(c, "C"));
        }

        [Fact]
        public void InterpolateColor_LinearBetweenEvenStops_DropsOutOfRange()
        {
            // The three colours sit at t = 0, 0.5 and 1. t = 0.25 is halfway from black to white,
            // 127.5, shown as 128. t = 0.75 is halfway from white to red, (255,128,128). 1.2 is
            // out of range and is dropped, and 1.0 is red.
            var (s, c) = Run("Interpolate Color", ("C", V(Color.Black, Color.White, Color.FromArgb(255, 0, 0))), ("t", V(0.25, 0.75, 1.2, 1.0)));
            Assert.Equal(new[] { "128,128,128", "255,128,128", "255,0,0" }, Session.Values<Color>(c, "C").Select(x => $"{x.R},{x.G},{x.B}"));

            // A single colour gives no stops to blend between, so the output is empty.
            Set(s, c, "C", Color.Black);
            s.Solve();
            Assert.Empty(Session.Items(c, "C"));
        }

        [Fact]
        public void Mouse_CursorOnTheConstructionPlane()
        {
            var (s, c) = Run("Mouse");
            // Before T is set, the output holds the origin and L is false.
            Assert.Equal(Point3d.Origin, One<Point3d>(c, "P"));
            Assert.False(One<bool>(c, "L"));

            var view = UseView("Top");
            view.ActiveViewport.SetCameraLocations(new Point3d(5, 5, 0), new Point3d(5, 5, 100));
            var cur = Cursor.Position;
            // The rectangle puts the cursor 500 px from the left and 300 px from the top of an
            // 800×600 view: 100 px right of the centre and level with it. So Y stays 5, and 100 px
            // of 0.09 adds 9 to x = 5, giving 14.
            view.ScreenRectangle = new Rectangle(cur.X - 500, cur.Y - 300, 800, 600);
            Set(s, c, "T", true);
            s.Solve();
            // 100 px right of the centre; a pixel is 2·100·tan(atan(18/50))/800 = 0.09 units.
            Near(new Point3d(14, 5, 0), One<Point3d>(c, "P"));
            Assert.False(One<bool>(c, "R"));
        }

        [Fact]
        public void MouseBlocker_CancelsOnlyTheBlockedButtons()
        {
            var (s, c) = Run("Mouse Buttons Blocker", ("L", V(true)), ("M", V(true)));
            var view = RhinoDoc.ActiveDoc.Views.ActiveView;
            // A true return means the mouse-down was cancelled: the left and middle buttons are
            // blocked, and the right button passes.
            Assert.True(MouseCallback.RaiseMouseDown(view, MouseButtons.Left));
            Assert.True(MouseCallback.RaiseMouseDown(view, MouseButtons.Middle));
            Assert.False(MouseCallback.RaiseMouseDown(view, MouseButtons.Right));

            // Both flags are cleared before a single Solve, after which the left button is no
            // longer cancelled.
            Set(s, c, "L", false);
            Set(s, c, "M", false);
            s.Solve();
            Assert.False(MouseCallback.RaiseMouseDown(view, MouseButtons.Left));
        }

        [Fact]
        public void NumberAnalyzer_Statistics()
        {
            // For 1,2,2,3,4 the mean is 2.4. The deviations -1.4, -0.4, -0.4, 0.6 and 1.6 give
            // summed squares of 5.2, so the population variance is 1.04. Summed cubes are 1.44 and
            // summed fourth powers are 10.576, and Kurt is the excess kurtosis, hence the −3.
            var (s, c) = Run("Number Analyzer", ("V", V(1.0, 2.0, 2.0, 3.0, 4.0)));
            double N(string nick) => One<double>(c, nick);
            Assert.Equal(2.4, N("Avg"), 9);
            Assert.Equal(1.04, N("Var"), 9);
            Assert.Equal(Math.Sqrt(1.04), N("StdDev"), 9);
            Assert.Equal(1.44 / 5 / Math.Pow(1.04, 1.5), N("Skew"), 9);
            Assert.Equal(10.576 / 5 / (1.04 * 1.04) - 3, N("Kurt"), 9);
            Assert.Equal(new[] { 1.0, 4, 2, 2, 2, 3, 1, 3 }, new[] { N("Min"), N("Max"), N("Mode"), N("Med"), N("Q1"), N("Q3"), N("IQR"), N("Rng") });
            // The mode 2 appears at indices 1 and 2, and both are reported.
            Assert.Equal(new[] { 1, 2 }, Session.Values<int>(c, "MIdx"));
            // There are ten bins over [1,4], each 0.3 wide: 1 falls in bin 0, 2 in bin 3, 3 in bin
            // 6, and the maximum 4 in the last bin.
            Assert.Equal(new[] { 1.0, 0, 0, 2, 0, 0, 1, 0, 0, 1 }, Session.Values<double>(c, "Hist"));
            Assert.Equal(4, Session.Output(c, "VTree").VolatileData.PathCount);

            // Equal values give zero variance, and the component returns a skew of 0 and a
            // kurtosis of −3 instead of dividing by zero.
            Set(s, c, "V", 5.0, 5.0);
            s.Solve();
            Assert.Equal(-3, N("Kurt"));
            Assert.Equal(0, N("Skew"));
        }

        [Fact]
        public void ReflectionPoint_MirrorsInThePlane()
        {
            // The plane through (1,0,0) with a +Z normal is z = 0, so only z changes sign.
            var (s, c) = Run("Reflection Point", ("P", V(new Point3d(3, 4, 5))), ("Pl", V(new Plane(new Point3d(1, 0, 0), Vector3d.ZAxis))));
            Near(new Point3d(3, 4, -5), One<Point3d>(c, "P"));
        }

        [Fact]
        public void RefreshAll_WiresAButton_WhosePressRecomputesEveryObject()
        {
            var s = new Session();
            var golden = s.Place("Golden Point");
            s.Feed(golden, "A", new Point3d(0, 0, 0));
            s.Feed(golden, "B", new Point3d(10, 0, 0));
            var c = s.Place("RefreshAll");
            s.Solve();
            // The button is created and wired in the scheduled solution after the first Solve.
            Assert.Equal(1, s.SolveScheduled(1));
            var button = Assert.Single(s.Document.Objects.OfType<GH_ButtonObject>());
            Assert.Equal(new PointF(c.Attributes.Pivot.X - 150, c.Attributes.Pivot.Y - 11), button.Attributes.Pivot);
            Assert.Same(button, Assert.Single(Session.Input(c, "B").Sources));

            // Data changed without expiring shows only after the press.
            var a = (Param_GenericObject)Session.Input(golden, "A").Sources[0];
            // Editing persistent data without expiring the parameter leaves Golden Point's cached
            // result in place, so the next Solve still gives Y = 0.
            a.PersistentData.Clear();
            a.PersistentData.Append(new GH_Point(new Point3d(10, 10, 0)), new GH_Path(0));
            s.Solve();
            Assert.Equal(0, One<Point3d>(golden, "C").Y);
            // A press followed by a release, each expiring the button, is what triggers the
            // refresh.
            foreach (bool down in new[] { true, false })
            {
                button.ButtonDown = down;
                button.ExpireSolution(true);
            }
            Assert.Equal(1, s.SolveScheduled(1));
            // With A at (10,10,0) and B at (10,0,0), Y = 10 − 10/φ = 10/φ², which equals 10/(1+φ)
            // since φ² = φ + 1.
            Assert.Equal(10 / (1 + (1 + Math.Sqrt(5)) / 2), One<Point3d>(golden, "C").Y, 9);
        }

        [Fact]
        public void Scissors_FiveHingedPairsWithRoundedOutlines()
        {
            var (s, c) = Run("Scissors");
            var lines = Session.Output(c, "SSl").VolatileData;
            var outlines = Session.Values<Curve>(c, "SS");
            // Each of the five branches holds one hinged pair, and there are two outlines per
            // pair.
            Assert.Equal(5, lines.PathCount);
            Assert.Equal(10, outlines.Count);
            Assert.True(Session.Values<Curve>(c, "SSl")[0].TryGetPolyline(out Polyline pl));
            // Arms of 10 turned ±27° about the hinge, shifted so the tips meet the X axis.
            Assert.Equal(15.159, pl[1].X, 3);
            Assert.Equal(0, pl[1].Y, 9);
            Assert.Equal(20, pl.Length, 9);
            // Each outline: the offsets at ±1 (outer 20 + 72° arc, inner 20 − 2·tan 36°) and two half-circle caps.
            double expected = 20 + 0.4 * Math.PI + 20 - 2 * Math.Tan(0.2 * Math.PI) + 2 * Math.PI;
            Assert.All(outlines, o => { Assert.True(o.IsClosed); Assert.Equal(expected, o.GetLength(), 1); });
        }

        [Fact]
        public void TextSearch_CaseInsensitiveContains()
        {
            // "apple" matches "Apple pie" and "PINEAPPLE" regardless of case. The empty string and
            // "banana" do not match, and F is true when any entry matches.
            var (s, c) = Run("Text Search", ("T", V("Apple pie", "banana", "PINEAPPLE", "")), ("K", V("apple")));
            Assert.True(One<bool>(c, "F"));
            Assert.Equal(new[] { "Apple pie", "PINEAPPLE" }, Session.Values<string>(c, "M"));
            Set(s, c, "K", "kiwi");
            s.Solve();
            Assert.False(One<bool>(c, "F"));
            Assert.Empty(Session.Items(c, "M"));
        }

        [Fact]
        public void UnitChanger_SetsModelUnits_ScalingObjectsWhenAsked()
        {
            var s = new Session();
            var doc = RhinoDoc.ActiveDoc;
            var id = doc.Objects.AddPoint(new Point3d(1000, 0, 0), new ObjectAttributes());
            var c = s.Place("Unit Changer");
            s.Feed(c, "UI", 13);
            s.Solve();
            // Solving with only UI set changes the model units but leaves the point where it is.
            Assert.Equal(UnitSystem.Millimeters, doc.ModelUnitSystem);

            s.Feed(c, "R", true);
            s.Feed(c, "Sc", true);
            s.Solve();
            Assert.Equal(UnitSystem.Meters, doc.ModelUnitSystem);
            // With scaling on, the point at 1000 mm becomes 1 m, so the geometry keeps its
            // physical size.
            Assert.Equal(1, ((Rhino.Geometry.Point)doc.Objects.Single(o => o.Id == id).Geometry).Location.X, 9);

            Set(s, c, "UI", 99);
            s.Solve();
            Assert.Equal(UnitSystem.Angstroms, doc.ModelUnitSystem);
        }

        [Fact]
        public void ValueListControler_RefillsTheWiredList_KeepingSelectionByPosition()
        {
            var s = new Session();
            // The list starts with two items, and the second one is selected.
            var list = s.Place(new GH_ValueList());
            list.ListItems.Add(new GH_ValueListItem("x", "5"));
            list.ListItems.Add(new GH_ValueListItem("y", "6") { Selected = true });
            var c = s.Place("Value List Controler");
            Session.Input(c, "<").AddSource(list);
            s.Feed(c, "INames", "Red", "Green", "Blue");
            s.Feed(c, "IValues", "1", "2", "3");
            s.Solve();
            // Up to two scheduled solutions are allowed, but only one runs, which means the refill
            // does not keep rescheduling.
            Assert.Equal(1, s.SolveScheduled(2));

            Assert.Equal(new[] { "Red=1", "Green=2", "Blue=3" }, list.ListItems.Select(i => i.Name + "=" + i.Expression));
            // Selection follows position, so index 1 stays selected even though the names and
            // values are new.
            Assert.Equal(new[] { false, true, false }, list.ListItems.Select(i => i.Selected));
            Assert.Equal(GH_ParamWireDisplay.faint, Session.Input(c, "<").WireDisplay);

            // Unequal counts leave the list as it is.
            s.Feed(c, "INames", "Cyan");
            s.Solve();
            Assert.Equal(3, list.ListItems.Count);
        }

        [Fact]
        public void WirelessGate_SendsTheTreeToAParamBesideIt()
        {
            var s = new Session();
            var c = s.Place("WirelessGate");
            s.Feed(c, "S", true);
            s.Feed(c, "D", new GH_Path(0), 1, 2, 3);
            s.Feed(c, "D", new GH_Path(1), "a");
            s.Solve();
            // The wireless target parameter is created in the follow-up scheduled solution.
            Assert.Equal(1, s.SolveScheduled(1));

            var target = s.Document.Objects.OfType<Param_GenericObject>().Single(p => p.Name == "Wireless Output");
            Assert.Equal("PKparam 0", One<string>(c, "Nick"));
            // The target is placed 80 units to the right of the gate, level with it.
            Assert.Equal(new PointF(c.Attributes.Pivot.X + 80, c.Attributes.Pivot.Y), target.Attributes.Pivot);
            // The paths and the mixed item types reach the target unchanged.
            Assert.Equal(new[] { "{0}", "{1}" }, target.VolatileData.Paths.Select(p => p.ToString()));
            Assert.Equal(new[] { "1", "2", "3", "a" }, target.VolatileData.AllData(false).Select(g => g.ToString()));

            // A second gate gets the next name; a gate switched off passes nothing on.
            var c2 = s.Place("WirelessGate");
            s.Feed(c2, "D", 7);
            s.Solve();
            s.SolveScheduled(1);
            Assert.Equal("PKparam 1", One<string>(c2, "Nick"));
            Assert.Equal(0, s.Document.Objects.OfType<Param_GenericObject>().Single(p => p.NickName == "PKparam 1").VolatileDataCount);

            // Removing the target and then re-solving the gate gives a warning, not an exception.
            s.Document.RemoveObjects(new IGH_DocumentObject[] { target }, false);
            c.ExpireSolution(true);
            Assert.Contains("Warning: Target parameter not found.", Session.Messages(c));
        }

        [Fact]
        public void Zoom_MovesTheCameraAlongItsDirection()
        {
            var s = new Session();
            var view = UseView("Top");
            var c = s.Place("Zoom to");
            s.Feed(c, "P", new Point3d(10, 10, 0));
            s.Solve();
            // With R unset, only P is fed and the Top camera stays at its default position.
            Assert.Equal(new Point3d(0, 0, 100), view.ActiveViewport.CameraLocation);

            s.Feed(c, "R", true);
            s.Feed(c, "D", 50.0);
            s.Solve();
            Near(new Point3d(10, 10, 0), view.ActiveViewport.CameraTarget);
            // The Top view looks down −Z, so with R set the target moves to P and the camera sits
            // D = 50 back along the view direction, directly above it.
            Near(new Point3d(10, 10, 50), view.ActiveViewport.CameraLocation);
        }
    }
}
