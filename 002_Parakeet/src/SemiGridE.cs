/*
 * Builds a truncated hexagonal (3.12.12) tiling as a Grasshopper component from a base plane, an
 * edge length and column and row counts. SolveInstance places one copy of the Lpl unit at each
 * column and row position of a staggered lattice and outputs all outlines as one flat curve list.
 * Lpl draws a regular dodecagon of the given edge length starting at a plane origin, plus two
 * equilateral triangles on its outside. Nothing is kept between solves; each run rebuilds the
 * whole list.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class SemiGridE : GH_Component
    {
        public SemiGridE() : base("Truncated hexagonal", "Tiling E sr", "Creates a Euclidean semi-regular tiling consisting of convex polygons with vertex configuration of (3.12.12), also known as Truncated hexagonal tiling", "Parakeet", "Tiling") { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The default plane is built from three points (origin, a point on X, a point on Y),
            // which gives the world XY plane.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // Size becomes the edge length of every polygon Lpl draws; the value is not
            // range-checked.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            // Ex counts lattice columns and Ey rows; a count of zero or less leaves the matching
            // loop empty, so no curves are output.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 6);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 2);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // If the ArabesquePattern.Time check fails, its message is shown as a warning and the
            // solve returns before reading inputs, so no curves are output.
            ArabesquePattern.Time time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }

            // These starting values are overwritten by GetData; if any input fails to resolve, the
            // solve stops without setting the output.
            Plane plane = new Plane();
            double size = 1.0;
            int extendX = 5;
            int extendY = 5;

            if (!DA.GetData(0, ref plane)) return;
            if (!DA.GetData(1, ref size)) return;
            if (!DA.GetData(2, ref extendX)) return;
            if (!DA.GetData(3, ref extendY)) return;


            List<Polyline> unit = new List<Polyline>();
            List<Polyline> grid = new List<Polyline>();

            unit.AddRange(Lpl(plane, size));


            // Columns step along the plane X axis by s(1 + cos 30°) and rows along Y by s(3 + 4
            // cos 30°), and odd columns are lifted by half a row. For size 1 that is about 1.866,
            // 6.464 and 3.232, so units in adjacent columns sit √(1.866² + 3.232²) ≈ 3.732 = 2 +
            // √3 apart at 60°, the dodecagon's width across flats, and share an edge.
            for (int y = 0; y < extendY; y++)
            {
                for (int x = 0; x < extendX; x++)
                {
                    // Each unit gets its own plane at the computed origin with the base plane's
                    // axes, so Lpl builds it in place.
                    if (x % 2 == 0)
                    {
                        Vector3d Z1 = plane.XAxis;
                        Vector3d Z2 = plane.YAxis;
                        Point3d OrgPt1 = plane.Origin + (size * Math.Cos(Math.PI / 6) * x * Z1 + x * size * Z1);
                        OrgPt1 = OrgPt1 + (4 * size * Math.Cos(Math.PI / 6) * y * Z2 + 3 * size * Z2 * y);
                        grid.AddRange(Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size));
                    }
                    else
                    {
                        Vector3d Z1 = plane.XAxis;
                        Vector3d Z2 = plane.YAxis;
                        Point3d OrgPt1 = plane.Origin + (size * Math.Cos(Math.PI / 6) * x * Z1 + x * size * Z1);
                        // The extra term s(1.5 + 2 cos 30°) is exactly half the row step, which
                        // staggers odd columns into the hexagonal arrangement.
                        OrgPt1 = OrgPt1 + (4 * size * Math.Cos(Math.PI / 6) * y * Z2 + 3 * size * Z2 * y) + (1.5 * size + 2 * size * Math.Cos(Math.PI / 6)) * Z2;
                        grid.AddRange(Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size));
                    }

                }
            }

            // Every cell adds three closed polylines, so the list holds 3 × Ex × Ey outlines; with
            // the defaults 6 and 2 that is 36.
            DA.SetDataList(0, grid);

        }

        /// <summary>
        /// Create list of class "Polyline"
        /// </summary>
        /// <param name="Pn">Plane</param>
        /// <param name="Sgm">Size</param>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            Point3d Pt1 = Pn.Origin;
            // Z is the unit X direction; the turned copies below and both triangle apexes are
            // measured from it.
            Vector3d Z = Pn.XAxis; Z.Unitize();

            Point3d Pt2 = Pt1 + Pn.XAxis * Sgm;

            // Each Sg starts as a copy of the previous vector (Vector3d is a value type) and is
            // turned a further 30° about the plane normal, so Sg k points k × 30° from X.
            Vector3d Sg1 = Z; Sg1.Rotate(Math.PI / 6, Pn.Normal);
            Vector3d Sg2 = Sg1; Sg2.Rotate(Math.PI / 6, Pn.Normal);
            Vector3d Sg3 = Sg2; Sg3.Rotate(Math.PI / 6, Pn.Normal);
            Vector3d Sg4 = Sg3; Sg4.Rotate(Math.PI / 6, Pn.Normal);
            Vector3d Sg5 = Sg4; Sg5.Rotate(Math.PI / 6, Pn.Normal);
            Vector3d Sg6 = Sg5; Sg6.Rotate(Math.PI / 6, Pn.Normal);
            Vector3d Sg7 = Sg6; Sg7.Rotate(Math.PI / 6, Pn.Normal);
            Vector3d Sg8 = Sg7; Sg8.Rotate(Math.PI / 6, Pn.Normal);
            Vector3d Sg9 = Sg8; Sg9.Rotate(Math.PI / 6, Pn.Normal);
            Vector3d Sg10 = Sg9; Sg10.Rotate(Math.PI / 6, Pn.Normal);


            // Stepping from Pt2 along Sg1 to Sg10 by Sgm traces eleven of the twelve dodecagon
            // edges; the twelfth, from Pt12 back to Pt1 at 330°, closes without being computed
            // because twelve equal edges turned 30° apart sum to zero.
            Point3d Pt3 = Pt2 + Sg1 * Sgm;
            Point3d Pt4 = Pt3 + Sg2 * Sgm;
            Point3d Pt5 = Pt4 + Sg3 * Sgm;
            Point3d Pt6 = Pt5 + Sg4 * Sgm;
            Point3d Pt7 = Pt6 + Sg5 * Sgm;
            Point3d Pt8 = Pt7 + Sg6 * Sgm;
            Point3d Pt9 = Pt8 + Sg7 * Sgm;
            Point3d Pt10 = Pt9 + Sg8 * Sgm;
            Point3d Pt11 = Pt10 + Sg9 * Sgm;
            Point3d Pt12 = Pt11 + Sg10 * Sgm;

            // Each apex lies one edge length along X from a dodecagon vertex, forming equilateral
            // triangles outside the 60° edge Pt3–Pt4 and the 120° edge Pt5–Pt6, on either side of
            // the 90° edge Pt4–Pt5.
            Point3d Pt13 = Pt3 + Z * Sgm;
            Point3d Pt14 = Pt6 + Z * Sgm;

            // Each outline repeats its first point at the end, so every polyline is closed.
            Polyline Pl1 = new Polyline(); Pl1.Add(Pt1); Pl1.Add(Pt2); Pl1.Add(Pt3); Pl1.Add(Pt4); Pl1.Add(Pt5); Pl1.Add(Pt6); Pl1.Add(Pt7); Pl1.Add(Pt8); Pl1.Add(Pt9); Pl1.Add(Pt10); Pl1.Add(Pt11); Pl1.Add(Pt12); Pl1.Add(Pt1);
            Polyline Pl2 = new Polyline(); Pl2.Add(Pt3); Pl2.Add(Pt13); Pl2.Add(Pt4); Pl2.Add(Pt3);
            Polyline Pl3 = new Polyline(); Pl3.Add(Pt5); Pl3.Add(Pt14); Pl3.Add(Pt6); Pl3.Add(Pt5);

            // Callers receive the dodecagon first, then the two triangles.
            List<Polyline> OA = new List<Polyline> { Pl1, Pl2, Pl3 };
            return OA;
        }


        /// <summary>
        /// Specifies the GH Component's icon
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.E;
            }
        }

        /// <summary>
        /// Specifies Component Exposure
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.primary; }
        }

        /// <summary>
        /// Specifies the GH Component's Guid
        /// </summary>
        public override Guid ComponentGuid
        {
            // This id identifies the component in saved Grasshopper definitions, so changing it
            // stops existing files from finding it.
            get { return new Guid("4a3a559e-9557-46a3-bd58-c97e675c255b"); }
        }
    }
}
