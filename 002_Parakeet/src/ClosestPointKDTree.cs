/*
 * Finds the N nearest cloud points for every query point and returns them in three parallel trees:
 * points, cloud indexes and distances. The RTree is filled with each cloud point, using its list
 * index as the id. Each query point gets its own output branch: its input path with its position
 * in the branch appended. Clouds of 5000 points or fewer are searched by sorting all distances.
 * Larger clouds use RTree sphere searches whose radius keeps doubling until enough points fall
 * inside.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using Parakeet.Properties;

namespace Parakeet
{
    public class ClosestPointKDTree : GH_Component
    {
        public ClosestPointKDTree()
          : base("Fast Closest Points", "FCPs+",
              "Finds N closest points per input point. Preserves the input tree path — one output branch per input point.",
              "Parakeet", "Util") { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "P", "Query points (tree structure is preserved in output)", GH_ParamAccess.tree);
            pManager.AddPointParameter("Cloud", "C", "Point cloud to search within", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Number", "N", "Number of closest points to find per query point", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Closest Points", "CP", "Closest points — one branch per input point", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Indexes", "iCP", "Indexes of closest points in the Cloud — one branch per input point", GH_ParamAccess.tree);
            pManager.AddNumberParameter("Distances", "D", "Distances to closest points — one branch per input point", GH_ParamAccess.tree);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time Time = new ArabesquePattern.Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }

            GH_Structure<GH_Point> ptTree = new GH_Structure<GH_Point>();
            List<Point3d> cloud = new List<Point3d>();
            int n = 1;

            if (!DA.GetDataTree(0, out ptTree)) return;
            if (!DA.GetDataList(1, cloud)) return;
            if (!DA.GetData(2, ref n)) return;

            // Stops with a warning, because the radius seeding below needs at least one cloud
            // point.
            if (cloud.Count == 0)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Cloud is empty.");
                return;
            }

            // Clamping lets the doubling search below end, since it can never collect more ids
            // than the cloud holds. For example, N = 10 with 3 cloud points gives n = 3.
            n = Math.Min(n, cloud.Count);

            RTree tree = new RTree();
            // The id is the list index, so search hits map straight back to cloud entries and to
            // the iCP output.
            for (int i = 0; i < cloud.Count; i++)
                tree.Insert(cloud[i], i);

            DataTree<Point3d> closestPts = new DataTree<Point3d>();
            DataTree<int> closestIdx = new DataTree<int>();
            DataTree<double> dists = new DataTree<double>();

            foreach (GH_Path path in ptTree.Paths)
            {
                System.Collections.IList branch = ptTree.get_Branch(path);

                for (int b = 0; b < branch.Count; b++)
                {
                    GH_Point ghpt = branch[b] as GH_Point;
                    // Items that are not points are skipped and get no output branch.
                    if (ghpt == null) continue;
                    Point3d pt = ghpt.Value;

                    // For example, input path {0;2} and b = 1 give the output path {0;2;1}.
                    GH_Path outPath = path.AppendElement(b);

                    List<int> found = new List<int>();

                    if (cloud.Count <= 5000)
                    {
                        found = Enumerable.Range(0, cloud.Count)
                            .OrderBy(j => pt.DistanceTo(cloud[j]))
                            .Take(n)
                            .ToList();
                    }
                    else
                    {
                        // The seed radius is twice the distance to the nearest of the first 100
                        // cloud points, plus 1e-6. The tiny extra keeps the radius above zero when
                        // the query point sits on a cloud point. A nearest distance of 3.0 gives
                        // 6.000001.
                        double radius = pt.DistanceTo(cloud[Enumerable.Range(0, Math.Min(cloud.Count, 100))
                            .OrderBy(j => pt.DistanceTo(cloud[j])).First()]) * 2 + 1e-6;

                        // Each pass clears the results and searches again with a doubled radius.
                        // Passes repeat until at least n ids are found.
                        while (found.Count < n)
                        {
                            found.Clear();
                            tree.Search(new Sphere(pt, radius), delegate (object sender, RTreeEventArgs e)
                            {
                                found.Add(e.Id);
                            });
                            radius *= 2;
                        }

                        // The sphere can hold more than n points, so the hits are sorted by
                        // distance and trimmed to n.
                        found = found.OrderBy(j => pt.DistanceTo(cloud[j])).Take(n).ToList();
                    }

                    // All three outputs share the same path and nearest-first order, so item k in
                    // each tree describes the same match.
                    foreach (int idx in found)
                    {
                        closestPts.Add(cloud[idx], outPath);
                        closestIdx.Add(idx, outPath);
                        dists.Add(pt.DistanceTo(cloud[idx]), outPath);
                    }
                }
            }

            DA.SetDataTree(0, closestPts);
            DA.SetDataTree(1, closestIdx);
            DA.SetDataTree(2, dists);
        }

        protected override System.Drawing.Bitmap Icon => Resources.ClosestPoint_KDtree;

        public override Guid ComponentGuid => new Guid("4EA2C731-8F5B-4D3A-A7E1-6B0C9D2F5E38");
    }
}
