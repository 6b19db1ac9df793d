/*
 * Grasshopper component that lays a running-bond brick pattern over a surface and outputs each
 * brick as a closed curve. SolveInstance first checks Time.TimeChecking, then reads the surface,
 * the U and V counts and the offset distance. It sets both surface domains to 0..1 and samples an
 * (x+1) by (y+1) grid of points. Grid rows are walked two at a time: the lower band gets bricks
 * four divisions long starting at column 0, and the upper band starts with a one-division piece,
 * so joints shift by one column per band. With a positive offset distance each brick is offset in
 * the plane of the surface normal at its centre; otherwise the raw polylines are output.
 */
using static Parakeet.ArabesquePattern;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Parakeet
{
    public class Brick07 : Grasshopper.Kernel.GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Brick07 class.
        /// </summary>
        public Brick07() : base("Brick Type G", "Brick G", "Creates Bricks as closed polylines (Cell) on a Surface", "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(Grasshopper.Kernel.GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Base Surface", "S", "Base Surface", Grasshopper.Kernel.GH_ParamAccess.item);
            // Counts are grid divisions, not bricks. With U = 15 a lower-band row holds bricks at
            // columns 0-4, 4-8 and 8-12, plus an end piece at 12-15.
            pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in Base surface U direction", Grasshopper.Kernel.GH_ParamAccess.item, 15);
            pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in Base surface V direction", Grasshopper.Kernel.GH_ParamAccess.item, 15);
            // Only values above zero trigger the offset; zero or negative values output the
            // polylines without offsetting them.
            pManager.AddNumberParameter("Offset Distance", "D", "Offset Distance", Grasshopper.Kernel.GH_ParamAccess.item, 0.0);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(Grasshopper.Kernel.GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Bricks", "B", "Bricks as cell", Grasshopper.Kernel.GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
        {
            // When TimeChecking fails, its message is shown as a warning and the solve ends before
            // any input is read, so no output is set.
            Time time = new Time();
            if(!time.TimeChecking())
            {
                AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            List<Curve> Bricks = new List<Curve>();

            Surface[] BASE = new Surface[1];
            int x = 10;
            int y = 10;
            double Dx = 0.5;

            // Each failed read ends the solve without setting output; the starting values of the
            // locals are replaced whenever a read succeeds.
            if (!DA.GetData(0, ref BASE[0])) { return; }
            if (!DA.GetData(1, ref x)) { return; }
            if (!DA.GetData(2, ref y)) { return; }
            if (!DA.GetData(3, ref Dx)) { return; }

            // Zero or negative counts, or a null surface, also end the solve with nothing written
            // to the output.
            if (x <= 0 || y <= 0 || object.ReferenceEquals(BASE[0], null))
                return;

            var Xd = new Interval(0, 1);
            var Yd = new Interval(0, 1);

            List<Polyline> line = new List<Polyline>();
            List<Curve> LineOffSET = new List<Curve>();
            List<Curve> cur = new List<Curve>();

            // Setting both domains to 0..1 lets the loops below step in fractions of the domain.
            // The samples are evenly spaced in parameter, not in distance along the surface.
            BASE[0].SetDomain(0, Xd);
            BASE[0].SetDomain(1, Yd);
            // ptt[k, kk] holds the sample at U index k (0..x) and V index kk (0..y). The array has
            // one row and one column more than those x+1 by y+1 samples.
            Point3d[,] ptt = new Point3d[x + 2, y + 2];
            int k = 0;
            // The 0.001 tolerance keeps the last sample at parameter 1 when repeated addition of
            // 1/x lands slightly off 1. For x = 4 the loop visits 0, 0.25, 0.5, 0.75 and 1.
            for (double i = 0; i < 1 + 0.001; i += (1 / (double)x))
            {
                int kk = 0;
                for (double j = 0; j < 1 + 0.001; j += (1 / (double)y))
                {
                    ptt[k, kk] = BASE[0].PointAt(i, j);
                    kk++;
                }
                k++;
            }

            Point3d[] pt = new Point3d[5];

            // jj walks the even grid rows. Each pass fills the band from row jj to jj+1 and, when
            // it exists, the band from jj+1 to jj+2.
            for (int jj = 0; jj < y+1; jj+=2)
            {
                if (jj + 1 <= y)
                {
                    // Lower band: four-division bricks from column 0. With x = 10 they span 0-4
                    // and 4-8, and the else branch clips the last one to 8-10.
                    for (int ii = 0; ii < x; ii += 4)
                    {
                        // ii + 3 < x means ii + 4 <= x, so ptt[ii + 4, ...] stays inside the
                        // sampled grid.
                        if (ii + 3 < x)
                        {
                            pt[0] = ptt[ii, jj];
                            pt[1] = ptt[ii + 4, jj];
                            pt[2] = ptt[ii + 4, jj + 1];
                            pt[3] = ptt[ii, jj + 1];
                            // Repeating the first point closes the polyline.
                            pt[4] = ptt[ii, jj];
                            line.Add(new Polyline(pt));
                        }
                        else
                        {
                            pt[0] = ptt[ii, jj];
                            pt[1] = ptt[x, jj];
                            pt[2] = ptt[x, jj + 1];
                            pt[3] = ptt[ii, jj + 1];
                            pt[4] = ptt[ii, jj];
                            line.Add(new Polyline(pt));
                        }
                    }
                }
                // The upper band is built only when row jj + 2 exists. A one-division piece at
                // columns 0-1 shifts the joints, then four-division bricks start at column 1. With
                // x = 10 they span 1-5 and 5-9, and the last is clipped to 9-10.
                if (jj + 1 < y)
                {
                    pt[0] = ptt[0, jj + 1];
                    pt[1] = ptt[1, jj + 1];
                    pt[2] = ptt[1, jj + 2];
                    pt[3] = ptt[0, jj + 2];
                    pt[4] = ptt[0, jj + 1];
                    line.Add(new Polyline(pt));
                    for (int ii = 1; ii < x; ii += 4)
                    {
                        // This test is ii + 4 < x, so a brick ending exactly on column x goes to
                        // the else branch, which produces the same points.
                        if (ii + 4 < x)
                        {
                            pt[0] = ptt[ii, jj + 1];
                            pt[1] = ptt[ii + 4, jj + 1];
                            pt[2] = ptt[ii + 4, jj + 2];
                            pt[3] = ptt[ii, jj + 2];
                            pt[4] = ptt[ii, jj + 1];
                            line.Add(new Polyline(pt));
                        }
                        else
                        {
                            pt[0] = ptt[ii, jj + 1];
                            pt[1] = ptt[x, jj + 1];
                            pt[2] = ptt[x, jj + 2];
                            pt[3] = ptt[ii, jj + 2];
                            pt[4] = ptt[ii, jj + 1];
                            line.Add(new Polyline(pt));
                        }
                    }
                }
            }

            // Each brick is offset by -Dx, with tolerance 0.01, in a plane through its centre
            // point. That plane's normal is the surface normal at the closest surface point. A
            // null offset result adds nothing.
            if (Dx > 0)
            {
                foreach (var l in line)
                {
                    double u, v;
                    BASE[0].ClosestPoint(l.CenterPoint(), out u, out v);
                    LineOffSET.AddRange(l.ToPolylineCurve().Offset(new Plane(l.CenterPoint(), BASE[0].NormalAt(u, v)), -Dx*1, 0.01, Rhino.Geometry.CurveOffsetCornerStyle.None) ?? new Curve[0]);

                    if(LineOffSET != null)
                    {
                        // An offset can return several pieces. They are joined here, and the list
                        // is cleared so pieces of one brick never join with the next.
                        cur.AddRange(Curve.JoinCurves(LineOffSET));
                        LineOffSET.Clear();
                    }
                }
                Bricks = cur;
            }
            else
            {
                // With Dx at zero or below, each polyline is output unchanged as one polyline
                // curve.
                foreach (var l in line)
                {
                    cur.Add(l.ToPolylineCurve());
                }
                Bricks = cur;
            }
            DA.SetDataList(0, Bricks);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_br7;
            }
        }

        /// <summary>
        /// Places the component in the sixth (senary) section of its panel.
        /// </summary>
        public override Grasshopper.Kernel.GH_Exposure Exposure
        {
            get { return Grasshopper.Kernel.GH_Exposure.senary; }
        }
        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("764cfc84-7cbd-477a-a27c-128eb919f15e"); }
        }
    }
}
