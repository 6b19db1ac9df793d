/*
 * Finds a closed tour through the input points, starting at a chosen index. A greedy walk is made
 * with a 2D k-d tree that repeatedly moves to an unvisited point returned by a neighbour query.
 * The tour is then shortened by 2-opt segment reversals over a precomputed 3D distance matrix. The
 * neighbour search uses only X and Y, while the 2-opt step and the reported length use full 3D
 * distances. The outputs are the polyline, its total length including the return leg, and the
 * visit order, whose first index is repeated at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Accord.Collections;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class TSP : GH_Component
    {
        public TSP() : base("Travelling Salesman", "TSP",
            "Solves the Traveling Salesman Problem (TSP) ",
            "Parakeet", "Pattern Generation") { }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "Pts", "Points to visit", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Start Index", "I", "Index of the starting point", GH_ParamAccess.item, 0);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Path", "P", "Optimized polyline path", GH_ParamAccess.item);
            pManager.AddNumberParameter("Length", "L", "Total length of path", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Indices", "I", "Visit order as indices of input points", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA) {
            // Check Time limit and if expires active 'return'
            ArabesquePattern.Time TimeLimit = new ArabesquePattern.Time();
            if (!TimeLimit.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TimeLimit.GetMessage());
                return;
            }
            var points = new List<Point3d>();
            int startIndex = 0;
            if (!DA.GetDataList(0, points)) return;
            if (!DA.GetData(1, ref startIndex)) return;
            // Fewer than two points produce no output.
            if (points.Count < 2) return;

            if (points.Count == 0)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Point list is empty.");
                return;
            }

            // Wraps any index into range; for example, with 5 points, -1 becomes ((-1%5)+5)%5 = 4
            // and 7 becomes 2.
            startIndex = (startIndex % points.Count + points.Count) % points.Count;
            int n = points.Count;

            var visited = new HashSet<int>();
            var pathIndices = new List<int>();

            var kdTree = new KDTree<int>(dimensions: 2);
            for (int i = 0; i < n; i++)
                kdTree.Add(new double[] { points[i].X, points[i].Y }, i);

            int current = startIndex;
            visited.Add(current);
            pathIndices.Add(current);

            while (visited.Count < n)
            {
                // Each query asks for all n neighbours, so an unvisited point is always among
                // them, and the loop ends once every index has been added.
                var neighbors = kdTree.Nearest(new double[] { points[current].X, points[current].Y }, n);
                foreach (var node in neighbors)
                {
                    int nearestIndex = node.Node.Value;
                    if (!visited.Contains(nearestIndex))
                    {
                        visited.Add(nearestIndex);
                        pathIndices.Add(nearestIndex);
                        current = nearestIndex;
                        break;
                    }
                }
            }

            // Close the loop
            pathIndices.Add(pathIndices[0]);
            // The closed list has n+1 entries. TwoOpt never moves the first or last entry, so the
            // tour still starts and ends at the start index.
            pathIndices = TwoOpt(pathIndices, points);

            var finalPoints = new List<Point3d>();
            foreach (int i in pathIndices)
                finalPoints.Add(points[i]);

            DA.SetData(0, new Polyline(finalPoints));
            DA.SetData(1, ComputePathLength(finalPoints));
            DA.SetDataList(2, pathIndices);
        }

        /// <summary>
        /// Sums the distances between consecutive points; because the list is closed, this includes
        /// the leg back to the start.
        /// </summary>
        private double ComputePathLength(List<Point3d> pts)
        {
            double total = 0;
            for (int i = 0; i < pts.Count - 1; i++)
                total += pts[i].DistanceTo(pts[i + 1]);
            return total;
        }
        /// <summary>
        /// Repeats passes until a pass makes no swap. Each i from 1 to count-3 runs in parallel and
        /// scans k up to count-2, comparing edges (i-1,i) and (k,k+1) against (i-1,k) and (i,k+1).
        /// A swap is made when the change in length is below -1e-6. The gain is checked again
        /// inside the lock, because another iteration may already have replaced path. Break stops
        /// higher i values from starting once an improvement is found.
        /// </summary>
        private List<int> TwoOpt(List<int> path, List<Point3d> pts)
        {
            bool improved = true;
            int count = path.Count;

            // Precompute distance matrix
            double[,] dist = new double[pts.Count, pts.Count];
            for (int i = 0; i < pts.Count; i++)
                for (int j = 0; j < pts.Count; j++)
                    dist[i, j] = pts[i].DistanceTo(pts[j]);

            while (improved)
            {
                improved = false;

                object lockObj = new object();
                System.Threading.Tasks.Parallel.For(1, count - 2, (i, state) =>
                {
                    for (int k = i + 1; k < count - 1; k++)
                    {
                        double before = -dist[path[i - 1], path[i]] - dist[path[k], path[k + 1]];
                        double after = dist[path[i - 1], path[k]] + dist[path[i], path[k + 1]];

                        if (before + after < -1e-6)
                        {
                            lock (lockObj)
                            {
                                if (dist[path[i - 1], path[k]] + dist[path[i], path[k + 1]]
                                    - dist[path[i - 1], path[i]] - dist[path[k], path[k + 1]] < -1e-6)
                                {
                                    path = TwoOptSwap(path, i, k);
                                    improved = true;
                                }
                            }
                            state.Break();
                        }
                    }
                });
            }

            return path;
        }

        /// <summary>
        /// Returns a new list with the entries from i to k (inclusive) reversed; for example,
        /// [0,1,2,3,4,0] with i=1 and k=3 becomes [0,3,2,1,4,0].
        /// </summary>
        private List<int> TwoOptSwap(List<int> path, int i, int k)
        {
            List<int> newPath = new List<int>();
            newPath.AddRange(path.GetRange(0, i));

            List<int> reversed = path.GetRange(i, k - i + 1);
            reversed.Reverse();
            newPath.AddRange(reversed);

            newPath.AddRange(path.GetRange(k + 1, path.Count - k - 1));
            return newPath;
        }

        protected override System.Drawing.Bitmap Icon =>
            Properties.Resources.tsp;
        public override GH_Exposure Exposure => GH_Exposure.quarternary;
        /// <summary>
        /// This GUID identifies the component in saved definitions, so it must stay fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("F64C6664-C614-490F-939A-3F0E0A0E6A2D");
    }
}
