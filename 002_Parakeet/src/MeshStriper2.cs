/*
 * Peels a mesh into rings of faces, working inward from its boundary, and outputs each ring as its
 * disjoint pieces. The input is copied and the chosen faces are deleted to open a boundary. Each
 * pass gathers the vertices on naked edges, takes every face with a corner within 0.01 of one of
 * them, moves those faces into a new mesh and deletes them from the working mesh.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;


namespace Parakeet
{
    public class MeshStriper2 : GH_Component
    {

        public MeshStriper2() : 
            base("Mesh Peeler II", "MPeel II",
            "Peels a Mesh based on Geodesic distances",
            "Parakeet", "Pattern Generation")
        { }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // The default list holds -1, so the input has a value when left unconnected.
            List<int> add = new List<int>();
            add.Add(-1);
            pManager.AddMeshParameter("Mesh", "M", "Mesh", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Indices of removed Faces ", "RFI", "List of Face Indices to be removed from the initial Mesh", GH_ParamAccess.list, add);

        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("dM", "M", "discreted (peeled) Mesh", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {


            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }


            Mesh mesh = new Mesh();
            List<int> remD = new List<int>();

            if (!DA.GetData(0, ref mesh)) return;
            if (!DA.GetDataList(1, remD)) return;
            // Working on a copy keeps the deletions off the incoming mesh.
            mesh = mesh.DuplicateMesh();

            mesh.Faces.DeleteFaces(remD);


            List<Mesh> results = new List<Mesh>();

            // Without naked edges there is no boundary vertex to start peeling from, so a warning
            // stops the component.
            if (mesh.GetNakedEdges() == null)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "the Mesh has not naked edges \n please add some face indices to the second input");
                return;
            }

            int i = 0;
            // Each pass strips one boundary ring; once a single face is left the loop ends and
            // that face is not added to the results.
            while (mesh.Faces.Count > 1)
            {


                //Selecting the Naked Edges and Removing the inner ones;
                List<Point3d> peelPts = new List<Point3d>();
                // ntd is indexed by vertex and is true for vertices on naked edges.
                bool[] ntd = mesh.GetNakedEdgePointStatus();
                for (int x = 0; x < mesh.Vertices.Count; x++) if (ntd[x]) peelPts.Add(mesh.Vertices[x]);


                // Clusterize       
                List<int> DFace = new List<int>();
                List<MeshFace> DFaces = new List<MeshFace>();

                for (int f = 0; f < mesh.Faces.Count; f++)
                {



                    // Faces are matched by position within 0.01 rather than by vertex index, so
                    // any corner lying at a naked vertex's location counts. The break stops at the
                    // first match so each face is added once.
                    foreach (Point3d point3d in peelPts)
                    {
                        Point3f pvalue = (Point3f)point3d;


                        if (mesh.Vertices[mesh.Faces[f].A].DistanceTo(pvalue) < 0.01)
                        {
                            DFace.Add(f);
                            DFaces.Add(mesh.Faces[f]);
                            break;

                        }

                        else if (mesh.Vertices[mesh.Faces[f].B].DistanceTo(pvalue) < 0.01)
                        {
                            DFace.Add(f);
                            DFaces.Add(mesh.Faces[f]);
                            break;

                        }

                        else if (mesh.Vertices[mesh.Faces[f].C].DistanceTo(pvalue) < 0.01)
                        {
                            DFace.Add(f);
                            DFaces.Add(mesh.Faces[f]);
                            break;

                        }


                        else if (mesh.Faces[f].IsQuad)
                        {
                            if (mesh.Vertices[mesh.Faces[f].D].DistanceTo(pvalue) < 0.01)
                            {
                                DFace.Add(f);
                                DFaces.Add(mesh.Faces[f]);
                                break;

                            }
                        }
                    }
                }


                // Duplicating before the deletion keeps the vertex indices stored in DFaces
                // pointing at the same vertices in newMesh.
                Mesh newMesh = mesh.DuplicateMesh();
                mesh.Faces.DeleteFaces(DFace);

                newMesh.Faces.Clear();
                newMesh.Faces.AddFaces(DFaces);


                // A ring can break into several unconnected parts, and each part is output as its
                // own mesh.
                results.AddRange(newMesh.SplitDisjointPieces());

                i++;
            }

            DA.SetDataList(0, results);
        }



        protected override System.Drawing.Bitmap Icon => Properties.Resources.rsz_102;

        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        public override Guid ComponentGuid => new Guid("6a5e0bf0-8438-4e7b-8f03-da982130fb9d");

    }
}
