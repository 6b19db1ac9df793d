/*
 * Tiles a surface with rectangular brick outlines built on a grid of surface points, and outputs
 * them as two curve lists. The surface is reparameterized to the unit square and sampled into a
 * point grid indexed by U row and V column. Four loop passes then read corner points from that
 * grid to build closed five-point polylines. Bricks one cell tall and two wide, with one-cell edge
 * pieces, go to the first list; bricks two tall and one wide, plus one-cell fillers, go to the
 * second. A positive offset distance offsets each outline in a plane normal to the surface before
 * output.
 */
using System.Collections.Generic;
using System;

using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class Brick10 : GH_Component
    {
        public Brick10()
          : base("Brick Type J", "Brick J", "Creates Bricks as closed polylines (Cell) on a Surface", "Parakeet", "Tiling")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Base Surface", "S", "Base Surface", GH_ParamAccess.item);
            pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in Base surface U direction", GH_ParamAccess.item, 20);
            pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in Base surface V direction", GH_ParamAccess.item, 20);
            pManager.AddNumberParameter("Offset Distance", "D", "Offset Distance", GH_ParamAccess.item, 0.0);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Bricks1", "B1", "Bricks as cell", GH_ParamAccess.list);
            pManager.AddCurveParameter("Bricks2", "B1", "Bricks as cell", GH_ParamAccess.list);
        }


        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When the check in ArabesquePattern.Time returns false, its message is shown as a
            // warning and no output is set.
            ArabesquePattern.Time timechecking = new ArabesquePattern.Time();
            if (timechecking.TimeChecking() == false)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timechecking.GetMessage());
                return;
            }
            List<Curve> OutCurves = new List<Curve>();
            List<Curve> OutCurves2 = new List<Curve>();
            Surface[] S = new Surface[1];
            int h = 10;
            int w = 10;
            double D = 0.5;
            // An input that cannot be read ends the run with no outputs. The U count lands in h
            // and the V count in w.
            if (!DA.GetData(0, ref S[0])) { return; }
            if (!DA.GetData(1, ref h)) { return; }
            if (!DA.GetData(2, ref w)) { return; }
            if (!DA.GetData(3, ref D)) { return; }
            // Counts of 2 or less are raised to 2, so the grid is never smaller than 2 by 2 cells;
            // the default of 20 passes through unchanged.
            if (!(w > 2))
            {
                w = 2;
            }
            if (!(h > 2))
            {
                h = 2;
            }
            Interval D1 = new Interval(0, 1);
            Interval D2 = new Interval(0, 1);
            List<Polyline> INC = new List<Polyline>();
            List<Polyline> HC = new List<Polyline>();
            List<int> RTL = new List<int>();
            List<Curve> JC = new List<Curve>();
            List<Curve> JC1 = new List<Curve>();
            List<Curve> OS1 = new List<Curve>();
            List<Curve> OS2 = new List<Curve>();
            // Setting both domains to 0..1 lets the sampling loops use the fractions s/h and j/w
            // directly as surface parameters.
            S[0].SetDomain(0, D1);
            S[0].SetDomain(1, D2);
            // Allocated h+2 by w+2. The brick passes below read rows only up to h and columns only
            // up to w.
            Point3d[,] PtS = new Point3d[h + 2, w + 2];
            int s = 0;
            // Rows step by 1/h in U and columns by 1/w in V. The 1.001 bound still takes the last
            // sample at parameter 1 when the summed steps round slightly away from it. For h = 4
            // the rows sit at u = 0, 0.25, 0.5, 0.75 and 1, giving PtS rows 0 to 4.
            for (double i = 0; i < 1.001; i = i + (1.0 / (h)))
            {
                int j = 0;
                for (double k = 0; k < 1.001; k = k + (1.0 / (w)))
                {
                    PtS[s, j] = S[0].PointAt(i, k);
                    j++;
                }
                s++;
            }

            Point3d[] Crv2;
            Point3d[] Crv1;

            // Every brick overwrites all five entries of Crv1 before a Polyline is built from it.
            // The fifth point repeats the first so the outline closes.
            Crv1 = new Point3d[5];
            Crv2 = new Point3d[5];
            // First pass: for column offset i, bricks one row tall and two columns wide start at
            // row j+i and repeat every four rows, so each course moves down one row per column.
            // With h = 8 and i = 0 they cover rows 0-1 and 4-5 over columns 0-2; at i = 1 they
            // cover rows 1-2 and 5-6 over columns 1-3.
            for (int i = 0; !(i + 2 > w); i++)
            {
                for (int j = 0; j + i < h; j = j + 4)
                {

                    Crv1[0] = PtS[j + i, i];
                    Crv1[1] = PtS[j + i + 1, i];
                    Crv1[2] = PtS[j + i + 1, i + 2];
                    Crv1[3] = PtS[j + i, i + 2];
                    Crv1[4] = PtS[j + i, i];
                    HC.Add(new Polyline(Crv1));
                    // On column 0 a one-cell piece covers rows j+3 to j+4 and columns 0-1; with h
                    // = 8 these are rows 3-4 and 7-8.
                    if (i == 0 && j + i + 3 < h)
                    {
                        Crv1[0] = PtS[j + i + 3, i];
                        Crv1[1] = PtS[j + i + 4, i];
                        Crv1[2] = PtS[j + i + 4, i + 1];
                        Crv1[3] = PtS[j + i + 3, i + 1];
                        Crv1[4] = PtS[j + i + 3, i];
                        HC.Add(new Polyline(Crv1));
                    }
                    // On the last offset (i = w-2) a one-cell piece covers columns w-1 to w on the
                    // next row, rows j+i+1 to j+i+2.
                    if (i + 2 == w && j + i + 1 < h)
                    {
                        Crv1[0] = PtS[j + i + 1, i + 1];
                        Crv1[1] = PtS[j + i + 2, i + 1];
                        Crv1[2] = PtS[j + i + 2, i + 2];
                        Crv1[3] = PtS[j + i + 1, i + 2];
                        Crv1[4] = PtS[j + i + 1, i + 1];
                        HC.Add(new Polyline(Crv1));
                    }
                }
            }
            // Second pass: bricks two rows tall and one column wide go to the second list,
            // starting at the row line where each first-pass brick ends. When only one row is left
            // before h, the piece is cut to a single cell.
            for (int i = 0; !(i + 1 > w); i++)
            {
                for (int j = 0; j + i + 1 < h; j = j + 4)
                {
                    if (j + i + 2 < h)
                    {
                        Crv1[0] = PtS[j + i + 1, i];
                        Crv1[1] = PtS[j + i + 3, i];
                        Crv1[2] = PtS[j + i + 3, i + 1];
                        Crv1[3] = PtS[j + i + 1, i + 1];
                        Crv1[4] = PtS[j + i + 1, i];
                        INC.Add(new Polyline(Crv1));
                    }
                    if (!(j + i + 2 < h))
                    {
                        Crv1[0] = PtS[j + i + 1, i];
                        Crv1[1] = PtS[j + i + 2, i];
                        Crv1[2] = PtS[j + i + 2, i + 1];
                        Crv1[3] = PtS[j + i + 1, i + 1];
                        Crv1[4] = PtS[j + i + 1, i];
                        INC.Add(new Polyline(Crv1));
                    }
                }
            }
            // Third pass starts courses from row 0 at columns 4, 8 and so on, shifting one column
            // per row i. When i reaches h, the two i + 1 <= h guards skip the first-list bricks.
            for (int i = 0; !(i > h); i++)
            {
                // For a grid 3 or 4 columns wide the inner loop never runs on row 0, so this cell
                // at columns 2-3 is added directly.
                if (i == 0 && w <= 4 && w > 2)
                {
                    Crv1[0] = PtS[0, 2];
                    Crv1[1] = PtS[1, 2];
                    Crv1[2] = PtS[1, 3];
                    Crv1[3] = PtS[0, 3];
                    Crv1[4] = PtS[0, 2];
                    INC.Add(new Polyline(Crv1));
                }
                for (int j = 4; j + i < w; j = j + 4)
                {
                    if (i + 1 <= h && j + i + 1 < w)
                    {
                        Crv1[0] = PtS[i, j + i];
                        Crv1[1] = PtS[i + 1, j + i];
                        Crv1[2] = PtS[i + 1, j + 2 + i];
                        Crv1[3] = PtS[i, j + 2 + i];
                        Crv1[4] = PtS[i, j + i];
                        HC.Add(new Polyline(Crv1));
                    }
                    // When just one column is left before w, the brick is cut to a single cell.
                    if (i + 1 <= h && j + i + 1 == w)
                    {
                        Crv1[0] = PtS[i, j + i];
                        Crv1[1] = PtS[i + 1, j + i];
                        Crv1[2] = PtS[i + 1, j + 1 + i];
                        Crv1[3] = PtS[i, j + 1 + i];
                        Crv1[4] = PtS[i, j + i];
                        HC.Add(new Polyline(Crv1));
                    }
                    // On row h-2 a one-cell piece covers the last row of cells, rows h-1 to h.
                    if (i + 2 == h)
                    {
                        Crv1[0] = PtS[i + 1, j + i];
                        Crv1[1] = PtS[i + 2, j + i];
                        Crv1[2] = PtS[i + 2, j + 1 + i];
                        Crv1[3] = PtS[i + 1, j + 1 + i];
                        Crv1[4] = PtS[i + 1, j + i];
                        INC.Add(new Polyline(Crv1));
                    }
                    // When the course start j is within four columns of w, row 0 also gets a cell
                    // at columns j+2 to j+3.
                    if (i == 0 && j > w - 5 && j + 2 < w)
                    {
                        Crv1[0] = PtS[0, j + i + 2];
                        Crv1[1] = PtS[1, j + i + 2];
                        Crv1[2] = PtS[1, j + 3 + i];
                        Crv1[3] = PtS[0, j + 3 + i];
                        Crv1[4] = PtS[0, j + i + 2];
                        INC.Add(new Polyline(Crv1));
                    }
                    // Row 0 gets a cell at columns j-2 to j-1, two columns before each course
                    // start.
                    if (i == 0)
                    {
                        Crv1[0] = PtS[i, j + i - 2];
                        Crv1[1] = PtS[i + 1, j + i - 2];
                        Crv1[2] = PtS[i + 1, j + i - 1];
                        Crv1[3] = PtS[i, j + i - 1];
                        Crv1[4] = PtS[i, j + i - 2];
                        INC.Add(new Polyline(Crv1));
                    }
                }
            }
            // Fourth pass: two-row, one-column bricks for the second list, at columns j+i-1 to
            // j+i, just left of each third-pass course, spanning rows i to i+2.
            for (int i = 0; i + 1 < h; i++)
            {
                for (int j = 4; j + i - 1 < w; j = j + 4)
                {
                    Crv1[0] = PtS[i, j + i - 1];
                    Crv1[1] = PtS[i + 2, j + i - 1];
                    Crv1[2] = PtS[i + 2, j + i];
                    Crv1[3] = PtS[i, j + i];
                    Crv1[4] = PtS[i, j + i - 1];
                    INC.Add(new Polyline(Crv1));
                }
            }
            // With D > 0 each first-list outline is offset by -D in a plane through its centre,
            // using the surface normal at the closest surface parameter. A null offset counts as
            // no curves. Pieces are joined per brick, and clearing OS1 keeps them out of the next
            // brick's join. D of 0 or below outputs the plain outlines.
            if (D > 0)
            {
                foreach (Polyline Crv3 in HC)
                {
                    double P3, P4;
                    S[0].ClosestPoint(Crv3.CenterPoint(), out P3, out P4);
                    OS1.AddRange(Crv3.ToPolylineCurve().Offset(new Plane(Crv3.CenterPoint(), S[0].NormalAt(P3, P4)), -1 * D, 0.01, CurveOffsetCornerStyle.None) ?? new Curve[0]);
                    OS2.AddRange(Curve.JoinCurves(OS1));
                    OS1.Clear();
                }
                OutCurves = OS2;
            }
            else
            {
                foreach (Polyline TempC in HC)
                {
                    OS2.Add(TempC.ToPolylineCurve());
                }
                OutCurves = OS2;
            }
            DA.SetDataList(0, OutCurves);
            // The second list gets the same offset-or-pass-through step, with JC1 as the per-brick
            // buffer.
            if (D > 0)
            {
                foreach (Polyline Crv3 in INC)
                {
                    double P3, P4;
                    S[0].ClosestPoint(Crv3.CenterPoint(), out P3, out P4);
                    JC1.AddRange(Crv3.ToPolylineCurve().Offset(new Plane(Crv3.CenterPoint(), S[0].NormalAt(P3, P4)), -1 * D, 0.01, CurveOffsetCornerStyle.None) ?? new Curve[0]);
                    JC.AddRange(Curve.JoinCurves(JC1));
                    JC1.Clear();
                }
                OutCurves2 = JC;
            }
            else
            {
                foreach (Polyline TempC in INC)
                {
                    JC.Add(TempC.ToPolylineCurve());
                }
                OutCurves2 = JC;
            }
            DA.SetDataList(1, OutCurves2);
        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.BrickTypeJ;
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.senary; }
        }

        public override Guid ComponentGuid
        {
            get
            {
                return new Guid("af5d9b0a-8a3d-4aa4-95de-d66dc8caeeec");
            }
        }
    }
}
