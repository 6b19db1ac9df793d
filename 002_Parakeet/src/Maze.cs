using static Parakeet.ArabesquePattern;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Special;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Rhino;
using System.Drawing;

namespace Parakeet
{
    /// <summary>
    /// Carves a perfect maze over mesh faces by random depth-first backtracking and outputs the
    /// mesh edges that remain as walls.
    /// </summary>
    public class Maze : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Maze class.
        /// </summary>
        public Maze()
          : base("Maze", "Maze",
              "Generates a Perfect Maze (Based on Backtracking Algorithm) Based on a Given Mesh",
              "Parakeet", "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Base Mesh", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Seed", "S", "Seed", GH_ParamAccess.item, 10);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddLineParameter("Maze Pattern", "MP", "Maze Pattern", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time Ticks = new Time();
            if (!Ticks.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Ticks.GetMessage());
                return;
            }

            //Inputs 
            Mesh BasseMsh = new Mesh();
            int Sd = 20;


            if (!DA.GetData(0, ref BasseMsh)) { return; }     //base Mesh
            if (!DA.GetData(1, ref Sd)) { return; }           //Seed


            // Rhino Variables and General Variables 
            List<int> Stk = new List<int>();
            List<int> Vst = new List<int>();
            List<int> Uvst = new List<int>();
            List<int> iBndr = new List<int>();
            List<Line> Edg = new List<Line>();
            List<Line> fLines = new List<Line>();
            List<int> RmEdg = new List<int>();

            List<List<int>> AdjF;           // 0. Face Adjacencies for each Mesh Face

            // Random seeded with Sd, so the same mesh and seed always give the same maze.
            Random YA;                      // 3. Pseudo-RNG with an Input Seed
            int cF; int tF;                 // 4. Current Face ID and Temporary Face ID              


            //1.--------------------------------------- Topology Edges ----------
            for (int e = 0; e < BasseMsh.TopologyEdges.Count; e++)
            {
                Edg.Add(BasseMsh.TopologyEdges.EdgeLine(e));            //find Geometery of the Line
                RmEdg.Add(e);                                           // Add Edg Index
            }

            //2.-------------------------------- Face Adjanceies---------
            for (int u = 0; u < BasseMsh.Faces.Count; u++)
            {
                Uvst.Add(u);                                       // Add Face to List of Unvisited Faces Index
            }

            AdjF = new List<List<int>>();                               // 0. Face Adjacencies for each Mesh Face
            for (int h = 0; h < BasseMsh.Faces.Count; h++)
            {
                AdjF.Add(new List<int>());                              // A list of Faces for each Mesh Face
            }

            for (int g = 0; g < BasseMsh.Faces.Count; g++)
            {
                // Each adjacency list is consumed as the walk advances. Faces are removed from it,
                // so it cannot be reused after the loop.
                AdjF[g].AddRange(BasseMsh.Faces.AdjacentFaces(g));        // Find AdjFaces
            }

            //3.----------------------------------- Seed and Pseudo-RNG
            YA = new Random(Sd);                                        // Pseudo-RNG with an Input Seed

            // The walk always starts at face 0, so an empty mesh gives an empty output.
            cF = 0; tF = 0;                                        //4. Current Face ID and Temporary Face ID
            Stk.Add(cF); Vst.Add(cF);
            Uvst.Remove(cF);                                            //5. Adding Current face to Visited list Vst and Stk            

            //6.------------Main Loop of the code and Backtracking Algorithm
            while (Uvst.Count > 0)
            {
                if (AdjF[cF].Count > 0)
                {
                    int Nb = AdjF[cF][YA.Next(0, AdjF[cF].Count)];             // Select a Random Adjacency (Neighbour).

                    for (int s = 0; s < AdjF[cF].Count; s++)
                    {
                        // Removing the current face from all its neighbours' lists stops the walk
                        // from coming back into it through another face.
                        AdjF[AdjF[cF][s]].Remove(cF);               // Remove Current Face from Adjacent Faces Neighbours
                    }

                    AdjF[cF].Remove(Nb);
                    Stk.Add(Nb);
                    // A neighbour that was already visited only has one of its entries removed
                    // from Vst, and no wall is knocked down. Only a newly reached face opens a
                    // passage.
                    if (!Vst.Remove(Nb))
                    {
                        //Remove the edge shared by the current face and the neighbour
                        for (int n = 0; n < Edg.Count; n++)
                        {
                            // Only edges with exactly two faces are checked. Boundary edges and
                            // non-manifold edges are never removed, so the mesh outline stays as a
                            // wall.
                            if (BasseMsh.TopologyEdges.GetConnectedFaces(n).Length > 1 && BasseMsh.TopologyEdges.GetConnectedFaces(n).Length < 3)
                            {
                                if (BasseMsh.TopologyEdges.GetConnectedFaces(n)[0] == cF && BasseMsh.TopologyEdges.GetConnectedFaces(n)[1] == Nb ||
                                    BasseMsh.TopologyEdges.GetConnectedFaces(n)[0] == Nb && BasseMsh.TopologyEdges.GetConnectedFaces(n)[1] == cF)
                                {
                                    RmEdg[n] = -1;
                                }
                            }
                        }
                    }
                    cF = Nb;                                           // Assing New Cuurent Face
                    Vst.Add(cF);
                    Uvst.Remove(cF);
                }
                else
                                    if (AdjF[cF].Count == 0)
                {
                    // AdjF[cF] is empty here, so this loop never runs. The dead end simply falls
                    // back to the previous face on the stack.
                    for (int s = 0; s < AdjF[cF].Count; s++)
                    {
                        AdjF[AdjF[cF][s]].Remove(cF);               // Remove Current Face from Adjacent Faces Neighbours
                    }

                    Stk.RemoveAt(Stk.Count - 1);
                    if (Stk.Count == 0) { Stk.Add(Uvst[0]); }          // Start a new walk on a disconnected piece
                    cF = Stk[Stk.Count - 1];
                    Vst.Add(cF);
                    Uvst.Remove(cF);
                }
                // tF counts loop passes and is never read.
                tF = tF + 1;
            }

            //7.-------------------Collecting Remaining Edges
            for (int e = 0; e < Edg.Count; e++)
            {
                if (RmEdg[e] >= 0)
                {
                    fLines.Add(Edg[e]);
                }
            }

            DA.SetDataList(0, fLines);
        }

        public override GH_Exposure Exposure
        {
            get
            {
                return GH_Exposure.quarternary;
            }
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.Maze_2;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("d2035cec-39a9-4b9c-852d-dfb975375876"); }
        }
    }
}
