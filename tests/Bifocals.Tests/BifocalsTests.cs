/*
 * Drives the Bifocals component inside a GhRun Session: the tests place components, solve, and
 * check the GH_Group labels Bifocals adds to the document, each named after the one component it
 * holds. The helpers send a double-click or a context-menu click as the canvas would, and Labels
 * reads every group's nick name, so groups made by the user are counted too. Each test starts its
 * own Session.
 */
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using GH_IO.Serialization;
using GhRun;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using Xunit;

namespace Bifocals.Tests
{
    public class BifocalsTests
    {
        /// <summary>
        /// Places Polygon by Area before Bifocals and solves once, so Bifocals has one other
        /// component to label; the tuple holds the session, that component and Bifocals in that
        /// order.
        /// </summary>
        private static (Session, GH_Component, GH_Component) Setup()
        {
            var s = new Session();
            var other = s.Place("Polygon by Area");
            var bifocals = s.Place("Bifocals");
            s.Solve();
            return (s, other, bifocals);
        }

        /// <summary>
        /// Sends a double-click with an empty mouse event through the component's attributes on the
        /// process-wide active canvas; a first double-click turns an active Bifocals off.
        /// </summary>
        private static GH_ObjectResponse DoubleClick(GH_Component c) =>
            c.Attributes.RespondToMouseDoubleClick(Instances.ActiveCanvas, new GH_CanvasMouseEvent());

        /// <summary>
        /// Builds the component's context menu and clicks the item with exactly that text; Single
        /// throws, failing the test, when there is none or more than one.
        /// </summary>
        private static void Click(GH_Component c, string item)
        {
            var menu = new ContextMenuStrip();
            c.AppendMenuItems(menu);
            menu.Items.OfType<ToolStripMenuItem>().Single(i => i.Text == item).PerformClick();
        }

        /// <summary>
        /// Sorted so the tests can compare label sets without depending on the order the groups
        /// were added.
        /// </summary>
        private static string[] Labels(Session s) => s.Document.Objects.OfType<GH_Group>().Select(g => g.NickName).OrderBy(n => n).ToArray();

        [Fact]
        public void Bifocals_LabelsTheComponentBesideIt()
        {
            var (s, other, bifocals) = Setup();

            var groups = s.Document.Objects.OfType<GH_Group>().ToList();
            var group = Assert.Single(groups);
            Assert.Equal("Polygon by Area", group.NickName);
            Assert.Equal(new[] { other.InstanceGuid }, group.ObjectIDs);
            // Compared as ARGB integers, so alpha 0 must match as well as red 100, green 150 and
            // blue 75.
            Assert.Equal(Color.FromArgb(0, 100, 150, 75).ToArgb(), group.Colour.ToArgb());
            Assert.Equal("Active", bifocals.Message);
        }

        [Fact]
        public void Bifocals_DoubleClickDeactivatesAndClearsLabels()
        {
            var (s, other, bifocals) = Setup();

            Assert.Equal(GH_ObjectResponse.Handled, DoubleClick(bifocals));
            Assert.Equal("Inactive", bifocals.Message);
            Assert.Empty(Labels(s));

            // with a second document on the active canvas, the labels still go from their own
            var (s2, _, b2) = Setup();
            // This session is not kept; it is only made after s2 so that b2's double-click must
            // still find the labels in s2's document.
            new Session();
            DoubleClick(b2);
            Assert.Empty(Labels(s2));
        }

        [Fact]
        public void Bifocals_ExceptionInputSkipsThatName()
        {
            var s = new Session();
            s.Place("Polygon by Area");
            var bifocals = s.Place("Bifocals");
            // Fed before the first Solve, so the exception name is already in place when Bifocals
            // first labels.
            s.Feed(bifocals, "E", "Polygon by Area");
            s.Solve();

            // Only the parameter that feeds E is labelled: the named component is skipped.
            Assert.DoesNotContain("Polygon by Area", Labels(s));
        }

        [Fact]
        public void Bifocals_DefaultExceptionsOffLabelsItselfToo()
        {
            var (s, other, bifocals) = Setup();
            // There is no Solve after the click: turning the default exceptions off relabels at
            // once, and Bifocals itself gets a label.
            Click(bifocals, "Use Default Exceptions");

            Assert.Equal(new[] { "Bifocals", "Polygon by Area" }, Labels(s));
        }

        [Fact]
        public void Bifocals_WriteAndReadKeepTheState()
        {
            var (s, other, bifocals) = Setup();
            DoubleClick(bifocals);
            var chunk = new GH_LooseChunk();
            Assert.True(bifocals.Write(chunk));
            // Write stores the active flag under isActive, false after the double-click.
            Assert.False(chunk.GetBoolean("isActive"));

            // A fresh instance made by reflection starts active; Read of the chunk must bring back
            // the inactive state and its message.
            var copy = (GH_Component)System.Activator.CreateInstance(bifocals.GetType());
            Assert.Equal("Active", copy.Message);
            Assert.True(copy.Read(chunk));
            Assert.Equal("Inactive", copy.Message);
        }

        [Fact]
        public void Bifocals_LabelsLaterObjects_AndClearsLabelsWhenDeleted()
        {
            var s = new Session();
            s.Place("Golden Point");
            var bifocals = s.Place("Bifocals");
            s.Solve();
            // Placed after the Solve: its label must appear without solving again.
            s.Place("Case Formatter");
            Assert.Equal(new[] { "Case Formatter", "Golden Point" }, Labels(s));

            // Removing Bifocals itself must take away every label group it made.
            s.Document.RemoveObjects(new IGH_DocumentObject[] { bifocals }, false);
            Assert.Empty(Labels(s));
        }

        [Fact]
        public void Bifocals_ClearOff_KeepsLabelsWhenInactive_AndStopsLabelling()
        {
            var s = new Session();
            s.Place("Golden Point");
            var bifocals = s.Place("Bifocals");
            s.Solve();
            Click(bifocals, "Clear Labels when Inactive");
            DoubleClick(bifocals);
            s.Place("Case Formatter");

            Assert.Equal("Inactive", bifocals.Message);
            // With clearing off, deactivating keeps Golden Point's label, and Case Formatter,
            // placed afterwards, gets none.
            Assert.Equal(new[] { "Golden Point" }, Labels(s));
        }

        [Fact]
        public void Bifocals_LabelJoinsTheUserGroup_AndLoneGroupMemberIsSkipped()
        {
            var s = new Session();
            var golden = s.Place("Golden Point");
            var caseFmt = s.Place("Case Formatter");
            var round = s.Place("Custom Round");
            var user = new GH_Group { NickName = "mine" };
            user.AddObject(caseFmt.InstanceGuid);
            user.AddObject(golden.InstanceGuid);
            var lone = new GH_Group { NickName = "note" };
            lone.AddObject(round.InstanceGuid);
            s.Document.AddObject(user, false);
            s.Document.AddObject(lone, false);
            s.Place("Bifocals");
            s.Solve();

            var label = s.Document.Objects.OfType<GH_Group>().Single(g => g.NickName == "Golden Point");
            // The label joins the user group that already holds Golden Point; Custom Round, the
            // only member of note, gets no label, so the sorted names are the two labels and the
            // two user groups.
            Assert.Contains(label.InstanceGuid, user.ObjectIDs);
            Assert.Equal(new[] { "Case Formatter", "Golden Point", "mine", "note" }, Labels(s));
        }
    }
}
