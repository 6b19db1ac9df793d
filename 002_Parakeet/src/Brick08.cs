using static Parakeet.ArabesquePattern;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Parakeet
{
    public class Brick08 : Grasshopper.Kernel.GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Brick08 class.
        /// </summary>
        public Brick08() : base("Brick Type H", "Brick H", "Creates Bricks as closed polylines (Cell) on a Surface", "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(Grasshopper.Kernel.GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Base Surface", "S", "Base Surface", Grasshopper.Kernel.GH_ParamAccess.item);
            // Each grid cell yields five bricks, so the default of 10 by 10 gives 500 curves.
            pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in Base surface U direction", Grasshopper.Kernel.GH_ParamAccess.item, 10);
            pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in Base surface V direction", Grasshopper.Kernel.GH_ParamAccess.item, 10);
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
            // any input is read.
            Time time = new Time();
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

            // Unlike a failed read, invalid counts or a null surface still write an empty list to
            // the output.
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
            // space.
            BASE[0].SetDomain(0, Xd);
            BASE[0].SetDomain(1, Yd);
            Point3d[,] ptt = new Point3d[x + 2, y + 2];
            int k = 0;
            // The 0.001 tolerance keeps the sample at parameter 1 despite rounding in the repeated
            // addition. This fills ptt[k, kk] with x+1 by y+1 points.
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
            // Visits every cell (i, j) of the x by y grid. The corners are A = ptt[i, j], B =
            // ptt[i+1, j], C = ptt[i+1, j+1] and D = ptt[i, j+1]. The bricks below are given in
            // local coordinates, with A at (0,0) and C at (1,1).
            for (int j = 0; j+1 <= y; ++j)
            {
                for (int i = 0; i+1 <= x; ++i)
                {
                    // Bottom brick: A, (2/3,0), (2/3,1/3), (0,1/3). Points other than the corners
                    // are blends of corner points, not evaluations on the surface.
                    pt[0] = ptt[i, j];
                    pt[1] = AV(ptt[i + 1, j], ptt[i, j]);
                    pt[2] = AV( AV(ptt[i + 1, j], ptt[i + 1, j + 1]), AV(ptt[i, j], ptt[i, j + 1]));
                    pt[3] = AV(ptt[i, j], ptt[i, j + 1]);
                    pt[4] = ptt[i, j];
                    line.Add(new Polyline(pt));

                    // Right brick: (2/3,0), B, (1,2/3), (2/3,2/3).
                    pt[0] = AV(ptt[i + 1, j], ptt[i, j]);
                    pt[1] = ptt[i + 1, j];
                    pt[2] = AV(ptt[i + 1, j + 1], ptt[i + 1, j]);
                    pt[3] = AV(AV(ptt[i + 1, j + 1], ptt[i, j + 1]), AV(ptt[i + 1, j], ptt[i, j]));
                    pt[4] = AV(ptt[i + 1, j], ptt[i, j]);
                    line.Add(new Polyline(pt));

                    // Top brick: (1/3,2/3), (1,2/3), C, (1/3,1).
                    pt[0] = AV(AV(ptt[i, j + 1], ptt[i + 1, j + 1]), AV(ptt[i, j], ptt[i + 1, j]));
                    pt[1] = AV(ptt[i + 1, j + 1], ptt[i + 1, j]);
                    pt[2] = ptt[i + 1, j + 1];
                    pt[3] = AV(ptt[i, j + 1], ptt[i + 1, j + 1]);
                    pt[4] = AV(AV(ptt[i, j + 1], ptt[i + 1, j + 1]), AV(ptt[i, j], ptt[i + 1, j]));
                    line.Add(new Polyline(pt));


                    // Left brick: (0,1/3), (1/3,1/3), (1/3,1), D.
                    pt[0] = AV(ptt[i, j], ptt[i, j + 1]);
                    pt[1] = AV(AV(ptt[i, j], ptt[i + 1, j]), AV(ptt[i, j + 1], ptt[i + 1, j + 1]));
                    pt[2] = AV(ptt[i, j + 1], ptt[i + 1, j + 1]);
                    pt[3] = ptt[i, j + 1];
                    pt[4] = AV(ptt[i, j], ptt[i, j + 1]);
                    line.Add(new Polyline(pt));

                    // Central square: (1/3,1/3), (2/3,1/3), (2/3,2/3), (1/3,2/3). Each of its
                    // corners is the inner corner of one of the four rectangles.
                    pt[0] = AV(AV(ptt[i, j], ptt[i + 1, j]), AV(ptt[i, j + 1], ptt[i + 1, j + 1]));
                    pt[1] = AV(AV(ptt[i + 1, j], ptt[i + 1, j + 1]), AV(ptt[i, j], ptt[i, j + 1]));
                    pt[2] = AV(AV(ptt[i + 1, j + 1], ptt[i, j + 1]), AV(ptt[i + 1, j], ptt[i, j]));
                    pt[3] = AV(AV(ptt[i, j + 1], ptt[i + 1, j + 1]), AV(ptt[i, j], ptt[i + 1, j]));
                    pt[4] = AV(AV(ptt[i, j], ptt[i + 1, j]), AV(ptt[i, j + 1], ptt[i + 1, j + 1]));
                    line.Add(new Polyline(pt));


                }
            }

            // Positive Dx offsets each polyline by -Dx, with tolerance 0.01, in a plane through
            // its centre point. The plane is oriented by the surface normal at the closest point.
            // A null result adds nothing.
            if (Dx > 0)
            {
                foreach (var l in line)
                {
                    double u, v;
                    BASE[0].ClosestPoint(l.CenterPoint(), out u, out v);
                    LineOffSET.AddRange(l.ToPolylineCurve().Offset(new Plane(l.CenterPoint(), BASE[0].NormalAt(u, v)), -Dx * 1, 0.01, Rhino.Geometry.CurveOffsetCornerStyle.None) ?? new Curve[0]);

                    // The offset pieces of one brick are joined, and the list is cleared before
                    // the next brick so pieces never join across bricks.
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
        /// Returns the point one third of the way from P1 toward P2: AV((0,0,0), (3,0,0)) =
        /// (1,0,0). Argument order matters, because AV(P2, P1) gives the point one third of the way
        /// from P2.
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
                return Properties.Resources.Z_br8;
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
            get { return new Guid("3047ef14-0d4c-42da-bb0e-c48b31794bbc"); }
        }
    }
}
