using System.Linq;
using System.Windows.Forms;
using GhRun;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using Xunit;

namespace Bifocals.Tests
{
    public class BifocalsJobTests
    {
        private static void DoubleClick(GH_Component c) =>
            c.Attributes.RespondToMouseDoubleClick(Instances.ActiveCanvas, new GH_CanvasMouseEvent(c.Attributes.Pivot, MouseButtons.Left));

        private static string[] Labels(Session s) => s.Document.Objects.OfType<GH_Group>().Select(g => g.NickName).OrderBy(n => n).ToArray();

        [Fact]
        public void Bifocals_LabelsLaterObjects_AndClearsLabelsWhenDeleted()
        {
            var s = new Session();
            s.Place("Golden Point");
            var bifocals = s.Place("Bifocals");
            s.Solve();
            s.Place("Case Formatter");
            Assert.Equal(new[] { "Case Formatter", "Golden Point" }, Labels(s));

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
            var menu = new ContextMenuStrip();
            bifocals.AppendMenuItems(menu);
            menu.Items.OfType<ToolStripMenuItem>().Single(i => i.Text == "Clear Labels when Inactive").PerformClick();
            DoubleClick(bifocals);
            s.Place("Case Formatter");

            Assert.Equal("Inactive", bifocals.Message);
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
            Assert.Contains(label.InstanceGuid, user.ObjectIDs);
            Assert.Equal(new[] { "Case Formatter", "Golden Point", "mine", "note" }, Labels(s));
        }
    }
}
