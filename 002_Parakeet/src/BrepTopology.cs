/*
 * Takes one Brep, removes its unused parts, and outputs its vertices, edge curves and faces, plus
 * nine integer trees that relate points, lines and faces to one another. All the work happens in
 * SolveInstance, and only after an external check passes. The three flat lists at outputs 0 to 2
 * fix the indices that every tree refers to. Point and line relations come from exact coordinate
 * equality between edge end points and vertex positions. Face relations come from Rhino's
 * adjacency queries or from closest-point tests against each face's trims.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Accord.Collections;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Parakeet
{
    /// <summary>
    /// Grasshopper component with one Brep input and twelve outputs; its identity on the canvas is
    /// the fixed GUID below.
    /// </summary>
    public class BrepTopology : GH_Component
    {
        public BrepTopology() : base("Brep Topology", "Brep Topology", "Retrieves full topology of Brep", "Parakeet", "Surface") { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBrepParameter("Brep", "B", "Brep", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // Outputs 0 to 2 are flat lists whose positions are the indices used by every topology
            // tree, so their order must match brep.Vertices, brep.Edges and brep.Faces.
            pManager.AddPointParameter("Vertices","V","Brep Vertices as Points", GH_ParamAccess.list);
            pManager.AddLineParameter("Edges", "E",  "Brep edges as Lines", GH_ParamAccess.list);
            pManager.AddBrepParameter("Faces", "F", "Brep Faces as individual Surfaces", GH_ParamAccess.list);

            // In each topology tree, branch path {n} holds the indices related to element n of the
            // first-named kind; PP branch {3} lists the vertex indices joined to vertex 3 by an
            // edge.
            pManager.AddIntegerParameter("Point | Point Topology", "PP", "For each Point, Indices of Points connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Point | Line Topology", "PL", "For each Point, Indices of Lines connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Point | Face Topology", "PF", "For each Point, Indices of Brep Faces connecting to it", GH_ParamAccess.tree);

            pManager.AddIntegerParameter("Line | Point Topology", "LP", "For each Line, Indices of Points connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Line | Line Topology", "LL", "For each Line, Indices of Lines connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Line | Face Topology", "LF", "For each Line, Indices of Faces connecting to it", GH_ParamAccess.tree);

            pManager.AddIntegerParameter("Face | Point Topology", "FP", "For each Face, Indices of Points connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Face | Line Topology", "FL", "For each Face, Indices of Lines connecting to it", GH_ParamAccess.tree);
            pManager.AddIntegerParameter("Face | Face Topology", "FF", "For each Face, Indices of Faces connecting to it", GH_ParamAccess.tree);


            
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
  
            // The check's result gates all work; when it fails, the else branch reports
            // Time.GetMessage() as an error and sets no outputs.
            ArabesquePattern.Time Time = new ArabesquePattern.Time();
            
            if (Time.TimeChecking())
            {
                Brep brep = new Brep();
                // Without a Brep on input 0, the method returns before setting anything.
                if (!DA.GetData(0, ref brep)) { return; }
                // Culling removes components nothing references, so vertex, edge and face counts,
                // and with them every index written below, cover only the parts the Brep actually
                // uses.
                brep.CullUnused2dCurves();
                brep.CullUnused3dCurves();
                brep.CullUnusedEdges();
                brep.CullUnusedFaces();
                brep.CullUnusedLoops();
                brep.CullUnusedSurfaces();
                brep.CullUnusedTrims();
                brep.CullUnusedVertices();

                
                // Get Vertices
                List<Point3d> vertices = new List<Point3d>();
                // DuplicateVertices yields one point per brep vertex in vertex order, so
                // vertices[j] is the location of brep.Vertices[j]; the loops below rely on that.
                foreach (var item in brep.DuplicateVertices())
                {
                    vertices.Add(item);

                }
                DA.SetDataList(0, vertices);
                
                // Get Edges
                List<Curve> edges = new List<Curve>();
                
                // The edge curves come out in edge order, so curve i in output 1 is brep.Edges[i].
                edges.AddRange(brep.DuplicateEdgeCurves());
 
                DA.SetDataList(1, edges);

                // Get Faces
                List<Brep> faces = new List<Brep>();

                

                foreach (var item in brep.Faces)
                {
                    // Each face becomes its own single-face Brep, kept in face order so output 2
                    // index j is brep.Faces[j].
                    faces.Add(item.DuplicateFace(true));
                }
                
                DA.SetDataList(2, faces);
                
                // Point|Point
                DataTree<int> PP = new DataTree<int>();

                // Point|Line
                DataTree<int> PL = new DataTree<int>();

                // Point|Face
                DataTree<int> PF = new DataTree<int>();
                
                // Line|Point
                DataTree<int> LP = new DataTree<int>();

                // Line|Line
                DataTree<int> LL = new DataTree<int>();

                // Line|Face
                DataTree<int> LF = new DataTree<int>();

                // Face|Point
                DataTree<int> FP = new DataTree<int>();

                // Face|Line
                DataTree<int> FL = new DataTree<int>();

                // Face|Face
                DataTree<int> FF = new DataTree<int>();

                // Line faces
                DataTree<int> lineFaces = new DataTree<int>();

                for (int i = 0; i < brep.Edges.Count; i++)
                {
                    // An edge shared by two faces gets both face indices, and a naked edge gets
                    // only one.
                    lineFaces.AddRange(brep.Edges[i].AdjacentFaces(), new Grasshopper.Kernel.Data.GH_Path(i));
                }
                LF = lineFaces;

                // Line Points

                DataTree<int> linePoints = new DataTree<int>();
                for (int i = 0; i < brep.Edges.Count; i++)
                {
                    for (int j = 0; j < brep.Vertices.Count; j++)
                    {
                        // Endpoints are matched to vertices by exact position, with no tolerance.
                        // An edge running from vertex 1 to vertex 6 gives branch {i} = [1, 6]. A
                        // closed edge whose ends meet at one vertex gives a single index.
                        if (brep.Edges[i].PointAtEnd.DistanceTo(vertices[j]) == 0 || brep.Edges[i].PointAtStart.DistanceTo(vertices[j]) == 0)
                        {
                            linePoints.Add(j, new Grasshopper.Kernel.Data.GH_Path(i));

                        }
                    }
                }
                LP = linePoints;

                // Line Lines

                DataTree<int> lineLines = new DataTree<int>();
                for (int i = 0; i < brep.Edges.Count; i++)
                {
                    for (int j = 0; j < brep.Edges.Count; j++)
                    {
                        // Two edges are linked when any pair of their end points coincides
                        // exactly; i != j keeps an edge out of its own branch. On a box, each edge
                        // lists the four edges meeting it at its two corners.
                        if ((  brep.Edges[i].PointAtEnd.DistanceTo(brep.Edges[j].PointAtEnd) == 0 
                            ||brep.Edges[i].PointAtStart.DistanceTo(brep.Edges[j].PointAtEnd) == 0 
                            ||brep.Edges[i].PointAtEnd.DistanceTo(brep.Edges[j].PointAtStart) == 0 
                            ||brep.Edges[i].PointAtStart.DistanceTo(brep.Edges[j].PointAtStart) == 0) && i!=j)
                        {
                            lineLines.Add(j, new Grasshopper.Kernel.Data.GH_Path(i));

                        }

                    }

                    
                }
                LL = lineLines;

                // Point Lines 

                DataTree<int> pointLines = new DataTree<int>();

                for (int k = 0; k < vertices.Count; k++)
                {
                    for (int j = 0; j < brep.Edges.Count; j++)
                    {
                        // This is the inverse of LP: vertex k lists every edge that starts or ends
                        // exactly at its position. A box corner gets three edges.
                        if (  vertices[k].DistanceTo(brep.Edges[j].PointAtEnd) == 0 
                            || vertices[k].DistanceTo(brep.Edges[j].PointAtStart) == 0 )
                        {
                            pointLines.Add(j, new Grasshopper.Kernel.Data.GH_Path(k));

                        }

                    }


                }
                PL = pointLines;
                
                // Point Points

                DataTree<int> pointPoints = new DataTree<int>();
                // Branch position k is read as vertex k. This matches path {k} only while every
                // lower-numbered vertex produced a branch in pointLines.
                for (int k = 0; k < pointLines.BranchCount; k++)
                {
                    

                        for (int j = 0; j < pointLines.Branch(k).Count; j++)
                        {
                            // This for has no braces, so its body is the single if below. It adds
                            // the far end vertex of each edge touching vertex k, skipping k
                            // itself.
                            for (int i = 0; i < brep.Vertices.Count; i++)
                            if (i != k && (brep.Edges[pointLines.Branch(k)[j]].PointAtEnd.DistanceTo(vertices[i]) == 0 || brep.Edges[pointLines.Branch(k)[j]].PointAtStart.DistanceTo(vertices[i]) == 0))
                            {
                                pointPoints.Add(i, new Grasshopper.Kernel.Data.GH_Path(k));

                            }
                        }
                    

                }
                PP = pointPoints;

                // Point Faces

                DataTree<int> pointFaces = new DataTree<int>();

                for (int k = 0; k < brep.Vertices.Count; k++)
                {
                    for (int j = 0; j < brep.Faces.Count; j++)
                    {
                        double u;
                        double v;

                        // The vertex is projected onto the face's underlying surface, and the
                        // resulting (u, v) is then tested against the face's trim loops.
                        brep.Faces[j].ClosestPoint(vertices[k], out u, out v);

                        // A vertex counts for a face when its projection lies on the trim boundary
                        // or inside it; Exterior results are dropped.
                        if (brep.Faces[j].IsPointOnFace(u, v) == PointFaceRelation.Boundary || brep.Faces[j].IsPointOnFace(u, v) == PointFaceRelation.Interior)
                        {
                            pointFaces.Add(j, new Grasshopper.Kernel.Data.GH_Path(k));
                        }
                    }
                }
                PF = pointFaces;

                // Face Points
                
                DataTree<int> facePoints = new DataTree<int>();

                for (int j = 0; j < brep.Faces.Count; j++)
                {
                    for (int k = 0; k < brep.Vertices.Count; k++)
                    {
                        double u;
                        double v;

                        brep.Faces[j].ClosestPoint(vertices[k], out u, out v);

                        // Only Boundary counts here, so FP can be a narrower set than the inverse
                        // of PF.
                        if (brep.Faces[j].IsPointOnFace(u, v) == PointFaceRelation.Boundary)
                        {
                            facePoints.Add(k, new Grasshopper.Kernel.Data.GH_Path(j));
                        }
                    }
                }
                FP = facePoints;

                // Face Lines

                DataTree<int> faceLines = new DataTree<int>();

                for (int k = 0; k < brep.Faces.Count; k++)
                {
                    // AdjacentEdges gives the indices of the edges that bound face k.
                    faceLines.AddRange(brep.Faces[k].AdjacentEdges(), new Grasshopper.Kernel.Data.GH_Path(k));         
                }
                FL = faceLines;


                // Face Faces

                DataTree<int> faceFaces = new DataTree<int>();

                for (int k = 0; k < brep.Faces.Count; k++)
                {
                    // Faces are adjacent when they share an edge, as reported by Rhino's face
                    // adjacency.
                    faceFaces.AddRange(brep.Faces[k].AdjacentFaces(), new Grasshopper.Kernel.Data.GH_Path(k));
                }
                FF = faceFaces;
                
                // Outputs 3 to 11 are set in the same order the trees were registered.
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
            else
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Time.GetMessage());
                return;
            }
        }


        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.deBREP;
            }
        }
        public override Guid ComponentGuid
        {
            // Saved Grasshopper definitions find this component by this GUID, so changing it
            // breaks their link to it.
            get { return new Guid("9c8570f0-ff74-4604-9b6e-c97341f44888"); }
        }

    }
}
