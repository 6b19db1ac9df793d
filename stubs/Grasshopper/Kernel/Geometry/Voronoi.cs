// Stand-in for Grasshopper's Voronoi solver (Grasshopper.Kernel.Geometry.Voronoi): the host can't
// be had here. Cells come from NetTopologySuite's Voronoi diagram, clipped to the outline; there
// is one cell per node, in node order (an empty cell for a node outside the outline).
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.Geometries;
using NetTopologySuite.Triangulate;
using NtsGeometry = NetTopologySuite.Geometries.Geometry;
using Rhino.Geometry;

namespace Grasshopper.Kernel.Geometry.Voronoi
{
    public class Cell2
    {
        internal readonly List<Node2> Nodes = new List<Node2>();
        public Polyline ToPolyline()
        {
            var pts = Nodes.Select(n => new Point3d(n.X, n.Y, 0)).ToList();
            if (pts.Count > 0) pts.Add(pts[0]);
            return new Polyline(pts);
        }
    }

    public static class Solver
    {
        public static List<Cell2> Solve_BruteForce(Node2List nodes, IEnumerable<Node2> outline)
        {
            var gf = new GeometryFactory();
            var ring = outline.Select(n => new Coordinate(n.X, n.Y)).ToList();
            ring.Add(ring[0]);
            NtsGeometry boundary = gf.CreatePolygon(ring.ToArray());
            if (!boundary.IsValid) boundary = boundary.Buffer(0);
            var cells = new Dictionary<(double, double), NtsGeometry>();
            var sites = nodes.Items.Select(n => new Coordinate(n.X, n.Y)).ToList();
            if (sites.Select(c => (c.X, c.Y)).Distinct().Count() == 1)
                cells[(sites[0].X, sites[0].Y)] = boundary;
            else if (sites.Count > 1)
            {
                var env = new Envelope(boundary.EnvelopeInternal);
                foreach (var c in sites) env.ExpandToInclude(c);
                env.ExpandBy(env.Width + env.Height + 1);
                var builder = new VoronoiDiagramBuilder { ClipEnvelope = env };
                builder.SetSites(sites);
                var diagram = builder.GetDiagram(gf);
                for (int g = 0; g < diagram.NumGeometries; g++)
                {
                    var poly = diagram.GetGeometryN(g);
                    var site = (Coordinate)poly.UserData;
                    cells[(site.X, site.Y)] = poly.Intersection(boundary);
                }
            }
            var res = new List<Cell2>();
            foreach (var n in nodes.Items)
            {
                var cell = new Cell2();
                if (cells.TryGetValue((n.X, n.Y), out var geom) && geom is Polygon p && !p.IsEmpty)
                {
                    var shell = p.Shell.Coordinates.Take(p.Shell.NumPoints - 1).ToList();
                    if (NetTopologySuite.Algorithm.Orientation.IsCCW(p.Shell.CoordinateSequence) == false) shell.Reverse();
                    cell.Nodes.AddRange(shell.Select(c => new Node2(c.X, c.Y)));
                }
                res.Add(cell);
            }
            return res;
        }
    }
}
