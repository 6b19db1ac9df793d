/*
 * Builds a periodic tiling of irregular pentagons as a Grasshopper component. SolveInstance reads
 * a plane, a size, a rotation value and two cell counts, and constructs one pentagon from them. It
 * then derives seven more by mirroring, half turns and a plane-to-plane rotation, so that the
 * copies share edges. Two vertex differences between those copies serve as lattice steps: every
 * grid cell duplicates the eight pentagons, shifts them by its step sum and turns the result by a
 * fixed angle about the derived origin. Nothing is computed when the time check fails.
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
    public class Pentagonal_Tiling__T13 : GH_Component
    {
        public Pentagonal_Tiling__T13()
          : base("Pentagonal Tiling 13", "PTiling 13", "Creates a Euclidean Iregular Pentagonal tiling", "Parakeet", "Tiling")
        {
        }


        /// <summary>
        /// Every input has a default, so the early returns in SolveInstance only trigger when a
        /// wired source supplies no data.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0,0,0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddNumberParameter("Rotation", "R", "Rotation", GH_ParamAccess.item, 0.8);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            
            // When TimeChecking returns false, only the warning from GetMessage is shown and no
            // output is set.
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

                // Any failed read returns before geometry is built, leaving the output empty.
                if (!DA.GetData<Plane>(0, ref pln)) return;
                if (!DA.GetData<double>(1, ref gridsize)) return;
                if (!DA.GetData<double>(2, ref rotation)) return;
                if (!DA.GetData<int>(3, ref Xcnt)) return;
                if (!DA.GetData<int>(4, ref Ycnt)) return;

                List<Point3d> reference = new List<Point3d>();
                List<Point3d> verticesA = new List<Point3d>();
                List<Point3d> verticesB = new List<Point3d>();
                List<Point3d> verticesC = new List<Point3d>();
                List<Point3d> verticesD= new List<Point3d>();
                List<Point3d> verticesE = new List<Point3d>();

                // Inputs 0 to 1 map onto angles π/4 to 3π/4; the default 0.8 gives 0.4π + 0.25π =
                // 0.65π, about 2.04 rad.
                rotation = (rotation * Math.PI / 2) + Math.PI / 4;

                

                List<Polyline> clip = new List<Polyline>();
                List<Polyline> plates = new List<Polyline>();

                
                Point3d o = pln.Origin;
                Vector3d x = pln.XAxis * -1;
                
                // A Plane's XAxis is a unit vector, so p1 sits one unit from the origin along
                // negative X whatever Size is.
                Point3d p1 = pln.Origin + x;

                Vector3d Ap = pln.XAxis * gridsize;


                // Edge p1-A has length Size and leans at the mapped angle from the plane X axis.
                Ap.Rotate(rotation, pln.ZAxis);

                Point3d A = p1 + Ap;



                Vector3d ZR1 = -1 * Ap;
                // A quarter turn of the reversed edge makes the corner at A a right angle, with
                // A-C also of length Size.
                ZR1.Rotate(Math.PI / 2, pln.ZAxis);
                Point3d C = A + ZR1;


                Vector3d CD = -1 * ZR1;
                CD.Rotate(2 * Math.PI - 2 * rotation, pln.ZAxis);
                // The doubling makes edge C-D twice Size; its direction is the reverse of A-C
                // turned by 2π minus twice the angle.
                Point3d D = C + 2 * CD;
                
                Line AB = new Line(o, p1);
                Line CE = new Line(D, -1 * pln.YAxis, 1);

                //Intersect OP1 and CE
                double a;
                double b;
                // With finite segments disabled both lines are treated as infinite, so o moves to
                // where the line through o and p1 meets the line through D along the plane Y axis.
                Rhino.Geometry.Intersect.Intersection.LineLine(AB, CE, out a, out b, 0.01, false);
                o = AB.PointAt(a);

                reference.Add(o);
                reference.Add(p1);
                reference.Add(A);
                reference.Add(C);
                reference.Add(D);
                reference.Add(o);


                // Vertex order o, p1, A, C, D fixes the indices read from the vertex lists below.
                Polyline pA = new Polyline(reference); clip.Add(pA);

                Polyline pB = pA.Duplicate();

                // This plane contains the o-p1 direction and the plane normal, so mirroring in it
                // reflects pA across line o-p1, and pB shares that edge.
                Plane p = new Plane(o, p1 - o, pln.ZAxis);

                Transform M = Transform.Mirror(p);

                pB.Transform(M);

                clip.Add(pB);

                // For the degree-1 curve of a polyline the Greville points are its vertices, so
                // each vertex list has index 5 repeating index 0.
                verticesE.AddRange(pB.ToNurbsCurve().GrevillePoints());
                Polyline pC = pA.Duplicate();

                Point3d ton1 = (D + C) / 2;
                // A half turn about the midpoint of C-D gives pC, which shares that edge with pA.
                Transform T1 = Transform.Rotation(Math.PI, pln.ZAxis, ton1);
                pC.Transform(T1);
                clip.Add(pC);

                verticesB.AddRange(pC.ToNurbsCurve().GrevillePoints());



                Polyline pD = pC.Duplicate();
                // Mirror line through pC's first two vertices, so pD shares that edge with pC.
                Plane PpD = new Plane(verticesB[0], verticesB[1] - verticesB[0], pln.ZAxis);



                Transform M2 = Transform.Mirror(PpD);
                pD.Transform(M2);
                clip.Add(pD);

                Polyline pE = pC.Duplicate();


                
                Vector3d v1 = verticesB[2] - verticesB[3];
                Vector3d v2 = v1;
                v2.Rotate(Math.PI / 2, pln.ZAxis);

                Vector3d v3 = verticesB[2] - verticesB[1];
                Vector3d v4 = v3;
                v4.Rotate(Math.PI / 2, pln.ZAxis);

                

                // Both planes sit at verticesB[2] with the same normal, so the mapping is a
                // rotation about that vertex turning the direction toward verticesB[3] onto the
                // direction toward verticesB[1].
                Transform M3 = Transform.PlaneToPlane(new Plane(verticesB[2], v1, v2), new Plane(verticesB[2], v3, v4));
                pE.Transform(M3);
                clip.Add(pE);

                verticesC.AddRange(pE.ToNurbsCurve().GrevillePoints());

                Polyline pF = pE.Duplicate();
                // pF mirrors pE across the line through pE's first two vertices.
                Plane PpE = new Plane(verticesC[0], verticesC[1] - verticesC[0], pln.ZAxis);
               

               

                Transform M4 = Transform.Mirror(PpE);
                pF.Transform(M4);
                clip.Add(pF);


                verticesD.AddRange(pF.ToNurbsCurve().GrevillePoints());
               

                Point3d ton2 = (verticesD[3] + verticesD[4]) / 2;

                // One half turn about the midpoint of pF's edge between vertices 3 and 4 produces
                // both pG from pF and pH from pE.
                Transform ToN2 = Transform.Rotation(Math.PI, pln.ZAxis, ton2);

                Polyline pG = pF.Duplicate();
                pG.Transform(ToN2);
                clip.Add(pG);

                Polyline pH = pE.Duplicate();
                pH.Transform(ToN2);
                clip.Add(pH);

                verticesA.AddRange(pH.ToNurbsCurve().GrevillePoints());

               

                // Fixed rotation about o, clockwise relative to the plane normal, applied to every
                // tile after its translation.
                Transform TA = Transform.Rotation(0.46199891964555784, -1 * pln.ZAxis, o);


                // Lattice steps of the eight-tile cell: addonX runs from pB's vertex 4 to C,
                // addonY from A to pH's vertex 2.
                Vector3d addonX = C - verticesE[4];
                Vector3d addonY = verticesA[2] - A;

                // Xcnt by Ycnt cells of eight polylines each; the defaults 3 and 1 give 24, and a
                // zero or negative count gives an empty list.
                for (int i = 0; i < Ycnt; i++)
                {
                    for (int j = 0; j < Xcnt; j++)
                    {
                        Polyline a1 = pA.Duplicate();
                        Polyline b1 = pB.Duplicate();
                        Polyline c1 = pC.Duplicate();
                        Polyline d1 = pD.Duplicate();
                        Polyline e1 = pE.Duplicate();
                        Polyline f1 = pF.Duplicate();
                        Polyline g1 = pG.Duplicate();
                        Polyline h1 = pH.Duplicate();



                        // Cell (i, j) is offset by j·addonX + i·addonY; for example, j = 2, i = 0
                        // shifts it by twice addonX.
                        Vector3d FinalV = j * addonX + i * addonY;
                        Transform FinalT = Transform.Translation(FinalV);
                        a1.Transform(FinalT);
                        b1.Transform(FinalT);
                        c1.Transform(FinalT);
                        d1.Transform(FinalT);
                        e1.Transform(FinalT);
                        f1.Transform(FinalT);
                        g1.Transform(FinalT);
                        h1.Transform(FinalT);

                        // Rotating after translating turns the whole lattice rigidly about o
                        // instead of spinning each cell in place.
                        a1.Transform(TA);
                        b1.Transform(TA);
                        c1.Transform(TA);
                        d1.Transform(TA);
                        e1.Transform(TA);
                        f1.Transform(TA);
                        g1.Transform(TA);
                        h1.Transform(TA);

                        plates.Add(a1);
                        plates.Add(b1);
                        plates.Add(c1);
                        plates.Add(d1);
                        plates.Add(e1);
                        plates.Add(f1);
                        plates.Add(g1);
                        plates.Add(h1);

                    }

                }



                // Output order is row, then column, then tiles a to h.
                DA.SetDataList(0, plates);
            }
        }
        public override GH_Exposure Exposure => GH_Exposure.quinary;
        protected override System.Drawing.Bitmap Icon => Properties.Resources.T13;

        /// <summary>
        /// Grasshopper identifies this component type in saved definitions by this Guid, so it must
        /// stay unchanged.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("30cb9b81-c9dd-4fd8-ac64-58217d2dd1e9"); }
        }
    }
}
