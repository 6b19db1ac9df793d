/*
 * Draws Chladni-style nodal lines. A 0.01-spaced grid on the unit square around the origin is
 * Delaunay-triangulated, and each vertex is lifted to a height built from two cosine products of N
 * and M. The mesh is then cut with the world XY plane, so the cut polylines are the places where
 * that height is zero. These are scaled and returned, and the routine runs only when N, M and
 * length are all positive.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Geometry;
using System.Drawing;
using Rhino.Collections;
using Grasshopper.Kernel.Geometry.Delaunay;

namespace Parakeet
{
    public class Cymatics : GH_Component
    {
        public Cymatics()
          : base("Cymatic Pattern Ex ", "Cymatics Ex",
            "[Experimental Component] Creates Cymatic patterns (Also Known as Chladni Plates; https://monoskop.org/Ernst_Chladni) Note: ‘N’ and ‘M’ Numbers should have different values",
            "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddIntegerParameter("N", "N", "‘N’ Factor", GH_ParamAccess.item, 50);
            pManager.AddIntegerParameter("M", "M", "‘M’ Factor", GH_ParamAccess.item, 20);
            pManager.AddNumberParameter("Length", "L", "Length of the Plate", GH_ParamAccess.item, 5);

        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Cymatics", "C", "Cymatic Pattern", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time AppTimer = new ArabesquePattern.Time();
            if (!AppTimer.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, AppTimer.GetMessage());
            }
            else
            {
                int N = 1;
                int M = 1;
                double length = 20;

                if (!DA.GetData(0, ref N)) { return; }
                if (!DA.GetData(1, ref M)) { return; }
                if (!DA.GetData(2, ref length)) { return; }

                List<Polyline> PL = new List<Polyline>();
                // Non-positive values skip everything and leave the output unset; this check also
                // keeps the later 10 / length division away from zero.
                if (N > 0 && M > 0 && length > 0)
                {
                    List<Point3d> pts = new List<Point3d>();
                    List<Point3d> dpts = new List<Point3d>();
                    List<Point3d> xyz = new List<Point3d>();

                    // Floating steps of 0.01 from -0.5 toward 0.5 give about 101 values per axis;
                    // the exact count depends on rounding in the running sum.
                    for (double i = -0.5; i <= 0.5; i += 0.01)
                    {
                        for (double j = -0.5; j <= 0.5; j += 0.01)
                        {
                            pts.Add(new Point3d(i, j, 0));
                        }
                    }
                    Node2List nl = new Node2List();
                    for (int i = 0; i < pts.Count; i++) nl.Append(new Node2(pts[i].X, pts[i].Y));
                    Mesh meshbase = new Mesh();
                    List<Face> tempface = new List<Face>();
                    // The grid is triangulated in XY, and the faces found here feed Solve_Mesh,
                    // which builds the mesh from the same node list.
                    tempface = Solver.Solve_Faces(nl,0);
                    meshbase = Solver.Solve_Mesh(nl,0, ref tempface);

                    foreach (Point3f pt3F in meshbase.Vertices)
                    {
                        Point3d pt3d = (Point3d)pt3F;
                        // Height is cos(NπX)cos(MπY) − cos(MπX)cos(NπY) on the unscaled
                        // coordinates, while X and Y are stretched by length. At the origin the
                        // height is 1 − 1 = 0, and when N equals M it is zero everywhere.
                        xyz.Add(new Point3d(pt3d.X * length, pt3d.Y * length, Math.Cos(N * Math.PI * pt3d.X) * Math.Cos(M * Math.PI * pt3d.Y) - (Math.Cos(M * Math.PI * pt3d.X) * Math.Cos(N * Math.PI * pt3d.Y))));
                    }
                    // Vertices are replaced in the same order they were read, so the existing
                    // faces still index the right points.
                    meshbase.Vertices.Clear();
                    meshbase.Vertices.AddVertices(xyz);

                    Mesh cymaticbase = new Mesh();
                    List<Point3d> vertbase = new List<Point3d>();
                    List<MeshFace> facebase = new List<MeshFace>();

                    for (int i = 0; i < meshbase.Vertices.Count; i++)
                    {
                        vertbase.Add((Point3d)meshbase.Vertices[i]);
                    }
                    for (int i = 0; i < meshbase.Faces.Count; i++)
                    {
                        facebase.Add(meshbase.Faces[i]);
                    }

                    cymaticbase.Vertices.AddVertices(vertbase);
                    cymaticbase.Faces.AddFaces(facebase);


                    cymaticbase.UnifyNormals();
                    cymaticbase.Flip(false,false,true);

                    // Cutting with the XY plane returns the contours where the height equals zero,
                    // that is, the nodal lines.
                    Polyline[] intersect = Rhino.Geometry.Intersect.Intersection.MeshPlane(cymaticbase, new Plane(new Point3d(0, 0, 0), new Vector3d(0, 0, 1)));
                    foreach (Polyline poly in intersect)
                    {
                        // Scaling about the origin by 10 / length undoes the earlier stretch. With
                        // length 5, a vertex at X 0.5 went to 2.5 and now ends at 5, the same
                        // place it reaches for any length.
                        Transform scale = Transform.Scale(new Point3d(0, 0, 0), 10 / length);
                        poly.ToPolylineCurve().Smooth(1, true, true, true, true, SmoothingCoordinateSystem.CPlane);
                        poly.Transform(scale);
                        PL.Add(poly);
                    }
                    DA.SetDataList(0, PL);
                }
            }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_cyma;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("332087ef-2cf9-4fc1-a2f4-f2011d492972"); }
        }
    }
}
