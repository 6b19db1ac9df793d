/*
 * Builds a geodesic sphere as a Grasshopper component. It places twelve icosahedron vertices at
 * the given radius around the base point and joins them into a 20-face mesh. It then splits every
 * triangle into four by its edge midpoints, for a number of passes set by the frequency, and
 * pushes each vertex out onto the sphere. The helper methods change the mesh they receive and
 * return it, so SolveInstance rebuilds the chain from fresh points for each output rather than
 * sharing one mesh. The vertex order from Lpts1 must match the face indices in meshFromPoints, and
 * submesh depends on the midpoint order from vMidfL.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Windows.Forms;
using System.Drawing;
using Grasshopper;
using Rhino;
using Rhino.UI;


namespace Parakeet
{
    public class GeodesicDome : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the GeodesicDome class.
        /// </summary>
        public GeodesicDome()
          : base("Geodesic Dome", "Geodesic Dome",
              "Generates a Geodesic Dome based on a Icosahedron",
              "Parakeet", "Primitive")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Base Point", "B", "Base Point", GH_ParamAccess.item, new Point3d(0, 0, 0));
            pManager.AddNumberParameter("Radius", "R", "Radius", GH_ParamAccess.item, 10);
            // The frequency feeds submesh, whose loop runs frequency + 1 passes, so the default of
            // 3 gives four rounds of splitting.
            pManager.AddIntegerParameter("Dome Frequency", "F", "Dome Frequency (Number of Subdivision level)", GH_ParamAccess.item, 3);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("Geodeic Dome", "GD", "Geodesic Dome as a Mesh", GH_ParamAccess.item);
            pManager.AddMeshParameter("Base Mesh", "B", "Unprojected subdivided Mesh", GH_ParamAccess.item);
            // Only the dome mesh previews by default. Indices 1 to 3 are the base mesh, points and
            // edges in the order registered here, so these HideParameter indices must follow that
            // order.
            pManager.HideParameter(1);
            pManager.AddPointParameter("Geodesic Points", "GP", "Geodesic Points", GH_ParamAccess.list);
            pManager.HideParameter(2);
            pManager.AddCurveParameter("Geodesic Edges", "GE", "Face Boundaries of Geodesic Dome", GH_ParamAccess.list);
            pManager.HideParameter(3);

        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time t = new ArabesquePattern.Time();
            // When the check fails, only the error message is shown and no output is set.
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
            }
            else
            {
                // Initialize Variables
                Point3d origin_p = new Point3d(0, 0, 0);
                double radius = 0;
                int itteration = 0;
                Mesh MII = new Mesh();
                Mesh Mbase = new Mesh();
                List<Point3d> pln = new List<Point3d>();
                List<Polyline> pll = new List<Polyline>();
                Mesh Mi = new Mesh();
                List<Point3d> vs = new List<Point3d>();
                List<MeshFace> fs = new List<MeshFace>();

                // Input Collection
                if (!DA.GetData(0, ref origin_p)) return;
                if (!DA.GetData(1, ref radius)) return;
                if (!DA.GetData(2, ref itteration)) return;

                // Subdivide in the Icosahedron
                MII = Promesh(submesh(meshFromPoints(Lpts1(origin_p, radius)), itteration), origin_p, radius);

                // Update the Geodesic dome

                for (int i = 0; i < MII.Vertices.Count; i++)
                {
                    vs.Add(MII.Vertices[i]);
                }
                for (int i = 0; i < MII.Faces.Count; i++)
                {
                    fs.Add(MII.Faces[i]);
                }

                // Copies MII's vertices and faces into a fresh mesh, makes the face orientations
                // consistent, then reverses them through Flip's third argument, so the dome's
                // normals point the other way from the unified result.
                Mi.Vertices.AddVertices(vs);
                Mi.Faces.AddFaces(fs);
                Mi.UnifyNormals();
                Mi.Flip(false, false, true);

                // Make the unprojected base mesh

                Mbase = submesh(meshFromPoints(Lpts1(origin_p, radius)), itteration);


                // Generate the Geodesic Points

                pln = Lpts1(origin_p, radius);

                // Generate Geodesic Edges
                pll = Plmesh(Promesh(submesh(meshFromPoints(Lpts1(origin_p, radius)), itteration), origin_p, radius));


                // Result
                DA.SetData(0, Mi);
                // The base mesh goes through the same subdivision without the projection, so its
                // added vertices lie on the flat icosahedron faces inside the sphere.
                DA.SetData(1, Mbase);
                // This output holds only the twelve icosahedron vertices from Lpts1, not the
                // subdivided vertices.
                DA.SetDataList(2, pln);
                // The edges come from a second full build of the projected mesh, with one closed
                // triangle per face.
                DA.SetDataList(3, pll);


            }
        }


        /// <summary>
        /// Returns the icosahedron vertices as three groups of four, one golden rectangle in each
        /// of the XY, YZ and XZ planes, offset by pt0. dv is chosen so every vertex lies at rds
        /// from pt0: with rds = 10, sqrt(phi^2 + 1) ≈ 1.902, so dv ≈ 5.257 and phi*dv ≈ 8.507, and
        /// sqrt(8.507^2 + 5.257^2) ≈ 10.
        /// </summary>
        public List<Point3d> Lpts1(Point3d pt0, double rds)
        {
            List<Point3d> Lpts = new List<Point3d>();
            //golden ratio
            double phi = (1 + Math.Sqrt(5)) / 2;
            //distance of the vertices from the centerpoint
            double dv = rds / Math.Pow((Math.Pow(phi, 2) + 1), 0.5);


            Lpts.Add(pt0 + new Point3d(-1 * (phi * dv), -1 * dv, 0));
            Lpts.Add(pt0 + new Point3d((phi * dv), -1 * dv, 0));
            Lpts.Add(pt0 + new Point3d(-1 * (phi * dv), (dv), 0));
            Lpts.Add(pt0 + new Point3d((phi * dv), (dv), 0));

            Lpts.Add(pt0 + new Point3d(0, -1 * (phi * dv), -1 * dv));
            Lpts.Add(pt0 + new Point3d(0, (phi * dv), -1 * dv));
            Lpts.Add(pt0 + new Point3d(0, -1 * (phi * dv), (dv)));
            Lpts.Add(pt0 + new Point3d(0, (phi * dv), (dv)));

            Lpts.Add(pt0 + new Point3d(-1 * dv, 0, -1 * (phi * dv)));
            Lpts.Add(pt0 + new Point3d(-1 * dv, 0, (phi * dv)));
            Lpts.Add(pt0 + new Point3d((dv), 0, -1 * (phi * dv)));
            Lpts.Add(pt0 + new Point3d((dv), 0, (phi * dv)));

            return Lpts;
        }
        // Make mesh from Points
        public Mesh meshFromPoints(List<Point3d> Lpts2)
        {
            // The twenty triangles index the twelve points in the order Lpts1 adds them, so
            // reordering either method changes which points the faces join.
            Mesh M = new Mesh();
            M.Vertices.AddVertices(Lpts2);

            M.Faces.AddFace(0, 6, 4);
            M.Faces.AddFace(9, 6, 0);
            M.Faces.AddFace(6, 9, 11);
            M.Faces.AddFace(6, 11, 1);
            M.Faces.AddFace(1, 4, 6);
            M.Faces.AddFace(0, 4, 8);
            M.Faces.AddFace(4, 1, 10);
            M.Faces.AddFace(10, 8, 4);
            M.Faces.AddFace(0, 2, 8);
            M.Faces.AddFace(2, 5, 8);
            M.Faces.AddFace(10, 8, 5);
            M.Faces.AddFace(10, 5, 3);
            M.Faces.AddFace(3, 5, 7);
            M.Faces.AddFace(3, 7, 11);
            M.Faces.AddFace(1, 3, 11);
            M.Faces.AddFace(9, 2, 0);
            M.Faces.AddFace(9, 7, 2);
            M.Faces.AddFace(7, 9, 11);
            M.Faces.AddFace(5, 2, 7);
            M.Faces.AddFace(10, 3, 1);

            return M;
        }

        // Make subdivisions of mesh
        public Mesh submesh(Mesh m, double itter)
        {
            // Each pass replaces every face with four, so F faces become 4F. The bound is
            // inclusive, giving itter + 1 passes: itter = 0 gives 80 faces, itter = 3 gives 20 *
            // 4^4 = 5120, and a negative value leaves the 20 icosahedron faces.
            for (int i = 0; i <= itter; i++)
            {
                List<MeshFace> Mfl = new List<MeshFace>();
                foreach (MeshFace mf in m.Faces)
                {
                    // Each face appends its own three midpoints, so an edge shared by two faces
                    // gets two coincident vertices. Right after the append, Count - 3, Count - 2
                    // and Count - 1 are the AB, BC and CA midpoints from vMidfL.
                    m.Vertices.AddVertices(vMidfL(m, mf));
                    Mfl.Add(new MeshFace(mf.A, m.Vertices.Count - 3, m.Vertices.Count - 1));
                    Mfl.Add(new MeshFace(m.Vertices.Count - 3, mf.B, m.Vertices.Count - 2));
                    Mfl.Add(new MeshFace(m.Vertices.Count - 1, m.Vertices.Count - 2, mf.C));
                    // The first three faces keep corners A, B and C. This fourth one is the centre
                    // triangle joining the three midpoints.
                    Mfl.Add(new MeshFace(m.Vertices.Count - 3, m.Vertices.Count - 2, m.Vertices.Count - 1));
                }
                // Faces are swapped in only after the whole pass, so the foreach reads the
                // previous level's faces throughout. The mesh passed in is the one changed and
                // returned.
                m.Faces.Clear();
                m.Faces.AddFaces(Mfl);
                Mfl.Clear();

            }
            return m;
        }

        /// <summary>
        /// Returns the midpoints in the order AB, BC, CA, which submesh's Count offsets rely on.
        /// </summary>
        public List<Point3d> vMidfL(Mesh m, MeshFace Mf)
        {
            List<Point3d> vts = new List<Point3d>();

            vts.Add(midP(m.Vertices[Mf.A], m.Vertices[Mf.B]));
            vts.Add(midP(m.Vertices[Mf.B], m.Vertices[Mf.C]));
            vts.Add(midP(m.Vertices[Mf.C], m.Vertices[Mf.A]));

            return vts;
        }
        public Point3d midP(Point3d P1, Point3d P2)
        {
            return new Point3d((P1.X + P2.X) * 0.5, (P1.Y + P2.Y) * 0.5, (P1.Z + P2.Z) * 0.5);
        }
        // Projection from the origin point
        public Mesh Promesh(Mesh mesh, Point3d orig, double rds)
        {
            // Moves every vertex along the ray from orig through it to distance rds, turning the
            // flat subdivided triangles into a sphere of that radius. The mesh passed in is
            // changed in place and also returned.
            List<Point3d> PV = new List<Point3d>();
            foreach (Point3f v in mesh.Vertices)
            {
                Point3d vv = v;
                Vector3d Vvv = new Vector3d(vv.X - orig.X, vv.Y - orig.Y, vv.Z - orig.Z);
                Vvv.Unitize();
                PV.Add(orig + rds * Vvv);
            }
            mesh.Vertices.Clear();
            mesh.Vertices.AddVertices(PV);
            return mesh;
        }
        // Edges between Points
        public List<Polyline> Plmesh(Mesh mesh)
        {
            // Builds one closed polyline per face from its A, B and C vertices, with A repeated at
            // the end to close it. The point list is cleared after each face and reused for the
            // next.
            List<Polyline> PL = new List<Polyline>();
            List<Point3d> Pl = new List<Point3d>();
            foreach (MeshFace mf in mesh.Faces)
            {
                Pl.Add(mesh.Vertices[mf.A]);
                Pl.Add(mesh.Vertices[mf.B]);
                Pl.Add(mesh.Vertices[mf.C]);
                Pl.Add(mesh.Vertices[mf.A]);
                PL.Add(new Polyline(Pl));
                Pl.Clear();
            }
            return PL;
        }



        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_geodez;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("c97ccd04-423e-4425-b3e0-dba2229785d2"); }
        }
    }
}
