/*
 * Tiles a surface with a regular grid of quadrilateral brick outlines. SolveInstance reads a
 * surface, U and V cell counts and a distance, resets both surface domains to [0,1], samples a
 * (U+1) by (V+1) grid of surface points and closes each group of four neighbouring samples into a
 * five-point polyline. A positive distance offsets each outline in a plane normal to the surface
 * at its centre; otherwise the outlines are output unchanged.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
namespace Parakeet
{
    public class Brick03 : GH_Component
    {
        public Brick03()
          : base("Brick Type C", "Brick C",
              "Creates Bricks as closed polylines (Cell) on a Surface",
              "Parakeet", "Tiling")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Base Surface", "S", "Base Surface", GH_ParamAccess.item);
            pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in Base surface U direction", GH_ParamAccess.item, 8);
            pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in Base surface V direction", GH_ParamAccess.item, 20);
            pManager.AddNumberParameter("Offset Distance", "D", "Offset Distance", GH_ParamAccess.item, 0.0);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Bricks", "B", "Bricks as cell", GH_ParamAccess.list);
        }


        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time time = new ArabesquePattern.Time();
            // If this check fails, the component shows a warning and returns before reading any
            // input, leaving the Bricks output unset.
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }

            List<Curve> bricks = new List<Curve>();
            Surface[] iS = new Surface[1];
            int iUCount = 10; int iVCount = 10;
            double Offsdis = 0.5;
            // A failed read returns with no output; a successful read overwrites the local
            // starting values, so those values never reach the geometry.
            if (!DA.GetData(0, ref iS[0])) { return; }
            if (!DA.GetData(1, ref iUCount)) { return; }
            if (!DA.GetData(2, ref iVCount)) { return; }
            if (!DA.GetData(3, ref Offsdis)) { return; }

            // A zero count or a null surface skips all geometry and an empty list is output.
            if (iUCount != 0 && iVCount != 0 && iS[0] != null)
            {
                Interval interva = new Interval(0, 1);
                Interval intervb = new Interval(0, 1);
                List<Polyline> pLs = new List<Polyline>();
                List<Curve> Outs = new List<Curve>();
                List<Curve> Outss = new List<Curve>();
                // Unit domains let the fractional steps below span the whole surface whatever its
                // original parameterization.
                iS[0].SetDomain(0, interva);
                iS[0].SetDomain(1, intervb);

                Point3d[,] Pts = new Point3d[iUCount + 2, iVCount + 2];
                int ii = 0;
                // Pts is indexed [U sample, V sample]. The 1.001 bound keeps the sample at
                // parameter 1 despite rounding from repeated addition: with U=10, ten additions of
                // 0.1 give 0.9999999999999999, which is still sampled, and the next value ends the
                // loop, giving 11 columns.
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
                // V rows are the outer loop, so bricks are output row by row, and each cell
                // repeats its first corner to close. With the defaults 8 by 20 this gives 160
                // cells.
                for (int i = 0; i + 1 <= iVCount; i++)
                {
                    for (int j = 0; j + 1 <= iUCount; j++)
                    {
                        Line2[0] = Pts[j, i];
                        Line2[1] = Pts[j + 1, i];
                        Line2[2] = Pts[j + 1, i + 1];
                        Line2[3] = Pts[j, i + 1];
                        Line2[4] = Pts[j, i];
                        pLs.Add(new Polyline(Line2));
                    }
                }
                if (Offsdis > 0)
                {
                    foreach (var item in pLs)
                    {
                        double face1, face2;
                        // The surface normal at the point closest to the cell centre orients the
                        // offset plane for that cell.
                        iS[0].ClosestPoint(item.CenterPoint(), out face1, out face2);
                        // A null offset result becomes an empty array, so a failed offset drops
                        // that brick. Joining and then clearing Outs for each cell keeps pieces of
                        // different bricks from being joined together.
                        Outs.AddRange(item.ToPolylineCurve().Offset(new Plane(item.CenterPoint(), iS[0].NormalAt(face1, face2)), -1.0 * Offsdis, .01, CurveOffsetCornerStyle.None) ?? new Curve[0]);
                        Outss.AddRange(Curve.JoinCurves(Outs));
                        Outs.Clear();
                    }
                    bricks = Outss;
                }
                else
                {
                    foreach (var item in pLs)
                    {
                        Outss.Add(item.ToPolylineCurve());
                    }
                    bricks = Outss;
                }

            }
            DA.SetDataList(0, bricks);
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_br3;
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.senary; }
        }

        public override Guid ComponentGuid
        {
            // Saved definitions find the component by this identifier, so it must stay fixed.
            get { return new Guid("c8b67fea-2a4b-4a8b-91b0-4b644a18c8b6"); }
        }
    }
}
