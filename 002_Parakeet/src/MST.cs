/*
 * Builds a minimum spanning tree over a list of points using Prim's algorithm and outputs its
 * edges as lines. SolveInstance first calls ClosestPoints with num equal to the point count, so
 * each point gets the indices of all points from an Accord KD tree. It then grows the tree from
 * point 0. Each pass scans the lists of every point already in the tree, picks the shortest link
 * to a point outside it, records that link as a line and moves the point into the tree. Passes
 * continue until no point is left outside, giving one line per point after the first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Special;
using Accord.Collections;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class MST : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the MST class.
        /// </summary>
        public MST()
          : base("Minimum Spacing Tree", "MST",
              "Generates a Minimum Spanning Tree,\nA minimum spanning tree (MST) or minimum weight spanning tree is a network that connects all the vertices together, without any cycles and with the minimum possible total edge length ",
              "Parakeet", "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Base Points", "P", "Points to Create Network", GH_ParamAccess.list);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddLineParameter("Minimum Spanning Tree","MST","Minimum Spacing Tree",GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {


            Time timeCheck = new Time();
            // When TimeChecking returns false, the Time object's message becomes a warning and the
            // output stays empty.
            if (!timeCheck.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timeCheck.GetMessage());
                return;
            }

            //Inputs
            List<Point3d> BasePoints = new List<Point3d>();
            // A missing input stops the solve with no output.
            if (!DA.GetDataList(0, BasePoints)) { return; }

           
            // TreeIndex holds points already joined, in the order they joined; UnTreeIndex holds
            // the rest, and the while loop runs until it is empty.
            List<int> TreeIndex = new List<int>();
            List<int> UnTreeIndex = new List<int>();
            for (int i = 0; i < BasePoints.Count; i++)
            {
                UnTreeIndex.Add(i);
            }
            List<Line> lines = new List<Line>();
            int result = 0;
            int start = 0;
            // Point 0 seeds the tree, so every edge search starts from it; with distinct distances
            // the finished tree is the same whatever the seed.
            TreeIndex.Add(0);
            UnTreeIndex.RemoveAt(0);
            // Each point considers every point, nearest first, from the KD tree; the first of
            // those is normally the point itself, which the inner loop skips by starting at 1.
            int k = BasePoints.Count;
            List<List<int>> index = new List<List<int>>();
            List<List<Point3d>> pts = new List<List<Point3d>>();
            // With num equal to the point count, each list holds every point, so any point outside
            // the tree appears in the list of every tree point.
            ClosestPoints(BasePoints, BasePoints, k, out pts, out index);
            while (UnTreeIndex.Count > 0)
            {
                // dis is reset on each pass. The search keeps the smallest distance from a tree
                // point (result) to a non-tree point (start). Example: for (0,0), (3,0) and
                // (10,0), pass one joins point 1 to point 0 at distance 3. Pass two compares 0 to
                // 2 at 10 with 1 to 2 at 7 and joins point 2 to point 1.
                double dis = double.MaxValue;
                for (int i = 0; i < TreeIndex.Count; i++)
                {
                    for (int j = 1; j < index[TreeIndex[i]].Count; j++)
                    {
                        // Contains is a linear scan of the tree, so each pass costs about tree
                        // size times point count checks.
                        if (!TreeIndex.Contains(index[TreeIndex[i]][j]))
                        {
                            double d = BasePoints[TreeIndex[i]].DistanceTo(BasePoints[index[TreeIndex[i]][j]]);
                            if (d < dis)
                            {
                                dis = d;
                                result = TreeIndex[i];
                                start = index[TreeIndex[i]][j];
                            }
                        }
                    }
                }
                // The line runs from the newly joined point to the tree point it attaches to.
                lines.Add(new Line(BasePoints[start], BasePoints[result]));
                TreeIndex.Add(start);
                UnTreeIndex.Remove(start);
            }
            DA.SetDataList(0, lines);
        }

        /// <summary>
        /// Builds an Accord KD tree over Cloud whose node values are the Cloud indices. For each
        /// point of Pts it asks for the num nearest nodes. It returns, per query point, their
        /// indices and the matching Cloud points in the order the KD tree hands them back.
        /// </summary>
        public void ClosestPoints(List<Point3d> Pts, List<Point3d> Cloud, int num, out List<List<Point3d>> OpPts, out List<List<int>> OpInds)
        {
            //Data tree
            DataTree<Point3d> cp = new DataTree<Point3d>();

            List<List<int>> ind = new List<List<int>>();
            List<List<Point3d>> pt = new List<List<Point3d>>();

            double[][] P = new double[Pts.Count][];
            for (int i = 0; i < Pts.Count; i++)
            {
                P[i] = new double[3] { Pts[i].X, Pts[i].Y, Pts[i].Z };
                pt.Add(new List<Point3d>());
                ind.Add(new List<int>());
            }

            double[][] C = new double[Cloud.Count][];

            for (int i = 0; i < Cloud.Count; i++)
                C[i] = new double[3] { Cloud[i].X, Cloud[i].Y, Cloud[i].Z };

            //Create KD tree
            int[] CloudIndicies = Enumerable.Range(0, Cloud.Count).ToArray();
            KDTree<int> data = KDTree.FromData<int>(C, CloudIndicies, false);


            for (int i = 0; i < P.Length; i++)
            {
                GH_Path myPath = new GH_Path(i);

                KDTreeNodeCollection<KDTreeNode<int>> nearests = data.Nearest(P[i], num);

                List<double[]> pos = new List<double[]>();

                for (int j = 0; j < nearests.Count; j++)
                {
                    KDTreeNode<int> node = nearests[j].Node;
                    pos.Add(node.Position);
                }
                for (int i2 = 0; i2 < pos.Count; i2++)
                {
                    KDTreeNode<int> node = nearests[i2].Node;
                    // node.Value is the Cloud index stored when the tree was built, which maps
                    // each node back to the input list.
                    int value = node.Value;
                    ind[i].Add(value);
                    pt[i].Add(Cloud[value]);
                }
            }

            OpPts = pt;
            OpInds = ind;
        }
        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.MST1;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("54a1fc05-d9c6-4a86-9561-ac79d8cf52e6"); }
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quarternary; }
        }
    }
}
