/*
 * Splits a mesh into strips that grow outward, ring by ring, from seed faces. Each strip is output
 * as a mesh, and the region's open boundary at each strip break is output as polylines. Each pass
 * of the loop adds the neighbours of the faces on the growing region's boundary (all of them, or
 * each with a seeded 50% chance) and then rebuilds the region mesh. When the pass counter reaches
 * a running total of the step widths, the faces gained since the last break are copied into a new
 * strip. Growth stops once the region holds every face reachable from the seeds, as counted
 * beforehand by CountReachableFaces, and the last partial strip is then flushed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

namespace Parakeet
{
    public class MeshStriper : GH_Component
    {
        public MeshStriper()
          : base("Mesh Peeler I", "MPeel I",
              "Peels a Mesh based on Geodesic distances",
              "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            var defaultSteps = new List<int>() { 2, 4 };
            var defaultFaces = new List<int>() { 0 };
            pManager.AddMeshParameter("Mesh", "M", "Mesh", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Face Indices", "FI", "List of Face Indices that peeling starts from",
                                                            GH_ParamAccess.list, defaultFaces);
            pManager.AddIntegerParameter("Steps", "S", "Numbers to denote Step (width) for each strip", 
                                                            GH_ParamAccess.list, defaultSteps);
            pManager.AddBooleanParameter("Variable width", "V", "if 'false' ,randomly peeling", GH_ParamAccess.item, true);
            pManager.AddIntegerParameter("Seed", "S", "Seed: an Integer Number for Shuffling", GH_ParamAccess.item,5);

        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("dM", "M", "discreted (peeled) Mesh", GH_ParamAccess.list);
            pManager.AddCurveParameter("dP", "P", "discreted Pattern", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            Mesh inMesh = new Mesh();
            List<int> faceIndices = new List<int>();
            // inMesh is still empty at this point, so this entry is 0.
            faceIndices.Add((int)(inMesh.Faces.Count*0.5));
            List<int> inSteps = new List<int>();
            bool flag = true;
            int seed = 5;

            if (!DA.GetData(0, ref inMesh)) return;
            if (!DA.GetDataList(1, faceIndices)) return;
            if (!DA.GetDataList(2, inSteps)) return;
            if (!DA.GetData(3, ref flag)) return;
            if (!DA.GetData(4, ref seed)) return;

            // An empty step list falls back to the widths 4 and 2.
            if (inSteps.Count < 1)
            {
                inSteps.Add(4);
                inSteps.Add(2);
            }

            // Step widths are repeated until there are at least 10000 of them and are then turned
            // into running totals, which are the pass numbers at which a strip is cut. Example:
            // steps 2 and 4 give 2, 6, 8, 12, 14 and so on, so the first strip collects passes 0
            // to 2 and later strips alternate between four and two passes.
            var steps = new List<int>();
            while (steps.Count < 10000) steps.AddRange(inSteps);
            var rangeVals = new List<int>();
            int rangeVal = 0;
            foreach (var val in steps)
            {
                rangeVal = rangeVal + val;
                rangeVals.Add(rangeVal);
            }

            //remove doulbs from face indices list
            var indices = faceIndices.Distinct().ToList();

            //clone given mesh several times
            var cloneMesh = inMesh.DuplicateMesh();
            // cloneMesh keeps the full face list for lookups, cloneMesh1 becomes the growing
            // region, and dupMesh is the strip buffer. Clearing faces keeps the vertex list, so
            // faces copied from cloneMesh still index valid vertices.
            var cloneMesh1 = inMesh.DuplicateMesh();
            var dupMesh = cloneMesh.DuplicateMesh();

            //Create two lists to capture peeled Curves and Meshes
            var peeledCurves = new List<Polyline>();
            var peeledMeshes = new List<Mesh>();

            //store the index of every face in a list
            var faceIndicesList = new List<int>();
            for (int f = 0; f < cloneMesh.Faces.Count; f++) faceIndicesList.Add(f);

            #region Pre-Peering
            //set Lists Which save every indices 
            var indexList = new List<int>();
            // indexIntList gathers the neighbours found in one pass, and getPastList holds the
            // region's faces as they were at the last strip break.
            var indexIntList = new List<int>();
            var getPastList = new List<int>();

            // indexList holds the region's face indices and starts with the distinct seeds.
            indexList.AddRange(indices);

            // The region mesh starts empty and is refilled from indexList after each pass.
            cloneMesh1.Faces.Clear();
            // A fixed seed makes random peeling repeat exactly for the same inputs.
            var rand = new Random(seed);
            // bias counts passes and is compared against the running totals.
            var bias = 0;

            // Stops once every face that the seeds can reach by adjacency has been collected.
            int reachableCount = cloneMesh.Faces.Count == 0 ? 0 : CountReachableFaces(cloneMesh, indexList);
            while (cloneMesh1.Faces.Count < reachableCount)
            {
                #region pre-peeling
                //Add all adjacent Faces indices to indexList And cloneMesh
                for (int k = 0; k < indexList.Count; k++)
                {
                    if (flag)
                    {
                        // The region mesh is rebuilt in indexList order, so its face k is input
                        // face indexList[k]. Only faces on the region's boundary, those with a
                        // naked edge, spread to their neighbours.
                        if (cloneMesh1.Faces.HasNakedEdges(k)) indexIntList.AddRange(cloneMesh.Faces.AdjacentFaces(indexList[k]));
                    }
                    else if (!flag)
                    {
                        if (cloneMesh1.Faces.HasNakedEdges(k))
                        {
                            var adjFaces = new List<int>();
                            adjFaces.AddRange(cloneMesh.Faces.AdjacentFaces(indexList[k]));
                            foreach (var face in adjFaces)
                            {
                                // Next(0, 2) returns 0 or 1, so each neighbour is kept with a
                                // probability of one half per pass; a neighbour that is skipped
                                // can still be added in a later pass.
                                if (rand.Next(0, 2) > 0) indexIntList.Add(face);
                            }
                        }
                    }
                }

                //Get Integer Values && Make them distinct
                indexList.AddRange(indexIntList);
                // Distinct keeps first occurrences in their original order, so earlier faces keep
                // their positions and the index-to-face correspondence used above still holds.
                indexList = indexList.Distinct().ToList();
                #endregion

                #region Capturing Each Step

                #region Extract Perimeters
                //get the naked edges of the peeled region as perimeters
                cloneMesh1.Faces.Clear();
                foreach (var v1 in indexList) cloneMesh1.Faces.AddFace(cloneMesh.Faces[v1]);

                if (rangeVals.Contains(bias))
                {
                    if (!cloneMesh1.IsClosed)
                    {
                        // A closed region has no naked edges and adds nothing here. Otherwise the
                        // whole current boundary of the region is recorded, not just the boundary
                        // of the new strip.
                        peeledCurves.AddRange(cloneMesh1.GetNakedEdges());
                    }

                    // The strip is the set of faces gained since the previous break.
                    var index1 = indexList.Except(getPastList).ToList();

                    dupMesh.Faces.Clear();
                    for (int j = 0; j < index1.Count; j++) dupMesh.Faces.AddFace(cloneMesh.Faces[index1[j]]);

                    // A copy is stored because dupMesh is cleared and reused for the next strip.
                    if (dupMesh.IsValid) peeledMeshes.Add(dupMesh.DuplicateMesh());

                    dupMesh.Faces.Clear();

                    getPastList.Clear();
                    // This snapshot marks the start of the next strip.
                    getPastList.AddRange(indexList);
                }

                #endregion

                // The final, partial strip is flushed when the region covers every reachable face,
                // even if no step boundary was reached.
                if (cloneMesh1.Faces.Count == reachableCount)
                {
                    var index1 = indexList.Except(getPastList).ToList();
                    dupMesh.Faces.Clear();
                    for (int j = 0; j < index1.Count; j++) dupMesh.Faces.AddFace(cloneMesh.Faces[index1[j]]);
                    if (dupMesh.IsValid) peeledMeshes.Add(dupMesh.DuplicateMesh());

                    dupMesh.Faces.Clear();
                    getPastList.Clear();
                    getPastList.AddRange(indexList);
                }

                //clear for next loop
                indexIntList.Clear();
                #endregion
                // The counter moves on even in passes where no strip is cut, so break points stay
                // tied to pass numbers.
                bias++;
            }
            #endregion

            DA.SetDataList(0, peeledMeshes);
            DA.SetDataList(1, peeledCurves);
            
        }
        /// <summary>
        /// Runs a breadth-first search over face adjacency from the seeds. The HashSet admits each
        /// face once, so each face is queued once, and the count includes the seeds. Example: on a
        /// mesh made of two separate pieces with seeds in only one, only that piece's faces are
        /// counted, so the growth loop can end without reaching the other piece.
        /// </summary>
        private static int CountReachableFaces(Mesh mesh, IEnumerable<int> seeds)
        {
            var seen = new HashSet<int>(seeds);
            var queue = new Queue<int>(seen);
            while (queue.Count > 0)
            {
                foreach (var adj in mesh.Faces.AdjacentFaces(queue.Dequeue()))
                    if (seen.Add(adj)) queue.Enqueue(adj);
            }
            return seen.Count;
        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources.rsz_102;

        /// <summary>
        /// Places the component in the fourth section of its panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        /// <summary>
        /// Saved definitions identify the component by this GUID, so it must stay unchanged.
        /// </summary>
        public override Guid ComponentGuid => new Guid("7e393665-0ed1-4c6c-aab6-89b009388b3a");
    }
}
