using static Parakeet.ArabesquePattern;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Parakeet
{
    public class Brick09 : Grasshopper.Kernel.GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Brick09 class.
        /// </summary>
        public Brick09() : base("Brick Type I", "Brick I", "Creates Bricks as closed polylines (Cell) on a Surface", "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(Grasshopper.Kernel.GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Base Surface", "S", "Base Surface", Grasshopper.Kernel.GH_ParamAccess.item);
            // The defaults of 16 by 12 give 3·16·12 = 576 bricks.
            pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in Base surface U direction", Grasshopper.Kernel.GH_ParamAccess.item, 16);
            pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in Base surface V direction", Grasshopper.Kernel.GH_ParamAccess.item, 12);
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
            Time time = new Time();
            // When TimeChecking fails, its message is shown as a warning and the solve ends before
            // any input is read.
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            List<Curve> Bricks = new List<Curve>();

            Surface[] BASE = new Surface[1];
            int x = 10;
            int y = 10;
            double Dx = 0.5;

            if (!DA.GetData(0, ref BASE[0])) { return; }
            if (!DA.GetData(1, ref x)) { return; }
            if (!DA.GetData(2, ref y)) { return; }
            if (!DA.GetData(3, ref Dx)) { return; }

            // Invalid counts or a null surface write an empty list to the output rather than
            // leaving it unset.
            if (x <= 0 || y <= 0 || object.ReferenceEquals(BASE[0], null))
            {
                DA.SetDataList(0, Bricks);
                return;
            }

            var Xd = new Interval(0, 1);
            var Yd = new Interval(0, 1);

            List<Polyline> line = new List<Polyline>();
            List<Curve> LineOffSET = new List<Curve>();
            List<Curve> cur = new List<Curve>();

            // With both domains at 0..1, steps of 1/x and 1/y cover the whole surface in parameter
            // space, evenly spaced in parameter rather than in distance.
            BASE[0].SetDomain(0, Xd);
            BASE[0].SetDomain(1, Yd);
            Point3d[,] ptt = new Point3d[x + 2, y + 2];
            int k = 0;
            // The 0.001 tolerance keeps the sample at parameter 1 despite rounding. This fills
            // ptt[k, kk] with x+1 by y+1 points.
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
            // Visits every cell. Local coordinates are A = ptt[i, j] at (0,0), B = ptt[i+1, j] at
            // (1,0), C = ptt[i+1, j+1] at (1,1) and D = ptt[i, j+1] at (0,1).
            for (int j = 0; j+1 <= y; ++j)
            {
                for (int i = 0; i+1 <= x; ++i)
                {
                    if (i % 2 == 0)
                    {
                        // Even column, bottom strip: A, B, (1,1/3), (0,1/3).
                        pt[0] = ptt[i, j];
                        pt[1] = ptt[i + 1, j];
                        pt[2] = AV(ptt[i + 1, j], ptt[i + 1, j + 1]);
                        pt[3] = AV(ptt[i, j], ptt[i, j + 1]);
                        pt[4] = ptt[i, j];
                        line.Add(new Polyline(pt));

                        pt[0] = AV(ptt[i, j], ptt[i, j + 1]);
                        // Reads pt[2] and pt[3] left from the strip, (1,1/3) and (0,1/3), so it
                        // must run before they are overwritten. It yields the midpoint (1/2,1/3),
                        // and the left brick spans (0,1/3) to (1/2,1).
                        pt[1] = (pt[2] + pt[3]) / 2;
                        pt[2] = (ptt[i + 1, j + 1] + ptt[i, j + 1]) / 2;
                        pt[3] = ptt[i, j + 1];
                        pt[4] = AV(ptt[i, j], ptt[i, j + 1]);
                        line.Add(new Polyline(pt));

                        // pt[0] copies that midpoint before pt[1] is replaced, giving the right
                        // brick (1/2,1/3), (1,1/3), C, (1/2,1).
                        pt[0] = pt[1];
                        pt[1] = AV(ptt[i + 1, j], ptt[i + 1, j + 1]);
                        pt[2] = ptt[i + 1, j + 1];
                        pt[3] = (ptt[i + 1, j + 1] + ptt[i, j + 1]) / 2;
                        pt[4] = pt[0];

                        line.Add(new Polyline(pt));
                    }
                    else
                    {
                        // Odd column, top strip: (0,2/3), (1,2/3), C, D.
                        pt[0] = AV(ptt[i, j + 1], ptt[i, j]);
                        pt[1] = AV(ptt[i + 1, j + 1], ptt[i + 1, j]);
                        pt[2] = ptt[i + 1, j + 1];
                        pt[3] = ptt[i, j + 1];
                        pt[4] = AV(ptt[i, j + 1], ptt[i, j]);
                        line.Add(new Polyline(pt));

                        // pt[2] and pt[3] are derived from the strip's pt[0] and pt[1] before
                        // those are replaced, giving the left brick A, (1/2,0), (1/2,2/3),
                        // (0,2/3).
                        pt[2] = (pt[0] + pt[1]) / 2;
                        pt[3] = pt[0];
                        pt[0] = ptt[i, j];
                        pt[1] = (ptt[i, j] + ptt[i + 1, j]) / 2;
                        pt[4] = ptt[i, j];

                        line.Add(new Polyline(pt));

                        // The midpoints are moved into pt[0], pt[4] and pt[3] before pt[1] and
                        // pt[2] are overwritten, giving the right brick (1/2,0), B, (1,2/3),
                        // (1/2,2/3).
                        pt[0] = pt[1];
                        pt[4] = pt[1];
                        pt[3] = pt[2];
                        pt[1] = ptt[i + 1, j];
                        pt[2] = AV(ptt[i + 1, j + 1], ptt[i + 1, j]);

                        line.Add(new Polyline(pt));
                    }
                }
            }
                
            if (Dx > 0)
            {
                foreach (var l in line)
                {
                    double u, v;
                    BASE[0].ClosestPoint(l.CenterPoint(), out u, out v);
                    // Positive Dx offsets each polyline by -Dx, with tolerance 0.01, in a plane
                    // through its centre point. The plane is oriented by the surface normal at the
                    // closest point. A null result adds nothing.
                    LineOffSET.AddRange(l.ToPolylineCurve().Offset(new Plane(l.CenterPoint(), BASE[0].NormalAt(u, v)), -Dx * 1, 0.01, Rhino.Geometry.CurveOffsetCornerStyle.None) ?? new Curve[0]);

                    // The pieces of one brick's offset are joined, and the list is cleared so
                    // pieces never join across bricks.
                    cur.AddRange(Curve.JoinCurves(LineOffSET));
                    LineOffSET.Clear();

                }
                Bricks = cur;
            }
            else
            {
                // Zero or negative Dx outputs each polyline unchanged as a curve.
                foreach (var l in line)
                {
                    cur.Add(l.ToPolylineCurve());
                }
                Bricks = cur;
            }
            DA.SetDataList(0, Bricks);
        }
        /// <summary>
        /// Returns the point one third of the way from P1 toward P2, so AV(A, D) is (0,1/3) in
        /// local cell coordinates.
        /// </summary>
        public Point3d AV(Point3d P1, Point3d P2)
        {
            return (2*P1 + P2) / 3;
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.Z_br9;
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
            get { return new Guid("43bda7f2-1938-4397-b01b-1d2b7e1e430a"); }
        }
    }
}
