/*
 * Reads one mesh and returns its raw vertices, its topology edges as lines, each face as its own
 * mesh, and nine integer trees that relate points, lines and faces to each other. Each tree has
 * one branch per element, on path {i}. Edge indices are topology edge numbers and face indices are
 * base face numbers. These match the order of the Edges and Faces outputs. All lookups go through
 * the RhinoCommon Vertices, Faces, TopologyVertices and TopologyEdges tables of the input mesh.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;

using Grasshopper.Kernel;
using Rhino.Geometry;

using static Parakeet.ArabesquePattern;

using Grasshopper;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

namespace Parakeet
{
    /// <summary>
    /// Grasshopper Component 
    /// based on Mesh Class of RhinoCommon Library
    /// Full Topological information extracted from Mesh
    /// </summary>
    public class MeshTopology : GH_Component
    {
        /// <summary>
        /// The last two arguments place the component on the Parakeet tab, in the Mesh panel.
        /// </summary>
        public MeshTopology() : base("Mesh Topology", "Mesh Topology", "Retrieves full topology of Mesh", "Parakeet", "Mesh")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // Item access means SolveInstance runs once per incoming mesh.
            pManager.AddMeshParameter("Base Mesh", "M", "Base Mesh", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // The output order fixes the indices 0 to 11 used by the SetDataList and SetDataTree
            // calls at the end of SolveInstance. Adding or moving an output means renumbering
            // those calls.
            pManager.AddPointParameter("Vertices", "V", "Mesh Vertices as Points", GH_ParamAccess.list);
            pManager.AddLineParameter("Edges", "E", "Mesh edges as Lines", GH_ParamAccess.list);
            pManager.AddMeshParameter("Faces", "F", "Mesh Faces as individual mesh", GH_ParamAccess.list);
            // Branch i of PP, PL and PF belongs to vertex i, branch i of LP, LL and LF to edge i,
            // and branch i of FP, FL and FF to face i.
            pManager.AddIntegerParameter("Point | Point Topology", "PP", "For each Point, Indices of Points connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Point | Line Topology", "PL", "For each Point, Indices of Lines connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Point | Face Topology", "PF", "For each Point, Indices of Mesh Faces connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Line | Point Topology", "LP", "For each Line, Indices of Points connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Line | Line Topology", "LL", "For each Line, Indices of Lines connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Line | Face Topology", "LF", "For each Line, Indices of Faces connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Face | Point Topology", "FP", "For each Face, Indices of Points connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Face | Line Topology", "FL", "For each Face, Indices of Lines connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Face | Face Topology", "FF", "For each Face, Indices of Faces connecting to it", GH_ParamAccess.tree);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
                   
            /// ***** Time Check *****
            Time t = new Time();
            // When the Time check fails, the component reports the message as an error and sets no
            // outputs.
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
                return;
            }
            
            Mesh baseMesh  = new Mesh();
            // Returns with no output when no mesh arrives on the input.
            if (!DA.GetData(0, ref baseMesh)) return;
            //Rectifying Mesh Data
            List<Point3d> vertices = new List<Point3d>();
            // Raw vertices are kept as they are, so an unwelded mesh lists a shared corner once
            // per face. Two unwelded triangles on one edge give six points here but only four
            // topology vertices.
            vertices.AddRange(baseMesh.Vertices.ToPoint3dArray());// Point List
            List<Line> edges = new List<Line>();
            List<MeshFace> faces = new List<MeshFace>();
            List<Mesh> meshFaces = new List<Mesh>();
            //Declaring Output Datas
            DataTree<int> PP = new DataTree<int>();
            DataTree<int> PL = new DataTree<int>();
            DataTree<int> PF = new DataTree<int>();
            DataTree<int> LL = new DataTree<int>();
            DataTree<int> LP = new DataTree<int>();
            DataTree<int> LF = new DataTree<int>();
            DataTree<int> FF = new DataTree<int>();
            DataTree<int> FP = new DataTree<int>();
            DataTree<int> FL = new DataTree<int>();
            //Find the edges in base mesh
            List<Line> edge = new List<Line>();
            for (int i = 0; i < baseMesh.TopologyEdges.Count; i++)
            {
                // Line i of the output is topology edge i, so every line index in the trees below
                // is a position in this list.
                edge.Add(baseMesh.TopologyEdges.EdgeLine(i));
            }
            edges = edge;
            //Get Faces of base Mesh
            for (int i = 0; i < baseMesh.Faces.Count; i++)
            {
                // Each face becomes a standalone mesh built from the base vertex positions, with
                // corners 0 to 2 or 0 to 3 in the base face's order, so its orientation follows
                // the base face.
                Mesh meshface = new Mesh();
                meshface.Vertices.Add(vertices[baseMesh.Faces[i].A]);
                meshface.Vertices.Add(vertices[baseMesh.Faces[i].B]);
                meshface.Vertices.Add(vertices[baseMesh.Faces[i].C]);
                if (baseMesh.Faces[i].IsQuad)
                {
                    meshface.Vertices.Add(vertices[baseMesh.Faces[i].D]);
                    meshface.Faces.AddFace(new MeshFace(0, 1, 2, 3));
                }
                else
                {
                    meshface.Faces.AddFace(new MeshFace(0, 1, 2));
                }     
                // The weld, combine and normal steps prepare the single-face mesh for display;
                // with an angle of pi every crease is treated as smooth.
                meshface.Weld(Math.PI);
                meshface.Vertices.CombineIdentical(true, true);
                meshface.Normals.ComputeNormals();
                meshface.UnifyNormals();
                meshFaces.Add(meshface);
            }
            //Part-Line
            //Line-Point topology
            DataTree<int> tree = new DataTree<int>();
            for (int i = 0; i < baseMesh.TopologyEdges.Count; i++)
            {
                // Every topology edge has exactly two end vertices, so each LP branch always holds
                // two entries in start, end order; each is the first mesh vertex at that end.
                tree.Add(baseMesh.TopologyVertices.MeshVertexIndices(baseMesh.TopologyEdges.GetTopologyVertices(i)[0])[0], new GH_Path(i));
                tree.Add(baseMesh.TopologyVertices.MeshVertexIndices(baseMesh.TopologyEdges.GetTopologyVertices(i)[1])[0], new GH_Path(i));
            }
            LP = tree;
            //Line-Line topology
            DataTree<int> tree1 = new DataTree<int>();
            for (int i = 0; i < baseMesh.TopologyEdges.Count; i++)
            {
                for (int j = 0; j < baseMesh.TopologyEdges.Count; j++)
                {
                    // Two distinct edges are neighbours when any end of one equals any end of the
                    // other, so j is added at most once per i and each branch ascends. Every pair
                    // is tested, so the cost grows with the square of the edge count. On a lone
                    // quad, each edge gets the two edges beside it.
                    if (i != j && (baseMesh.TopologyEdges.GetTopologyVertices(i)[0] == baseMesh.TopologyEdges.GetTopologyVertices(j)[0] || baseMesh.TopologyEdges.GetTopologyVertices(i)[0] == baseMesh.TopologyEdges.GetTopologyVertices(j)[1] || baseMesh.TopologyEdges.GetTopologyVertices(i)[1] == baseMesh.TopologyEdges.GetTopologyVertices(j)[0] || baseMesh.TopologyEdges.GetTopologyVertices(i)[1] == baseMesh.TopologyEdges.GetTopologyVertices(j)[1]))
                    {
                        tree1.Add(j, new GH_Path(i));
                    }
                }
            }
            LL = tree1;
            //Line-Face topology
            DataTree<int> tree2 = new DataTree<int>();
            for (int i = 0; i < baseMesh.TopologyEdges.Count; i++)
            {
                // Lists the faces on each side of edge i: one for a border edge, two for an
                // interior edge of a manifold mesh.
                tree2.AddRange(baseMesh.TopologyEdges.GetConnectedFaces(i), new GH_Path(i));
            }
            LF = tree2;
            //Part-Point
            //Point-Point topology
            DataTree<int> tree3 = new DataTree<int>();
            for (int i = 0; i < baseMesh.Vertices.Count; i++)
            {
                // PP, PL and PF loop over raw vertices; PL maps each raw vertex to its topology
                // vertex before comparing, and LP and FP give the first raw vertex of each topology
                // vertex, so every point index refers to the Vertices output.
                tree3.AddRange(baseMesh.Vertices.GetConnectedVertices(i), new GH_Path(i));
            }
            PP = tree3;
            //Point-Line topology
            DataTree<int> tree4 = new DataTree<int>();
            for (int i = 0; i < baseMesh.Vertices.Count; i++)
            {
                // Duplicate raw vertices at one location share a topology vertex. In the
                // two-triangle example, each copy of a shared corner therefore gets the same edge
                // list.
                int tv = baseMesh.TopologyVertices.TopologyVertexIndex(i);
                for (int j = 0; j < baseMesh.TopologyEdges.Count; j++)
                {
                    // Edge j is listed under point i when i's topology vertex is either of its
                    // ends, so each PL branch gets its edges in ascending order.
                    if (tv == baseMesh.TopologyEdges.GetTopologyVertices(j)[0] || tv == baseMesh.TopologyEdges.GetTopologyVertices(j)[1])
                    {
                        tree4.Add(j, new GH_Path(i));
                    }
                }
            }
            PL = tree4;
            //Point-Face Topology
            DataTree<int> tree5 = new DataTree<int>();
            for (int i = 0; i < baseMesh.Vertices.Count; i++)
            {
                // Face indices here are positions in the base face list, which is also the order
                // of the Faces output.
                tree5.AddRange(baseMesh.Vertices.GetVertexFaces(i), new GH_Path(i));
            }
            PF = tree5;         
            // Part-Face
            // Face-Point Topology
            DataTree<int> tree6 = new DataTree<int>();
            for (int i = 0; i < baseMesh.Faces.Count; i++)
            {
               // Gives the face corners' topology vertices, each as its first mesh vertex: three
               // for a triangle, four for a quad.
               tree6.AddRange(baseMesh.Faces.GetTopologicalVertices(i).Select(v => baseMesh.TopologyVertices.MeshVertexIndices(v)[0]), new GH_Path(i));
            }
            FP = tree6;
            //Face-Line Topology
            DataTree<int> tree7 = new DataTree<int>();
            for (int i = 0; i < baseMesh.Faces.Count; i++)
            {
                // Edge indices follow the topology edge numbering, matching the Edges output.
                tree7.AddRange(baseMesh.TopologyEdges.GetEdgesForFace(i), new GH_Path(i));
            }
            FL = tree7;
            // Face-Face Topology
            DataTree<int> tree8 = new DataTree<int>();
            for (int i = 0; i < baseMesh.Faces.Count; i++)
            {
                // Neighbours of face i are the faces that share an edge with it.
                tree8.AddRange(baseMesh.Faces.AdjacentFaces(i), new GH_Path(i));
            }
            FF = tree8;
            /// Output
            DA.SetDataList(0, vertices);
            DA.SetDataList(1, edges);
            DA.SetDataList(2, meshFaces);
            DA.SetDataTree(3, PP);
            DA.SetDataTree(4, PL);
            DA.SetDataTree(5, PF);
            DA.SetDataTree(6, LP);
            DA.SetDataTree(7, LL);
            DA.SetDataTree(8, LF);
            DA.SetDataTree(9, FP);
            DA.SetDataTree(10, FL);
            DA.SetDataTree(11, FF);
        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources._00_demesh;

            }
        }
        public override Guid ComponentGuid
        {
            // The Guid identifies this component in saved Grasshopper files, so it must stay
            // fixed.
            get { return new Guid("54390ff2-d517-46c7-ac30-adce297aebd2"); }
        }
    }
}
