/*
 * Lays a two-layer running-bond brick pattern over a surface. Inputs are read, the surface domains
 * are reset to [0,1] and a (U+1) by (V+1) point grid is sampled. V rows are then handled in pairs.
 * The lower row of each pair is filled with bricks four cells long. The upper row starts with a
 * one-cell brick and continues with two-cell bricks, so its joints fall at odd columns and never
 * line up with the first layer's. The two layers stay in separate lists through the optional
 * offset step and go to the B1 and B2 outputs.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class Brick04 : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Brick04 class.
        /// </summary>
        public Brick04()
          : base("Brick Type D", "Brick D",
              "Creates Bricks as closed polylines (Cell) on a Surface",
              "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this Component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Base Surface", "S", "Base Surface", GH_ParamAccess.item);
            pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in Base surface U direction", GH_ParamAccess.item, 15);
            pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in Base surface V direction", GH_ParamAccess.item, 15);
            pManager.AddNumberParameter("Offset Distance", "D", "Offset Distance", GH_ParamAccess.item, 0.0);
        }

        /// <summary>
        /// Registers all the output parameters for this Component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Bricks_1", "B1", "Bricks as cell", GH_ParamAccess.list);
            pManager.AddCurveParameter("Bricks_2", "B2", "Bricks as cell", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time time = new ArabesquePattern.Time();
            // If the check fails, only a warning is shown and both outputs are left unset.
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }

            List<Curve> bricks = new List<Curve>();
            List<Curve> bricks2 = new List<Curve>();
            Surface[] iS = new Surface[1];
            int iUCount = 10; int iVCount = 10; double Offsdis = 0.5;
            // A failed read returns with no output; a successful read replaces the local starting
            // values.
            if (!DA.GetData(0, ref iS[0])) { return; }
            if (!DA.GetData(1, ref iUCount)) { return; }
            if (!DA.GetData(2, ref iVCount)) { return; }
            if (!DA.GetData(3, ref Offsdis)) { return; }

            // A zero count or a null surface skips the geometry and both outputs receive empty
            // lists.
            if (iUCount != 0 && iVCount != 0 && iS[0] != null)
            {
                Interval interva = new Interval(0, 1);
                Interval intervb = new Interval(0, 1);
                List<Polyline> pLs = new List<Polyline>();
                List<Polyline> pLs2 = new List<Polyline>();

                List<Curve> Outs = new List<Curve>();
                List<Curve> Outs2 = new List<Curve>();
                List<Curve> Outss = new List<Curve>();
                List<Curve> Outss2 = new List<Curve>();
                // Unit domains let the fractional sampling steps span the whole surface.
                iS[0].SetDomain(0, interva);
                iS[0].SetDomain(1, intervb);
                Point3d[,] Pts = new Point3d[iUCount + 2, iVCount + 2];
                int ii = 0;
                // Pts is indexed [U sample, V sample]. The 1.001 bound keeps the sample at
                // parameter 1 despite rounding from repeated addition of 1/U and 1/V.
                for (double x = 0; x < 1.001; x += 1.0 / iUCount)
                {
                    int jj = 0;
                    for (double y = 0; y < 1.001; y += 1.0 / iVCount)
                    {
                        Pts[ii, jj] = iS[0].PointAt(x, y); jj++;
                    }
                    ii++;
                }
                Point3d[] TPts = new Point3d[5];
                // j advances by two. Each pass lays one first-layer row between samples j and j+1
                // and, if room remains, one second-layer row between j+1 and j+2. With V=15, j
                // runs 0 to 14, and the final row at j=14 has no second-layer row above it.
                for (int j = 0; j + 1 <= iVCount; j += 2)
                {
                    for (int i = 0; i + 1 <= iUCount; i += 4)
                    {
                        // A full four-cell brick fits while i+3 < U. Otherwise the last brick is
                        // shortened to U % 4 cells so it ends exactly at column U. With U=15,
                        // bricks start at 0, 4 and 8, and the one at 12 spans 3 cells to 15. When
                        // U is a multiple of 4, the else branch is not reached.
                        if (i + 3 < iUCount)
                        {
                            TPts[0] = Pts[i, j];
                            TPts[1] = Pts[i + 4, j];
                            TPts[2] = Pts[i + 4, j + 1];
                            TPts[3] = Pts[i, j + 1];
                            TPts[4] = Pts[i, j];
                            pLs.Add(new Polyline(TPts));
                        }
                        else
                        {
                            TPts[0] = Pts[i, j];
                            TPts[1] = Pts[i + iUCount % 4, j];
                            TPts[2] = Pts[i + iUCount % 4, j + 1];
                            TPts[3] = Pts[i, j + 1];
                            TPts[4] = Pts[i, j];
                            pLs.Add(new Polyline(TPts));
                        }
                    }
                    // The second-layer row opens with a one-cell brick between columns 0 and 1,
                    // which shifts its joints against the layer below.
                    if (j + 1 < iVCount)
                    {
                        TPts[0] = Pts[0, j + 1];
                        TPts[1] = Pts[1, j + 1];
                        TPts[2] = Pts[1, j + 2];
                        TPts[3] = Pts[0, j + 2];
                        TPts[4] = Pts[0, j + 1];
                        pLs2.Add(new Polyline(TPts));
                        //For the other layer
                        for (int i = 1; i <= iUCount - 1; i += 2)
                        {
                            if (i < iUCount - 1)
                            {
                                TPts[0] = Pts[i, j + 1];
                                TPts[1] = Pts[i + 2, j + 1];
                                TPts[2] = Pts[i + 2, j + 2];
                                TPts[3] = Pts[i, j + 2];
                                TPts[4] = Pts[i, j + 1];
                                pLs2.Add(new Polyline(TPts));
                            }
                            else
                            {
                                TPts[0] = Pts[i, j + 1];
                                TPts[1] = Pts[i + 1, j + 1];
                                TPts[2] = Pts[i + 1, j + 2];
                                TPts[3] = Pts[i, j + 2];
                                TPts[4] = Pts[i, j + 1];
                                pLs2.Add(new Polyline(TPts));

                            }
                        }
                    }
                }
                if (Offsdis > 0)
                {
                    foreach (var item in pLs)
                    {
                        double face1, face2;
                        iS[0].ClosestPoint(item.CenterPoint(), out face1, out face2);
                        // Each outline is offset by the negated distance in a plane normal to the
                        // surface at its centre, with tolerance 0.01 and no corner treatment. A
                        // null result becomes an empty array, so that brick is dropped, and Outs
                        // is cleared per brick so different bricks are never joined.
                        Outs.AddRange(item.ToPolylineCurve().Offset(new Plane(item.CenterPoint(), iS[0].NormalAt(face1, face2)), -1.0 * Offsdis, .01, CurveOffsetCornerStyle.None) ?? new Curve[0]);
                        Outss.AddRange(Curve.JoinCurves(Outs));
                        Outs.Clear();
                    }
                    bricks = Outss;
                    foreach (var item in pLs2)
                    {
                        double face1, face2;
                        iS[0].ClosestPoint(item.CenterPoint(), out face1, out face2);
                        // Second-layer bricks go through the same offset into their own list,
                        // keeping B1 and B2 apart.
                        Outs2.AddRange(item.ToPolylineCurve().Offset(new Plane(item.CenterPoint(), iS[0].NormalAt(face1, face2)), -1.0 * Offsdis, .01, CurveOffsetCornerStyle.None) ?? new Curve[0]);
                        Outss2.AddRange(Curve.JoinCurves(Outs2));
                        Outs2.Clear();
                    }
                    bricks2 = Outss2;
                }
                else
                {
                    // With a zero or negative distance, the raw outlines of each layer are output
                    // unchanged.
                    foreach (var item in pLs)
                    {
                        Outss.Add(item.ToPolylineCurve());
                    }
                    bricks = Outss;
                    foreach (var item in pLs2)
                    {
                        Outss2.Add(item.ToPolylineCurve());
                    }
                    bricks = Outss;
                    bricks2 = Outss2;
                }

            }
            // Both outputs are set even when the guard skipped the geometry, in which case they
            // are empty lists.
            DA.SetDataList(0, bricks);
            DA.SetDataList(1, bricks2);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_br4;
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.senary; }
        }

        public override Guid ComponentGuid
        {
            // Saved definitions locate the component by this identifier, so it must not change.
            get { return new Guid("c4ec091e-2d8a-43d2-b51e-4192fce07377"); }
        }
    }
}
