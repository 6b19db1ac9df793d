/*
 * Builds the connectivity of a set of lines. Endpoints closer than 1e-6 merge into shared nodes,
 * lines repeated in either direction are dropped, and four trees of indices relate nodes and
 * edges. SolveInstance first fills nodes, edges and pointMap through TryAddPoint and TryAddLine.
 * It then builds per-edge node pairs and per-node edge lists in one pass, and derives edge-to-edge
 * and node-to-node adjacency from the per-node lists. Every pointMap lookup goes through
 * GetNearest because the map's comparer hashes exact coordinates. The solve ends with an error
 * when the time check fails and otherwise reports its runtime in the component message.
 */
using Accord;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;


namespace Parakeet
{
    public class NetworkTopology : GH_Component
    {
        public NetworkTopology()
          : base("Network Topology", "Network Topology",
              "Retrieves full topology of a network of Lines",
              "Parakeet", "Curve")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddLineParameter("Lines", "L", "Network of Lines", GH_ParamAccess.list);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Nodes", "N", "Network Nodes as Points", GH_ParamAccess.list);
            pManager.AddLineParameter("Edges", "E", "Network edges as Lines", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Point | Point Topology", "PP", "For each Point, Indices of Points connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Point | Line Topology", "PL", "For each Point, Indices of Lines connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Line | Point Topology", "LP", "For each Line, Indices of Points connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Line | Line Topology", "LL", "For each Line, Indices of Lines connecting to it", GH_ParamAccess.tree);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            //Time checking
            var Ttime = new ArabesquePattern.Time();
            // The solve proceeds only when TimeChecking returns true; otherwise its message is
            // posted as an error and no outputs are set.
            if (!Ttime.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Ttime.GetMessage());
                return;
            }

            var sw = Stopwatch.StartNew();

            // 1) Input
            List<Line> lines = new List<Line>();
            if (!DA.GetDataList(0, lines)) return;

            // 2) Tolerance
            double tol = 1e-6;

            // 3) Containers
            List<Point3d> nodes = new List<Point3d>();
            List<Line> edges = new List<Line>();

            // The comparer's Equals uses the tolerance but its hash uses exact coordinates, so
            // lookups pass the stored node itself, found by GetNearest, rather than a nearby
            // point.
            var pointMap = new Dictionary<Point3d, int>(new Point3dComparer(tol));

            foreach (var l in lines)
            {
                TryAddPoint(l.From, nodes, pointMap, tol);
                TryAddPoint(l.To, nodes, pointMap, tol);
                // Edges keep the input line coordinates, not the merged node positions, so their
                // endpoints are matched back to nodes below.
                TryAddLine(l, edges, tol);
            }

            // output base geometry
            DA.SetDataList(0, nodes);
            DA.SetDataList(1, edges);

            // ---------- P | L and L | P ----------
            var PL = new DataTree<int>(); // (Point, Line)
            var LP = new DataTree<int>(); // (Line, Point)

            var pointToLineList = new Dictionary<int, List<int>>();

            for (int i = 0; i < edges.Count; i++)
            {
                var l = edges[i];

                int p0 = pointMap[GetNearest(nodes, l.From, tol)];
                int p1 = pointMap[GetNearest(nodes, l.To, tol)];

                // Branch {i} of PL holds the two node indices of edge i, and branch {p} of LP
                // holds every edge meeting node p. Example: edges 0 (0,0)-(1,0) and 1 (1,0)-(1,1)
                // give nodes 0, 1, 2, PL {0}:[0,1] {1}:[1,2], and LP {1}:[0,1].
                PL.Add(p0, new GH_Path(i));
                PL.Add(p1, new GH_Path(i));

                LP.Add(i, new GH_Path(p0));
                LP.Add(i, new GH_Path(p1));

                // A zero-length edge has p0 equal to p1 and is listed twice under that node.
                if (!pointToLineList.ContainsKey(p0)) pointToLineList[p0] = new List<int>();
                if (!pointToLineList.ContainsKey(p1)) pointToLineList[p1] = new List<int>();

                pointToLineList[p0].Add(i);
                pointToLineList[p1].Add(i);
            }

            // ---------- L | L ----------
            var LL = new DataTree<int>();

            for (int i = 0; i < edges.Count; i++)
            {
                var l = edges[i];

                int p0 = pointMap[GetNearest(nodes, l.From, tol)];
                int p1 = pointMap[GetNearest(nodes, l.To, tol)];

                var neighborsLines = new HashSet<int>();

                if (pointToLineList.ContainsKey(p0))
                    neighborsLines.UnionWith(pointToLineList[p0]);

                if (pointToLineList.ContainsKey(p1))
                    neighborsLines.UnionWith(pointToLineList[p1]);

                // The set merges the edge lists of both end nodes without repeats, and skipping i
                // drops the edge itself; in the example LL {0}:[1] and {1}:[0].
                foreach (var nb in neighborsLines)
                {
                    if (nb == i) continue;

                    LL.Add(nb, new GH_Path(i));
                }
            }

            // ---------- P | P ----------
            var PP = new DataTree<int>();

            for (int i = 0; i < nodes.Count; i++)
            {
                var neighbors = new HashSet<int>();

                if (pointToLineList.ContainsKey(i))
                {
                    foreach (var lineIndex in pointToLineList[i])
                    {
                        var l = edges[lineIndex];

                        int p0 = pointMap[GetNearest(nodes, l.From, tol)];
                        int p1 = pointMap[GetNearest(nodes, l.To, tol)];

                        // A self-loop adds no neighbour, and the set keeps a node reached twice
                        // only once; in the example node 1 gets [0,2].
                        if (p0 == i && p1 != i) neighbors.Add(p1);
                        if (p1 == i && p0 != i) neighbors.Add(p0);
                    }
                }

                // Every node gets a branch, even one left empty, so branch indices line up with
                // the Nodes output.
                PP.AddRange(neighbors.ToArray(), new GH_Path(i));
            }

            // output topology
            DA.SetDataTree(2, PP);
            DA.SetDataTree(3, LP);
            DA.SetDataTree(4, PL);
            DA.SetDataTree(5, LL);

            sw.Stop();
            Message = $"Time: {sw.ElapsedMilliseconds} ms";

        }


        // ---------- Point utilities ----------

        void TryAddPoint(Point3d pt, List<Point3d> list, Dictionary<Point3d, int> map, double tol)
        {
            // Scans every stored node for each endpoint, so building the list costs about nodes
            // times endpoints comparisons; the first point stored within tolerance wins and later
            // near points are discarded.
            foreach (var p in list)
            {
                if (p.DistanceToSquared(pt) < tol * tol)
                    return;
            }
            // The new index is keyed by the point exactly as given, which is the value GetNearest
            // later returns for any point within tolerance of it.
            map[pt] = list.Count;
            list.Add(pt);
        }

        // ---------- Line utilities ----------

        void TryAddLine(Line line, List<Line> list, double tol)
        {
            foreach (var e in list)
            {
                // Lines match when both endpoints agree within tolerance in the same or the
                // reversed order, so A-B and B-A count as one edge.
                if ((e.From.DistanceToSquared(line.From) < tol * tol &&
                     e.To.DistanceToSquared(line.To) < tol * tol) ||
                    (e.From.DistanceToSquared(line.To) < tol * tol &&
                     e.To.DistanceToSquared(line.From) < tol * tol))
                    return;
            }
            list.Add(line);
        }
        //--------------Nearestpt-----------

        Point3d GetNearest(List<Point3d> list, Point3d pt, double tol)
        {
            // Returns the first stored node within tolerance, which is the exact key held in
            // pointMap; pt itself comes back only for a point that was never added.
            foreach (var p in list)
            {
                if (p.DistanceToSquared(pt) < tol * tol)
                    return p;
            }
            return pt;
        }



        // ---------- Point equality with tolerance ----------

        public class Point3dComparer : IEqualityComparer<Point3d>
        {
            private readonly double tol;

            public Point3dComparer(double tolerance)
            {
                tol = tolerance;
            }

            public bool Equals(Point3d a, Point3d b)
                => a.DistanceToSquared(b) < tol * tol;

            /// <summary>
            /// XOR of exact coordinate hashes: points equal within tolerance but not identical
            /// seldom share a hash, so lookups match reliably only with a stored node's exact
            /// coordinates.
            /// </summary>
            public int GetHashCode(Point3d p)
                => p.X.GetHashCode() ^ p.Y.GetHashCode() ^ p.Z.GetHashCode();
        }


        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.Network;
            }
        }

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("42a1b820-43b0-412a-84fb-4c49994c17a1"); }
        }

    }
}
