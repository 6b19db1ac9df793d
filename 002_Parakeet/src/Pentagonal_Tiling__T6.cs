/*
 * Builds a periodic tiling of irregular pentagons as a Grasshopper component. SolveInstance reads
 * a plane, a size, a rotation value and two cell counts, and builds one pentagon pA from them. It
 * then adds three copies joined edge to edge: one by a half turn, one by a rotation about a
 * vertex, and one by a further half turn. Two vertex differences between the copies give the
 * lattice steps, and each grid cell adds translated duplicates of all four pentagons to the output
 * list. Nothing is computed when the time check fails.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Collections;

using Accord.MachineLearning;
using static Parakeet.ArabesquePattern;
using System.Windows.Forms;

namespace Parakeet
{
    public class Pentagonal_Tiling__T6 : GH_Component
    {
        public Pentagonal_Tiling__T6()
          : base("Pentagonal Tiling 06", "PTiling 06", "Creates a Euclidean Iregular Pentagonal tiling ", "Parakeet", "Tiling")
        {
        }


        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddNumberParameter("Rotation", "R", "Rotation", GH_ParamAccess.item, 0.25);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 4);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
            }
            else



            {
                Plane pln = new Plane();
                double gridsize = 1;
                double rotation = 1;
                int Xcnt = 5;
                int Ycnt = 5;

                if (!DA.GetData<Plane>(0, ref pln)) return;
                if (!DA.GetData<double>(1, ref gridsize)) return;
                if (!DA.GetData<double>(2, ref rotation)) return;
                if (!DA.GetData<int>(3, ref Xcnt)) return;
                if (!DA.GetData<int>(4, ref Ycnt)) return;

                List<Point3d> reference = new List<Point3d>();
                List<Point3d> verticesA = new List<Point3d>();
                List<Point3d> verticesB = new List<Point3d>();

                List<Polyline> clip = new List<Polyline>();
                List<Polyline> plates = new List<Polyline>();

                Point3d o = pln.Origin;


                Vector3d h = pln.XAxis * gridsize;

                Point3d p = pln.Origin + h;
                Line GridLine = new Line(pln.Origin, p);
                // The input becomes the corner angle; the default 0.25 gives about 0.5649 + 0.1571
                // ≈ 0.722 rad.
                double angle = 2.25953010085112 * rotation + Math.PI / 20;

                Vector3d P1 = pln.XAxis * (-1 * gridsize);
                // Rotating the reversed X step clockwise relative to the plane normal by twice the
                // angle places c one Size away from p.
                P1.Rotate(2 * angle, -1 * pln.ZAxis);

                Point3d c = p + P1;
                Vector3d P2 = -1 * P1;
                // f lies one Size from c, with the turn between edges p-c and c-f set by π minus
                // the angle.
                P2.Rotate(Math.PI - angle, -1 * pln.ZAxis);

                Point3d f = c + P2;

                double dist = o.DistanceTo(f);
                // h1 = dist / (2·sin(angle/2)) is the leg of an isosceles triangle on base o-f
                // whose apex angle equals angle. Turning the base direction by π/2 − angle/2 aims
                // along that leg, so d is the apex, with |od| = |df| = h1.
                double h1 = dist / 2 / Math.Cos(Math.PI / 2 - angle / 2);

                Vector3d lowDiag2 = f - o;
                lowDiag2.Rotate(Math.PI / 2 - angle / 2, pln.ZAxis);
                lowDiag2.Unitize();
                Vector3d LowDiag = h1 * lowDiag2;

                Point3d d = o + LowDiag;

                reference.Add(o);
                reference.Add(p);
                reference.Add(c);
                reference.Add(f);
                reference.Add(d);
                reference.Add(o);


                // Vertex order o, p, c, f, d fixes the indices read from verticesA and verticesB
                // below.
                Polyline pA = new Polyline(reference);
                Polyline pB = pA.Duplicate();

                // A half turn about the midpoint of d-o gives pB, which shares edge d-o with pA.
                Point3d midpoint = new Point3d(((d + o) / 2).X, ((d + o) / 2).Y, ((d + o) / 2).Z);
                Transform TmB = Transform.Rotation(Math.PI, pln.ZAxis, midpoint);


                pB.Transform(TmB);
                Polyline pC = pA.Duplicate();

                // Since d is equidistant from o and f with apex angle equal to angle, rotating pA
                // by angle about d carries o onto f, so pC shares edge d-f with pA.
                Transform TmC = Transform.Rotation(angle, pln.ZAxis, d);

                // The Greville points of a polyline's degree-1 curve are its vertices, so
                // verticesA[5] repeats verticesA[0].
                pC.Transform(TmC);  verticesA.AddRange(pC.ToNurbsCurve().GrevillePoints());;


                Polyline pD = pC.Duplicate();


                // A half turn about the midpoint of pC's edge between vertices 4 and 3 gives pD,
                // which shares that edge with pC.
                Line dtD = new Line(verticesA[4], verticesA[3]);
                Point3d RPoint = dtD.PointAt(0.5);
                Transform Tmd = Transform.Rotation(Math.PI, pln.ZAxis, RPoint); pD.Transform(Tmd);

                verticesB.AddRange(pD.ToNurbsCurve().GrevillePoints());



                // The column step runs from pD's vertex 1 to pC's vertex 0; the row step runs from
                // p to pC's vertex 2.
                Vector3d SnVv = verticesA[0] - verticesB[1];

                Vector3d FNv = verticesA[2] - p;


                // Four polylines per cell; the defaults 3 by 4 give 48, and a zero or negative
                // count leaves the list empty.
                for (int i = 0; i < Ycnt; i++)
                {
                    for (int j = 0; j < Xcnt; j++)
                    {
                        Polyline pA1 = pA.Duplicate();
                        Polyline pB1 = pB.Duplicate();
                        Polyline pC1 = pC.Duplicate();
                        Polyline pD1 = pD.Duplicate();

                        Vector3d FinalV = j * SnVv + i * FNv;
                        Transform FinalT = Transform.Translation(FinalV);

                        pA1.Transform(FinalT);
                        pB1.Transform(FinalT);
                        pC1.Transform(FinalT);
                        pD1.Transform(FinalT);


                        plates.Add(pA1);
                        plates.Add(pB1);
                        plates.Add(pC1);
                        plates.Add(pD1);
                    }

                }


                // Output order is row, then column, then pA, pB, pC, pD.
                DA.SetDataList(0, plates);
            }
        }
        public override GH_Exposure Exposure => GH_Exposure.quinary;
        protected override System.Drawing.Bitmap Icon => Properties.Resources.T6;

        /// <summary>
        /// Grasshopper identifies this component type in saved definitions by this Guid, so it must
        /// stay unchanged.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("6a996fd1-8cb4-4b4c-957b-6f04acc52de5"); }
        }
    }
}
