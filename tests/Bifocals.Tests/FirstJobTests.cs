using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using GH_IO.Serialization;
using GhRun;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using Xunit;

namespace Bifocals.Tests
{
    public class FirstJobTests
    {
        private static (Session, GH_Component, GH_Component) Setup()
        {
            var s = new Session();
            var other = s.Place("Polygon by Area");
            var bifocals = s.Place("Bifocals");
            s.Solve();
            return (s, other, bifocals);
        }

        [Fact]
        public void Bifocals_LabelsTheComponentBesideIt()
        {
            var (s, other, bifocals) = Setup();

            var groups = s.Document.Objects.OfType<GH_Group>().ToList();
            var group = Assert.Single(groups);
            Assert.Equal("Polygon by Area", group.NickName);
            Assert.Equal(new[] { other.InstanceGuid }, group.ObjectIDs);
            Assert.Equal(Color.FromArgb(0, 100, 150, 75).ToArgb(), group.Colour.ToArgb());
            Assert.Equal("Active", bifocals.Message);
        }

        [Fact]
        public void Bifocals_DoubleClickDeactivatesAndClearsLabels()
        {
            var (s, other, bifocals) = Setup();

            var response = bifocals.Attributes.RespondToMouseDoubleClick(Instances.ActiveCanvas,
                new GH_CanvasMouseEvent(bifocals.Attributes.Pivot, MouseButtons.Left));

            Assert.Equal(Grasshopper.GUI.Canvas.GH_ObjectResponse.Handled, response);
            Assert.Equal("Inactive", bifocals.Message);
            Assert.Empty(s.Document.Objects.OfType<GH_Group>());
        }
    

        [Fact]
        public void Bifocals_ExceptionInputSkipsThatName()
        {
            var s = new Session();
            s.Place("Polygon by Area");
            var bifocals = s.Place("Bifocals");
            s.Feed(bifocals, "E", "Polygon by Area");
            s.Solve();

            // Only the parameter that feeds E is labelled: the named component is skipped.
            Assert.DoesNotContain(s.Document.Objects.OfType<GH_Group>(), g => g.NickName == "Polygon by Area");
        }

        [Fact]
        public void Bifocals_DefaultExceptionsOffLabelsItselfToo()
        {
            var (s, other, bifocals) = Setup();
            var menu = new ContextMenuStrip();
            bifocals.AppendMenuItems(menu);
            menu.Items.OfType<ToolStripMenuItem>().Single(i => i.Text == "Use Default Exceptions").PerformClick();

            var names = s.Document.Objects.OfType<GH_Group>().Select(g => g.NickName).OrderBy(n => n);
            Assert.Equal(new[] { "Bifocals", "Polygon by Area" }, names);
        }

        [Fact]
        public void Bifocals_WriteAndReadKeepTheState()
        {
            var (s, other, bifocals) = Setup();
            bifocals.Attributes.RespondToMouseDoubleClick(Instances.ActiveCanvas,
                new GH_CanvasMouseEvent(bifocals.Attributes.Pivot, MouseButtons.Left));
            var chunk = new GH_LooseChunk("Bifocals");
            Assert.True(bifocals.Write(chunk));
            Assert.False(chunk.GetBoolean("isActive"));

            var copy = (GH_Component)System.Activator.CreateInstance(bifocals.GetType());
            Assert.Equal("Active", copy.Message);
            Assert.True(copy.Read(chunk));
            Assert.Equal("Inactive", copy.Message);
        }
    }
}
