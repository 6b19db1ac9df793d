/*
 * Checks host rules through "Golden Point" and "Polygon by Area". Item inputs repeat the shorter
 * list, and branches pair by path, with outputs keeping those paths. Integers and numbers convert
 * both ways while text fails, and feeding an input again makes the next Solve recompute.
 */
using System.Linq;
using GhRun;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using Xunit;

namespace Parakeet.Tests
{
    // The host's rules that every job rests on, tried through real components.
    public class RuntimeRulesTests
    {
        private static readonly double Phi = (1 + System.Math.Sqrt(5)) / 2;

        [Fact]
        public void ItemInputs_LongestListRepeatsTheShorterList()
        {
            var s = new Session();
            var c = s.Place("Golden Point");
            s.Feed(c, "A", new Point3d(0, 0, 0), new Point3d(0, 10, 0), new Point3d(0, 20, 0));
            s.Feed(c, "B", new Point3d(10, 0, 0));
            s.Solve();

            var pts = Session.Values<Point3d>(c, "C");
            // B's single point is repeated for all three A points, and everything stays in one
            // branch {0}.
            Assert.Equal(3, pts.Count);
            Assert.Equal(10 / Phi, pts[0].X, 9);
            // For A = (0,20,0) and B = (10,0,0), Y = 20 − 20/Φ = 20/Φ², which equals 20/(1 + Φ)
            // since Φ² = Φ + 1.
            Assert.Equal(20 / (1 + Phi), pts[2].Y, 9);
            Assert.Equal(new[] { new GH_Path(0) }, Session.Output(c, "C").VolatileData.Paths);
        }

        [Fact]
        public void Branches_MatchByIndexAndOutputsKeepTheirPaths()
        {
            var s = new Session();
            var c = s.Place("Golden Point");
            // A gets two branches, {0;1} with one point and {0;2} with two; B's lone point pairs
            // with each of them.
            s.Feed(c, "A", new GH_Path(0, 1), new Point3d(0, 0, 0));
            s.Feed(c, "A", new GH_Path(0, 2), new Point3d(0, 0, 5), new Point3d(0, 0, 6));
            s.Feed(c, "B", new Point3d(10, 0, 0));
            s.Solve();

            var data = Session.Output(c, "C").VolatileData;
            Assert.Equal(new[] { new GH_Path(0, 1), new GH_Path(0, 2) }, data.Paths);
            Assert.Single(data.get_Branch(new GH_Path(0, 1)));
            Assert.Equal(2, data.get_Branch(new GH_Path(0, 2)).Count);
        }

        [Fact]
        public void IntegerIsReadAsNumber_AndNumberAsInteger()
        {
            var s = new Session();
            var c = s.Place("Polygon by Area");
            s.Feed(c, "A", new GH_Integer(20));
            s.Feed(c, "S", new GH_Number(6.0));
            s.Solve();

            Assert.True(Session.Values<Curve>(c, "P").Single().TryGetPolyline(out Polyline pl));
            // Six sides plus the repeated closing point, so the integer area and the number of
            // sides were both read across types.
            Assert.Equal(7, pl.Count);
        }

        [Fact]
        public void TextThatIsNoNumber_GivesConversionErrorAndNoResult()
        {
            var s = new Session();
            var c = s.Place("Polygon by Area");
            s.Feed(c, "A", "twenty");
            s.Solve();

            Assert.Contains(Session.Messages(c), m => m.StartsWith("Error: Data conversion failed from Text to Number"));
            Assert.DoesNotContain(Session.Items(c, "P"), g => g != null);
        }

        [Fact]
        public void FeedingAgainExpiresAndResolves()
        {
            var s = new Session();
            var c = s.Place("Polygon by Area");
            s.Solve();
            var first = Session.Values<Curve>(c, "P").Single().GetLength();
            s.Feed(c, "A", 80.0);
            s.Solve();

            // Perimeter grows with the square root of area, so a doubled length means A = 80 is
            // four times the area of the first solve.
            Assert.Equal(2 * first, Session.Values<Curve>(c, "P").Single().GetLength(), 6);
        }
    }
}
