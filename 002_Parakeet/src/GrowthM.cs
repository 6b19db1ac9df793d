/*
 * Grows a single polyline across a mesh in the manner of differential growth, advancing one step
 * each time the component solves. On reset it builds a closed starting curve and samples it into
 * the Lpt field. The curve comes either from a naked edge left after trimming an open mesh's
 * border faces, or from the outline of one chosen face. Every solution then pushes apart points
 * closer than D, averages the pushes, and projects the moved points back onto the mesh. While the
 * count is below the cap, it also inserts midpoints into long gaps. Because Lpt and Cr persist
 * between solutions, repeated solves (for example from a timer) continue the same growth until the
 * next reset.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class GrowthM : GH_Component
    {
        /// <summary>
        /// Starting curve, kept between solutions, so a reset that finds no usable face falls back
        /// to the curve from an earlier reset.
        /// </summary>
        Curve Cr;
        /// <summary>
        /// Current growth points, carried from one solution to the next; nothing grows until a
        /// reset first fills this list.
        /// </summary>
        List<Point3d> Lpt = new List<Point3d>();
        /// <summary>
        /// Constructor of Component
        /// </summary>
        public GrowthM()
          : base("Growth On Mesh", "GrowthM",
              "Generates a Single-Polyline Pattern, resembling Natural Growth of Cells and Organs [also Known by name of ‘Differential Growth’] \n" +
              "Connect a Grasshopper Timer to refresh the Component. \n\nInspired by Jordan Ellis ",
              "Parakeet", "Pattern Generation")
        { }

        /// <summary>
        /// SolveInstance reads these inputs by position 0 to 6, so reordering them changes which
        /// value lands in which variable; MinP feeds the initial sample count and MaxP the
        /// subdivision cap.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "A Mesh for the Pattern to Generated onto", GH_ParamAccess.item);
            pManager.AddNumberParameter("Distance", "D", "Maximum (possible) distance between Pattern’s Vertices", GH_ParamAccess.item, 1.0);
            pManager.AddBooleanParameter("Mode", "M", "An Integer number defining Initial Polyline (0, 1 or 2)", GH_ParamAccess.item, true);
            pManager.AddIntegerParameter("StartFaceIndex", "SFI", "the first face index to start from", GH_ParamAccess.item, 0);
            pManager.AddIntegerParameter("MinP", "MinP", "Minimum Point Count that Generates the Pattern from", GH_ParamAccess.item, 20);
            pManager.AddIntegerParameter("MaxP", "MaxP", "Maximum Point Count that Resulting Pattern can have", GH_ParamAccess.item, 4000);
            pManager.AddBooleanParameter("Reset", "R", "Set to True to Reset the Growth Simulation (Use a Boolean ‘Button’)", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "P", "Differential Growth Pattern", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time t = new Time();
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, t.GetMessage());
                return;
            }
            Brep B = new Brep();
            Mesh M = new Mesh();

            bool flag = false;
            double D = 1.0;
            bool MODE = true;
            int PtCntInt = 20; int PtCnt = 20; int Indstart = 0;

            if (!DA.GetData(0, ref M)) return;
            if (!DA.GetData(1, ref D)) return;
            if (!DA.GetData(2, ref MODE)) return;
            if (!DA.GetData(3, ref Indstart)) return;
            if (!DA.GetData(4, ref PtCnt)) return;
            if (!DA.GetData(5, ref PtCntInt)) return;
            if (!DA.GetData(6, ref flag)) return;

            if (flag)
            {
                Lpt.Clear();
                if (MODE)
                {
                    // On an open mesh, the boundary faces are deleted and the first naked edge of
                    // what remains becomes the starting curve. This works on a copy of the input
                    // mesh.
                    if (!M.IsClosed)
                    {
                        M = M.DuplicateMesh();
                        List<int> faces = new List<int>();
                        // Any face touching a naked edge is removed, so the starting curve lies
                        // one face ring inside the original border.
                        for (int i = 0; i < M.Faces.Count(); i++)
                            if (M.Faces.HasNakedEdges(i)) faces.Add(i);
                        M.Faces.DeleteFaces(faces);
                        Polyline[] naked = M.GetNakedEdges();
                        // Stops with no output when trimming leaves no naked edge, for example
                        // when every face touched the border.
                        if (naked == null || naked.Length == 0) return;
                        Cr = naked[0].ToNurbsCurve();
                    }
                    else
                    {
                        // An out-of-range start index skips this step and leaves Cr as it was.
                        if (Indstart < M.Faces.Count())
                        {
                            // The face outline is closed by repeating vertex A, giving five points
                            // for a quad and four for a triangle.
                            if (M.Faces[Indstart].IsQuad)
                            { List<Point3d> B4 = new List<Point3d>(); B4.Add(M.Vertices[M.Faces[Indstart].A]); B4.Add(M.Vertices[M.Faces[Indstart].B]); B4.Add(M.Vertices[M.Faces[Indstart].C]); B4.Add(M.Vertices[M.Faces[Indstart].D]); B4.Add(M.Vertices[M.Faces[Indstart].A]); Cr = new PolylineCurve(B4); }
                            else
                            { List<Point3d> B3 = new List<Point3d>(); B3.Add(M.Vertices[M.Faces[Indstart].A]); B3.Add(M.Vertices[M.Faces[Indstart].B]); B3.Add(M.Vertices[M.Faces[Indstart].C]); B3.Add(M.Vertices[M.Faces[Indstart].A]); Cr = new PolylineCurve(B3); }
                        }
                    }
                }
                else
                {
                    // With Mode false the face outline is used even on an open mesh.
                    if (Indstart < M.Faces.Count())
                    {
                        if (M.Faces[Indstart].IsQuad)
                        { List<Point3d> B4 = new List<Point3d>(); B4.Add(M.Vertices[M.Faces[Indstart].A]); B4.Add(M.Vertices[M.Faces[Indstart].B]); B4.Add(M.Vertices[M.Faces[Indstart].C]); B4.Add(M.Vertices[M.Faces[Indstart].D]); B4.Add(M.Vertices[M.Faces[Indstart].A]); Cr = new PolylineCurve(B4); }
                        else
                        { List<Point3d> B3 = new List<Point3d>(); B3.Add(M.Vertices[M.Faces[Indstart].A]); B3.Add(M.Vertices[M.Faces[Indstart].B]); B3.Add(M.Vertices[M.Faces[Indstart].C]); B3.Add(M.Vertices[M.Faces[Indstart].A]); Cr = new PolylineCurve(B3); }
                    }
                }
                if (Cr == null) return;
                // Normalising the domain lets PointAt take fractions: with MinP 20 the loop
                // samples t = 0, 0.05, ..., 1, giving 21 points whose first and last coincide on
                // the closed curve.
                Cr.Domain = new Interval(0, 1);
                for (int i = 0; i <= PtCnt; i++)
                {
                    Lpt.Add(Cr.PointAt(((1.0 / PtCnt) * i)));
                }
            }
            // One accumulated push vector and one neighbour count per point, indexed by point;
            // only indices below Lpt.Count are read.
            List<Vector3d> v = new List<Vector3d>();
            List<double> N = new List<double>();
            for (int i = 0; i < Lpt.Count; i++)
            {
                for (int j = 0; j < Lpt.Count; j++)
                {
                    v.Add(new Vector3d(0, 0, 0));
                    N.Add(0.0);
                }
            }

            // Every ordered pair is visited, so a pair is handled twice; both visits add the same
            // push to i and its opposite to j, giving each point twice the push and a count of 2
            // per neighbour. Example: D = 1 and a gap of 0.6 give a push of 0.2 per visit.
            for (int i = 0; i < Lpt.Count; i++)
            {
                for (int j = 0; j < Lpt.Count; j++)
                {
                    if (i != j)
                    {
                        if (Lpt[i].DistanceTo(Lpt[j]) < (D))
                        {
                            Vector3d V = Lpt[i] - Lpt[j];
                            // Pairs closer than 0.05 are skipped, so coincident points such as the
                            // curve's matching ends are never unitised from a zero vector.
                            if (V.Length > 0.05)
                            {
                                V.Unitize();
                                V *= (0.5 * (D - Lpt[i].DistanceTo(Lpt[j])));
                                v[i] += V;
                                v[j] -= V;
                                N[i] += 1;
                                N[j] += 1;
                            }
                        }
                    }
                }
            }

            // A non-zero push implies at least one counted neighbour, so N[i] is positive here;
            // the averaged move is projected back onto the mesh so points stay on its surface.
            for (int i = 0; i < Lpt.Count; i++)
            {
                if (v[i].Length > 0)
                {
                    Point3d P = Lpt[i] + (v[i] / N[i]);
                    Lpt[i] = M.ClosestPoint(P);
                }
            }

            // Refinement runs only while below MaxP and checks the count once, so a single pass
            // may insert many points and overshoot the cap.
            if (Lpt.Count < PtCntInt)
            {
                List<int> special = new List<int>();
                // Each stored index adds the number of earlier insertions, since every insert
                // shifts later points up by one. Example: long gaps after 2 and 5 record 3 and 7;
                // inserting at 3 moves the old 5 and 6 to 6 and 7, so the second midpoint lands
                // between them.
                for (int i = 0; i < (Lpt.Count - 1); i++)
                    if (Lpt[i].DistanceTo(Lpt[i + 1]) > (0.95 * D)) special.Add(i + 1 + special.Count);
                foreach (int x in special)
                {
                    Point3d PTemp = 0.5 * (Lpt[x - 1] + Lpt[x]);
                    Lpt.Insert(x, M.ClosestPoint(PTemp));
                }
            }
            // The output is rebuilt from the current points on every solution, keeping their
            // growth order.
            Curve crv = new Polyline(Lpt).ToNurbsCurve();
            DA.SetData(0, crv);
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quarternary; }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return Properties.Resources.Growth_2;  }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("a0a13396-1b46-403a-99cc-84c7c4bf0632"); }
        }
    }
}
