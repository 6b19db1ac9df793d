/*
 * Splits a rectangular planar tile into fracture-like pieces by cutting each piece again and again
 * with a jittered curve. The rectangle built from P, X and Y becomes one planar Brep. Each
 * iteration draws a curve across the longer side of every piece's bounding box, splits the face
 * with it, and collects the faces as the pieces for the next iteration. Pieces at or below the
 * area T, or whose split returns null, are carried over whole. One Random seeded from S drives
 * every offset, so identical inputs give the same pattern.
 */
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Parakeet
{
    public class CeramicCracks : GH_Component
    {
        public CeramicCracks()
          : base("Fracture Pattern A", "FractureA", "Generates a Fracture pattern that resembles cracking or shattering patterns on a tile", "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Base Plane", "P", "Surface Base Plane", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("X", "X", "Base Tile's X Dimension in base Plane's X Direction ", GH_ParamAccess.item, 10);
            pManager.AddNumberParameter("Y", "Y", "Base Tile's X Dimension in base Plane's Y Direction", GH_ParamAccess.item, 10);
            pManager.AddNumberParameter("A", "A", "Angles Deviation", GH_ParamAccess.item, 0.6);
            pManager.AddIntegerParameter("G", "G", "Number of Cracks in next generations", GH_ParamAccess.item, 2);
            pManager.AddIntegerParameter("Seed", "S", "an Integer number changing the random behavior", GH_ParamAccess.item, 2);
            pManager.AddIntegerParameter("Iteration", "Itr", "Number of Iterations (Growing Steps) ", GH_ParamAccess.item, 10);
            pManager.AddNumberParameter("Tolerance", "T", "Calculation Tolerance", GH_ParamAccess.item, 1.0);
            // Hides the base plane's preview in the viewport.
            pManager.HideParameter(0);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Cracked Surfaces", "C", "Cracked Surfaces", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time timechecking = new ArabesquePattern.Time();
            if (timechecking.TimeChecking() == false)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timechecking.GetMessage());
                return;
            }
            Plane P;
            P = new Plane();
            double X = 10.0;
            double Y = 10.0;
            double A = 0.5;
            int P1 = 2;
            int S = 5;
            int It = 5;
            double T = 0.1;
            if (!DA.GetData(0, ref P)) { return; }
            if (!DA.GetData(1, ref X)) { return; }
            if (!DA.GetData(2, ref Y)) { return; }
            if (!DA.GetData(3, ref A)) { return; }
            if (!DA.GetData(4, ref P1)) { return; }
            if (!DA.GetData(5, ref S)) { return; }
            if (!DA.GetData(6, ref It)) { return; }
            if (!DA.GetData(7, ref T)) { return; }
            Random r = new Random(S);
            Curve Rec1 = new Rectangle3d(P, X, Y).ToNurbsCurve();
            List<Brep> CC = new List<Brep>();
            List<Brep> Faces = new List<Brep>();
            CC.Add(Brep.CreatePlanarBreps(Rec1, 0.01)[0]);
            for (int i = 0; i < It; i++)
            {
                // CC is only read while Faces collects results, and the two are swapped after the
                // pass. Pieces made in this iteration are not cut again until the next one.
                for (int j = 0; j < CC.Count; j++)
                {
                    // The box is in world axes, not in P, and all four corners take its minimum Z.
                    // Nor-Sor runs along X at minimum Y, and Sor-Nem runs along Y at maximum X.
                    BoundingBox BB = CC[j].GetBoundingBox(true);
                    Point3d PtNor = BB.Corner(true, true, true);
                    Point3d PtSor = BB.Corner(false, true, true);
                    Point3d PtNem = BB.Corner(false, false, true);
                    Point3d PtSem = BB.Corner(true, false, true);
                    double TL = 0.0;
                    foreach (Curve C in CC[j].Edges)
                        TL += C.GetLength();
                    // T is an area threshold: a piece at or below it stops being cut and is passed
                    // through unchanged.
                    if (CC[j].GetArea() > T)
                    {
                        List<Point3d> Output = new List<Point3d>();
                        Point3d Mid1;
                        Mid1 = new Point3d();
                        Point3d Mid2;
                        Mid2 = new Point3d();
                        // If the X extent is larger, the cut runs from the middle of the minimum-Y
                        // edge to the middle of the maximum-Y edge, crossing the longer side.
                        // Otherwise it runs between the midpoints of the maximum-X and minimum-X
                        // edges.
                        if (PtNor.DistanceTo(PtSor) > PtSor.DistanceTo(PtNem))
                        {
                            Mid1 = 0.5 * PtNor + 0.5 * PtSor;
                            Mid2 = 0.5 * PtNem + 0.5 * PtSem;
                            Vector3d V1 = Mid2 - Mid1;
                            // A quarter turn about P's Z axis turns the cut direction into the
                            // sideways direction used for jitter.
                            V1.Rotate(Math.PI / 2, P.ZAxis);
                            V1.Unitize();
                            // Makes G+1 points as ii/G goes from Mid2 (ii = 0) to Mid1 (ii = G).
                            // Each point moves sideways by A times a random factor from -0.50 to
                            // 0.49 times the cut length. With G = 2, A = 0.6 and a 10-unit cut,
                            // the end and middle points shift between -3.0 and 2.94. The fraction
                            // needs G of at least 1.
                            for (int k = P1, ii = 0; !(ii > k); ii++)
                            {
                                Point3d Mid3 = ii / (k * 1.0) * Mid1 + (1.0 - ii / (k * 1.0)) * Mid2 + V1 * A * (r.Next(-50, 50) / 100.0) * Mid1.DistanceTo(Mid2);
                                Output.Add(Mid3);
                            }
                        }
                        else
                        {
                            Mid1 = 0.5 * PtSor + 0.5 * PtNem;
                            Mid2 = 0.5 * PtSem + 0.5 * PtNor;
                            Vector3d V1 = Mid2 - Mid1;
                            V1.Rotate(Math.PI / 2, P.ZAxis);
                            V1.Unitize();
                            for (int k = P1, ii = 0; !(ii > k); ii++)
                            {
                                Point3d Mid3 = ii / (k * 1.0) * Mid1 + (1.0 - ii / (k * 1.0)) * Mid2 + V1 * A * (r.Next(-50, 50) / 100.0) * Mid1.DistanceTo(Mid2);
                                Output.Add(Mid3);
                            }
                        }
                        // A degree-3 control-point curve through the jittered points is the
                        // cutter. If the split returns null the piece is kept whole; otherwise
                        // each resulting face becomes its own Brep.
                        Curve Curv = Curve.CreateControlPointCurve(Output, 3);
                        Curve[] IC = new Curve[] { Curv };
                        Brep Br = CC[j].Faces[0].Split(IC, 0.01);
                        if (Br == null) { Faces.Add(CC[j]); continue; }
                        for (int k = 0; k < Br.Faces.Count; k++) Faces.Add(Br.Faces.ExtractFace(k));
                    }
                    else
                    {
                        Faces.Add(CC[j]);
                    }
                }
                CC.Clear();
                CC.AddRange(Faces);
                Faces.Clear();
            }
            DA.SetDataList(0, CC);
        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.CeramicCracks;
            }
        }
        public override Guid ComponentGuid
        {
            get
            {
                return new Guid("6329b89b-4baa-4e9b-a5f5-a6ddf94e88e1");
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quarternary; }
        }
    }
}
