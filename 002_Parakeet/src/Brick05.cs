/*
 * Splits every cell of a surface grid into two half bricks, turning the split direction in a
 * checkerboard so neighbouring cells lie crosswise. Inputs are read, the surface domains are reset
 * to [0,1] and a (U+1) by (V+1) point grid is sampled. Each cell is then cut either across U or
 * across V at edge midpoints, depending on the parity of its indices. The resulting outlines are
 * optionally offset in planes normal to the surface and output as a single list.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class Brick05 : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Brick05 class.
        /// </summary>
        public Brick05()
          : base("Brick Type E", "Brick E",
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
            pManager.AddCurveParameter("Bricks", "B", "Bricks as cell", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time time = new ArabesquePattern.Time();
            // If the check fails, only a warning is shown and the output is left unset.
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }

            List<Curve> bricks = new List<Curve>();
            Surface[] iS = new Surface[1];
            int iUCount = 10; int iVCount = 10; double Offsdis = 0.5;
            // A failed read returns with no output; a successful read replaces the local starting
            // values.
            if (!DA.GetData(0, ref iS[0])) { return; }
            if (!DA.GetData(1, ref iUCount)) { return; }
            if (!DA.GetData(2, ref iVCount)) { return; }
            if (!DA.GetData(3, ref Offsdis)) { return; }

            // A zero count or a null surface skips the geometry and outputs an empty list.
            if (iUCount != 0 && iVCount != 0 && iS[0] != null)
            {
                Interval interva = new Interval(0, 1);
                Interval intervb = new Interval(0, 1);
                List<Polyline> pLs = new List<Polyline>();
                List<Curve> Outs = new List<Curve>();
                List<Curve> Outss = new List<Curve>();
                iS[0].SetDomain(0, interva);
                iS[0].SetDomain(1, intervb);
                Point3d[,] Pts = new Point3d[iUCount + 2, iVCount + 2];
                int ii = 0;
                // Pts is indexed [U sample, V sample]. The 1.001 bound keeps the sample at
                // parameter 1 despite floating-point rounding from the repeated steps.
                for (double x = 0; x < 1.001; x += 1.0 / iUCount)
                {
                    int jj = 0;
                    for (double y = 0; y < 1.001; y += 1.0 / iVCount)
                    {
                        Pts[ii, jj] = iS[0].PointAt(x, y); jj++;
                    }
                    ii++;
                }
                Point3d[] Line2 = new Point3d[5];
                Point3d[] Line3 = new Point3d[5];

                // Every cell adds exactly two polylines to pLs, so the list holds 2·U·V outlines.
                // With the defaults 15 by 15, that is 450.
                for (int j = 0; j + 1 <= iVCount; j++)
                {

                    for (int i = 0; i + 1 <= iUCount; i++)
                    {
                        // This compares the parities of i and j. It is true for (0,0) and (1,1)
                        // and false for (1,0) and (0,1), which gives the checkerboard of split
                        // directions.
                        if (i % 2 == 0 == (j % 2 == 0))
                        {
                            // The cell is cut at the midpoints of its bottom and top edges into a
                            // left half (Line2) and a right half (Line3). Midpoints are averages
                            // of the sampled corner points in 3D, not surface evaluations, so on a
                            // curved surface they lie on the chord between corners.
                            Line2[0] = Pts[i, j];
                            Line2[1] = (Pts[i + 1, j] + Pts[i, j]) / 2.0;
                            Line2[2] = (Pts[i + 1, j + 1] + Pts[i, j + 1]) / 2.0;
                            Line2[3] = Pts[i, j + 1];
                            Line2[4] = Pts[i, j];
                            pLs.Add(new Polyline(Line2));

                            Line3[1] = Pts[i + 1, j];
                            Line3[0] = (Pts[i + 1, j] + Pts[i, j]) / 2.0;
                            Line3[2] = Pts[i + 1, j + 1];
                            Line3[3] = (Pts[i + 1, j + 1] + Pts[i, j + 1]) / 2.0;
                            Line3[4] = (Pts[i + 1, j] + Pts[i, j]) / 2; ;
                            pLs.Add(new Polyline(Line3));

                        }
                        else
                        {
                            // The cell is cut at the midpoints of its two side edges into a lower
                            // half (Line2) and an upper half (Line3). Each outline repeats its
                            // first point to close.
                            Line2[0] = Pts[i, j];
                            Line2[1] = Pts[i + 1, j];
                            Line2[2] = (Pts[i + 1, j] + Pts[i + 1, j + 1]) / 2.0;
                            Line2[3] = (Pts[i, j] + Pts[i, j + 1]) / 2.0;
                            Line2[4] = Pts[i, j];
                            pLs.Add(new Polyline(Line2));

                            Line3[0] = (Pts[i, j] + Pts[i, j + 1]) / 2.0;
                            Line3[1] = (Pts[i + 1, j] + Pts[i + 1, j + 1]) / 2.0;
                            Line3[2] = Pts[i + 1, j + 1];
                            Line3[3] = Pts[i, j + 1];
                            Line3[4] = (Pts[i, j] + Pts[i, j + 1]) / 2.0;
                            pLs.Add(new Polyline(Line3));
                        }
                    }
                }
                if (Offsdis > 0)
                {
                    foreach (var item in pLs)
                    {
                        double face1, face2;
                        iS[0].ClosestPoint(item.CenterPoint(), out face1, out face2);
                        // The offset uses the surface normal nearest the outline's centre, the
                        // negated distance and tolerance 0.01. A null result becomes an empty
                        // array, dropping that half brick, and clearing Outs keeps halves from
                        // being joined to each other.
                        Outs.AddRange(item.ToPolylineCurve().Offset(new Plane(item.CenterPoint(), iS[0].NormalAt(face1, face2)), -1.0 * Offsdis, .01, CurveOffsetCornerStyle.None) ?? new Curve[0]);
                        Outss.AddRange(Curve.JoinCurves(Outs));
                        Outs.Clear();
                    }
                    bricks = Outss;
                }
                else
                {
                    // With a zero or negative distance, the half-brick outlines are output
                    // unchanged.
                    foreach (var item in pLs)
                    {
                        Outss.Add(item.ToPolylineCurve());
                    }
                    bricks = Outss;
                }

            }
            // When the guard skipped the geometry, the output is an empty list.
            DA.SetDataList(0, bricks);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_br5;
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.senary; }
        }

        public override Guid ComponentGuid
        {
            // Saved definitions locate the component by this identifier, so it must not change.
            get { return new Guid("e79de1fe-4427-48d2-a674-6506a91aa38c"); }
        }
    }
}
