/*
 * Grows an aggregation by mirroring meshes across their own faces. A mirrored copy is kept only if
 * it neither intersects any mesh placed so far or any obstacle, nor has its centre inside one.
 * Each iteration takes the copies added in the previous iteration as sources, tries their faces in
 * order, and keeps at most BranchCount copies per source mesh. Accepted copies join the collision
 * set at once. Afterwards every placed mesh is rebuilt, welded and re-normalled for output, along
 * with a count per iteration.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Parakeet
{
    public class MyComponent1 : GH_Component
    {
        public MyComponent1()
          : base("3D Aggregation", "3D Aggregation", "Generates an aggregated system consist of an arbitrary base mesh", "Parakeet", "Pattern Generation")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Base Mesh", "B", "Closed/Open Mesh to proliferate", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Iterations","I", "Number of iterations",GH_ParamAccess.item, 1);
            pManager.AddMeshParameter("Obstacles", "O", "List of Meshes to avoid throughout expansion, if no obstacle is needed, plug the ‘Base Mesh’", GH_ParamAccess.list);
            pManager.AddIntegerParameter("BranchCount","B","Number of proliferations in each iteration",GH_ParamAccess.item, 1);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("Aggregated Meshes","M","Aggregated Meshes", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Mesh Count", "Bc", "Number of Meshes generated in each iteration as List", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time t = new Time();
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
                return;
            }

            List<Point3d> PointList1 = new List<Point3d>();                   
            List<Mesh> OldMeshes = new List<Mesh>();
            List<Mesh> ExpandingMeshes = new List<Mesh>();
            List<Line> Intersecting_Lines1 = new List<Line>();
            List<Mesh> x2 = new List<Mesh>();
            List<Mesh> ExpandingMeshes2 = new List<Mesh>();
            List<Mesh> join = new List<Mesh>();
            List<Brep> Breps = new List<Brep>();
            List<Brep> B2 = new List<Brep>();
            List<Mesh> preMeshes= new List<Mesh>();
            List<Mesh> Store = new List<Mesh>();
            int Maximum_Iterations = 1;
            int BranchCount = 1;
            var CollidingMeshes1 = new List<Mesh>();
            List<int> meshCount = new List<int>();

            // Any input that can't be read ends the solution with no output.
            if (!DA.GetDataList(0, preMeshes)) return;
            if (!DA.GetData(1, ref Maximum_Iterations)) return;
            if (!DA.GetDataList(2, x2)) return;
            if (!DA.GetData(3, ref BranchCount)) return;

            MeshingParameters mp = MeshingParameters.FastRenderMesh;
            mp.JaggedSeams = false;
            mp.ClosedObjectPostProcess = true;

            List<Mesh> OriginalObjMesh = new List<Mesh>();
            OriginalObjMesh.AddRange(x2);
            join.AddRange(preMeshes);
            int iteration = Maximum_Iterations;
            List<Mesh> preMeshes2 = new List<Mesh>();
            preMeshes2.AddRange(OriginalObjMesh);
            int branch = BranchCount;

            // The collision set starts as the base meshes plus the obstacles. It only grows, as
            // each accepted copy is appended.
            CollidingMeshes1.AddRange(join);
            CollidingMeshes1.AddRange(preMeshes2);
            ExpandingMeshes.AddRange(join);
            int est = 0;
            List<int> counter = new List<int>();
            // counter starts with the number of base meshes and gains one entry per iteration: the
            // number of copies placed in that iteration.
            counter.Add(join.Count);

            for (int w = 1; w <= iteration; w++)
            {
                //Main loop for expansion
               
                foreach (Mesh m_expand in ExpandingMeshes)
                {
                    // est counts copies accepted from the current source mesh and is reset for
                    // each mesh, so BranchCount caps each mesh, not each iteration.
                    est = 0;
                    int e = 0;
                    m_expand.FaceNormals.ComputeFaceNormals();
                    //count expansion
                    foreach (MeshFace face in m_expand.Faces)
                    {
                        bool coloring = false;
                        Plane aPlane = new Plane();

                        if (face.IsQuad)
                        {
                            // The mirror plane passes through the face centroid along the face
                            // normal; this indexes FaceNormals by face order, which are computed
                            // for each mesh before its faces are visited.
                            aPlane = new Plane(  ( new Point3d(m_expand.Vertices[face.A].X, m_expand.Vertices[face.A].Y, m_expand.Vertices[face.A].Z) + 
                                new Point3d(m_expand.Vertices[face.B].X, m_expand.Vertices[face.B].Y, m_expand.Vertices[face.B].Z) + 
                                new Point3d(m_expand.Vertices[face.C].X, m_expand.Vertices[face.C].Y, m_expand.Vertices[face.C].Z) +
                                new Point3d(m_expand.Vertices[face.D].X, m_expand.Vertices[face.D].Y, m_expand.Vertices[face.D].Z)
                                )/4, 
                                m_expand.FaceNormals[e]);
                        }
                        if (face.IsTriangle)
                        {
                            aPlane = new Plane((new Point3d(m_expand.Vertices[face.A].X, m_expand.Vertices[face.A].Y, m_expand.Vertices[face.A].Z) +
                                new Point3d(m_expand.Vertices[face.B].X, m_expand.Vertices[face.B].Y, m_expand.Vertices[face.B].Z) +
                                new Point3d(m_expand.Vertices[face.C].X, m_expand.Vertices[face.C].Y, m_expand.Vertices[face.C].Z)) / 3,
                                m_expand.FaceNormals[e]);
                        }

                        Mesh newM = m_expand.DuplicateMesh();
                        // Mirroring across a plane through the face centre along its normal flips
                        // the mesh to the far side of that face. For a unit cube from 0 to 1, the
                        // top face gives the plane z = 1 and a copy spanning z 1 to 2 that shares
                        // that face.
                        Transform matrix = Transform.Mirror(aPlane);
                        newM.Transform(matrix);

                        //center of newM
                        Point3d X_gen = new Point3d();
                        // X_gen is the plain average of the copy's vertex positions, not an area
                        // centroid; for the mirrored cube it is (0.5, 0.5, 1.5).
                        foreach (Point3f point in newM.Vertices)
                        {
                            Point3d newpoint = point;
                            X_gen = X_gen + (newpoint / newM.Vertices.Count);
                        }

                        Mesh sM = newM.DuplicateMesh();
                        // Shrinking the test copy by 0.99 about X_gen pulls it off shared faces,
                        // so merely touching its source is not a collision. The mirrored cube then
                        // spans z 1.005 to 1.995, while newM itself stays full size.
                        Transform matrix1 = Transform.Scale(X_gen, 0.99);
                        sM.Transform(matrix1);

                        foreach (Mesh col in CollidingMeshes1)
                        {
                            // MeshMeshFast gives the intersection lines between the two meshes; a
                            // line from any collider rejects the candidate.
                            Intersecting_Lines1.AddRange(Intersection.MeshMeshFast(col, sM));

                            // The centre test catches a candidate lying inside a closed collider,
                            // where no surface intersection lines would appear.
                            if (col.IsPointInside(X_gen, 0.01, true))
                            {
                                coloring = true;
                            }
                        }

                        if (Intersecting_Lines1.Count <= 0 && coloring == false)
                        {
                            //if there is no intersection add the expanded mesh to list
                            ExpandingMeshes2.Add(newM);
                            // Because the copy joins the collision set at once, later faces of
                            // this source mesh, and later source meshes, treat it as an obstacle.
                            CollidingMeshes1.Add(newM);
                            est = est + 1;
                        }

                        if (est >= branch)
                        {
                            //stop once the branch count is reached
                            break;
                        }
                        // The line list is shared between candidates and is emptied after each
                        // test.
                        Intersecting_Lines1.Clear();
                        e = e + 1;
                    }
                }
                //values convert to previous ones

                    ExpandingMeshes.Clear();
                    // Only this iteration's copies become sources for the next iteration, while
                    // join keeps every mesh placed so far, base meshes first.
                    ExpandingMeshes.AddRange(ExpandingMeshes2);
                    ExpandingMeshes2.Clear();
                    join.AddRange(ExpandingMeshes);
                    counter.Add(ExpandingMeshes.Count);

            }

            List<Mesh> Store2 = new List<Mesh>();

            // Each mesh is copied vertex by vertex and face by face into a fresh mesh, so the
            // output carries only positions and faces before normals are rebuilt below.
            for (int w = 0; w < join.Count; w++)
            {
                List<Point3d> Vertices = new List<Point3d>();
                List<MeshFace> faces = new List<MeshFace>();
                Mesh mshreverse = new Mesh();

                for (int v = 0; v < join[w].Vertices.Count; v++)
                {
                    Vertices.Add(join[w].Vertices[v]);
                }

                for (int i = 0; i < join[w].Faces.Count; i++)
                {
                    faces.Add(join[w].Faces[i]);
                }

                mshreverse.Vertices.AddVertices(Vertices);
                mshreverse.Faces.AddFaces(faces);

                Store2.Add(mshreverse);
            }


            foreach (Mesh m in Store2)
            {
                // Welding at an angle of pi and combining identical vertices merge coincident
                // corners; normals are then recomputed and face orientation unified for each
                // output mesh.
                m.Weld(Math.PI);
                m.Vertices.CombineIdentical(true, true);
                m.Normals.ComputeNormals();
                m.UnifyNormals();
            }

           

            DA.SetDataList(0, Store2);
            // The count list has one more entry than the number of iterations, the first being the
            // base mesh count.
            DA.SetDataList(1, counter);
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources._00_3dagre;

            }
        }
      
        public override Guid ComponentGuid
        {
            get { return new Guid("fb6349a3-2bb6-471f-85f9-90bc66a6fc60"); }
        }
    }
}
