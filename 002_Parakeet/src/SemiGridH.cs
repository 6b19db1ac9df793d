/*
 * Builds a brick-like layout of the elongated triangular tiling on a base plane. Lpl makes one
 * unit: a square of side Size, an equilateral triangle on its top edge, and an inverted triangle
 * beside that one. SolveInstance places one unit for each (i, j) step, moving it along the plane's
 * X and Y axes. It reads the inputs by name and sends the placed outlines to the single list
 * output.
 */
using System;
using System.Collections.Generic;

using Rhino;
using Rhino.Geometry;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Data;

namespace Parakeet
{
    public class SemiGridH : GH_Component
    {
        public SemiGridH() : base("Elongated triangular", "Tiling H sr", "Creates a Euclidean semi-regular tiling consisting of convex polygons with vertex configuration of (3.3.3.4.4), also known as Elongated triangular tiling", "Parakeet", "Tiling") { }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 12);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 2);          
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Nothing is read or built unless the ArabesquePattern.Time check passes; if it fails,
            // its message is shown as an error.
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, T.GetMessage());
                return;
            }

            Plane BPln = new Plane();
            double Sgh = 1;
            int Exx = 5;
            int Exy = 5;

            // If any input cannot be read, the solve ends with no output set.
            if (!DA.GetData("Plane", ref BPln)) { return; }
            if (!DA.GetData("Size", ref Sgh)) { return; }
            if (!DA.GetData("Extend X", ref Exx)) { return; }
            if (!DA.GetData("Extend Y", ref Exy)) { return; }

            // construct output arrays

            List<Polyline> Polys = new List<Polyline>();
            List<Polyline> PolySet = new List<Polyline>();

            // Construct elongated triangle tiling on 'brick wall' pattern
            Polys.AddRange(Lpl(BPln, Sgh));

            // Each (i, j) step adds the three outlines of one unit, so the output holds 3 × Ex ×
            // Ey polylines and is empty when either count is zero or negative.
            for (int j = 0; j < Exy; j++)
            {
                for (int i = 0; i < Exx; i++)
                {
                    // Both even and odd columns advance Size/2 per step of i, but odd columns are
                    // also lifted one strip height (Size + Size·cos30°), so the two strips
                    // interleave half a unit apart like bricks.
                    if (i % 2 == 0)
                    {
                        Vector3d v = BPln.XAxis;
                        Vector3d u = BPln.YAxis;
                        Point3d origin = BPln.Origin + (i * 0.5 * Sgh * v);
                        // Each j moves up two strip heights, 2·Size·cos30° + 2·Size. With Size 1,
                        // j 1 and i 2, the origin is (1, 3.732).
                        origin += ((2 * Sgh * System.Math.Cos(RhinoMath.ToRadians(30))) * (j * u)) + ((2 * Sgh * u) * j);
                        PolySet.AddRange(Lpl(new Plane(origin, BPln.XAxis, BPln.YAxis), Sgh));
                    }
                    else
                    {
                        Vector3d v = BPln.XAxis;
                        Vector3d u = BPln.YAxis;
                        Point3d origin = BPln.Origin + (Sgh / 2 * i * v);
                        // Worked example: Size 1, i 3 and j 1 give X 1.5 and Y 3.732 + 0.866 + 1 =
                        // 5.598, which lies in the upper strip of the same row pair.
                        origin = origin + ((2 * Sgh * System.Math.Cos(RhinoMath.ToRadians(30))) * (j * u)) + ((2 * Sgh * u) * j) + (Sgh * System.Math.Cos(RhinoMath.ToRadians(30)) * u) + (Sgh * u);
                        PolySet.AddRange(Lpl(new Plane(origin, BPln.XAxis, BPln.YAxis), Sgh));
                    }                    
                }
            }
          
            DA.SetDataList("Grid Cells", PolySet);
        }

        /// <summary>
        /// Returns the square and the two triangles of one unit on plane Pn, with side Sgm; every
        /// edge is stepped along the plane's own axes.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            // construct one 'brick wall' of base pattern

            Point3d P1 = Pn.Origin;
            Vector3d V1 = Pn.XAxis;
            V1.Unitize();

            Point3d P2 = P1 + Pn.XAxis * Sgm;

            Vector3d V2 = V1;
            // V2 is the X direction turned 60° about the normal, so P5 = P4 + V2·Sgm is the apex
            // of an equilateral triangle on the square's top edge P4–P3, lying Sgm·cos30° above
            // that edge.
            V2.Rotate(RhinoMath.ToRadians(60), Pn.Normal);

            Point3d P3 = P2 + Pn.YAxis * Sgm;

            Point3d P4 = P1 + Pn.YAxis * Sgm;
            Point3d P5 = P4 + V2 * Sgm;
            // P6 lies Sgm along X from the apex, which gives the inverted triangle P3–P6–P5
            // sharing edge P3–P5; the whole unit is Sgm + Sgm·cos30° tall.
            Point3d P6 = P5 + Pn.XAxis * Sgm;


            // Each outline repeats its first point so that the polyline closes.
            Polyline pl1 = new Polyline { P1, P2, P3, P4, P1 };
            Polyline pl2 = new Polyline { P4, P3, P5, P4 };
            Polyline pl3 = new Polyline { P3, P6, P5, P3 };

            List<Polyline> pl = new List<Polyline> { pl1, pl2, pl3 };

            return pl;
        }

        protected override System.Drawing.Bitmap Icon { get { return Properties.Resources.H; } }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }

        public override Guid ComponentGuid { get { return new Guid("d2d3a40c-c6a9-4b4c-9200-100736e119b8"); } }
    }
}
