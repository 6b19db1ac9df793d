using System.Drawing;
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
    }
}
