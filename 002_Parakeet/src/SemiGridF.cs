/*
 * Builds a truncated trihexagonal (4.6.12) tiling as a Grasshopper component from a base plane, an
 * edge length and column and row counts. Lpl draws one unit from a plane origin: a regular
 * dodecagon, three squares and two hexagons, returned at fixed indices. SolveInstance lays units
 * on a staggered column lattice. In the first and last columns it keeps only chosen indices, and
 * in every row it adds chosen pieces from units placed at column positions outside the grid. All
 * outlines go out as one flat list rebuilt on each solve.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class SemiGridF : GH_Component
    {
        public SemiGridF() : base("Truncated trihexagonal", "Tiling F sr", "Creates a Euclidean semi-regular tiling consisting of convex polygons with vertex configuration of (4.6.12), also known as Truncated trihexagonal tiling", "Parakeet", "Tiling") { }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The default plane is built from three points, which gives the world XY plane.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            // Ex and Ey are column and row counts; values of zero or less leave the loops below
            // empty or skip the per-row border pieces.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 6);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 2);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // If the ArabesquePattern.Time check fails, its message is shown as a warning and no
            // curves are output.
            ArabesquePattern.Time time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }

            // These starting values are overwritten by GetData; any failed input ends the solve
            // without output.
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

            // Each row is finished by the border blocks after the column loop, so those pieces
            // repeat Ey times.
            for (int y = 0; y < extendY; y++)
            {
                for (int x = 0; x < extendX; x++)
                {
                    // Column 0 keeps indices 0, 3, 4 and 5, which are the dodecagon, the square on
                    // its 150° edge, the hexagon on its 120° edge and the square beyond it. It
                    // leaves out pieces 1 and 2 on its 270° and 300° edges. It never reaches the
                    // last-column branch, which the extendX == 1 block below makes up for.
                    if (x == 0)
                    {
                        Vector3d Z1 = plane.XAxis;
                        Vector3d Z2 = plane.YAxis;
                        // Column 0 has no X offset; rows are s(3 + 6 cos 30°) apart, about 8.196
                        // for size 1.
                        Point3d OrgPt1 = plane.Origin + (6 * size * Math.Cos(Math.PI / 6) * y * Z2 + 3 * size * Z2 * y);
                        // Each indexer calls Lpl again for the same plane and keeps one of the six
                        // polylines it returns.
                        List<Polyline> outputa = new List<Polyline> { Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[0],
                        Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[3],
                        Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[4],
                        Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[5]};
                        grid.AddRange(outputa);
                    }
                    else
                    {
                        if (x % 2 == 0)
                        {
                            Vector3d Z1 = plane.XAxis;
                            Vector3d Z2 = plane.YAxis;
                            // Columns step along X by s(1.5 + cos 30°), about 2.366 for size 1.
                            Point3d OrgPt1 = plane.Origin + (size * Math.Cos(Math.PI / 6) * x * Z1 + x * 1.5 * size * Z1);
                            OrgPt1 = OrgPt1 + (6 * size * Math.Cos(Math.PI / 6) * y * Z2 + 3 * size * Z2 * y);
                            // The last even column drops pieces 4 and 5 and instead adds pieces 1
                            // and 2 from a unit at the next column position.
                            if (x == extendX - 1)
                            {
                                List<Polyline>
                                 outputd = new List<Polyline>
                                {
                                Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[0],
                                Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[1],
                                Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[2],
                                Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[3],
                                };
                                grid.AddRange(outputd);
                                // OrgPt2 is one column step along X and the odd-column lift s(1.5
                                // + 3 cos 30°) along Y. OrgPt3 is computed the same way, so both
                                // added pieces come from the same unit.
                                Point3d OrgPt2 = OrgPt1 + (size * Math.Cos(Math.PI / 6) * Z1 + 1.5 * size * Z1);
                                OrgPt2 = OrgPt2 + (3 * size * Math.Cos(Math.PI / 6) * Z2 + 1.5 * size * Z2);
                                Point3d OrgPt3 = OrgPt1 + (size * Math.Cos(Math.PI / 6) * Z1 + 1.5 * size * Z1);
                                OrgPt3 = OrgPt3 + (3 * size * Math.Cos(Math.PI / 6) * Z2 + 1.5 * size * Z2);
                                List<Polyline>
                                outpute = new List<Polyline>
                                {
                                Lpl(new Plane(OrgPt2, plane.XAxis, plane.YAxis), size)[1],
                                Lpl(new Plane(OrgPt3, plane.XAxis, plane.YAxis), size)[2]
                                };
                                grid.AddRange(outpute);
                            }
                            else
                            {
                                // Columns other than the first and last take all six pieces.
                                grid.AddRange(Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size));
                            }

                        }
                        else
                        {
                            Vector3d Z1 = plane.XAxis;
                            Vector3d Z2 = plane.YAxis;
                            Point3d OrgPt1 = plane.Origin + (size * Math.Cos(Math.PI / 6) * x * Z1 + x * 1.5 * size * Z1);
                            // Odd columns are lifted by s(1.5 + 3 cos 30°) ≈ 4.098 for size 1,
                            // half the row step. Units in adjacent columns then sit √(2.366² +
                            // 4.098²) ≈ 4.732 = 3 + √3 apart, which equals the dodecagon's width
                            // across flats, 2 + √3, plus one edge length.
                            OrgPt1 = OrgPt1 + (6 * size * Math.Cos(Math.PI / 6) * y * Z2 + 3 * size * Z2 * y) + (1.5 * size + 3 * size * Math.Cos(Math.PI / 6)) * Z2;
                            // An odd last column also keeps pieces 0 to 3 and adds pieces 1 and 2
                            // from the next column position. That position lies back on the row
                            // baseline, so the lift is subtracted.
                            if (x == extendX - 1)
                            {
                                List<Polyline>
                                    output1 =
                                        new List<Polyline>
                                        {
                                        Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[0],
                                        Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[1],
                                        Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[2],
                                        Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[3],
                                        };
                                grid.AddRange(output1);
                                Point3d OrgPt2 = OrgPt1 + (size * Math.Cos(Math.PI / 6) * Z1 + 1.5 * size * Z1);
                                OrgPt2 = OrgPt2 - (3 * size * Math.Cos(Math.PI / 6) * Z2 + 1.5 * size * Z2);
                                List<Polyline> output2 = new List<Polyline>
                                {
                                Lpl(new Plane(OrgPt2, plane.XAxis, plane.YAxis), size)[1],
                                Lpl(new Plane(OrgPt2, plane.XAxis, plane.YAxis), size)[2]
                                };
                                grid.AddRange(output2);
                            }
                            else
                            {
                                grid.AddRange(Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size));
                            }
                        }
                    }
                }

                // With a single column, column 0 took the first-column branch, so this adds the
                // pieces 1 and 2 that the even last-column branch would have taken from the lifted
                // position one column step along X.
                if (extendX == 1)
                {
                    Vector3d Z1 = plane.XAxis;
                    Vector3d Z2 = plane.YAxis;
                    Point3d OrgPt1 = plane.Origin + (size * Math.Cos(Math.PI / 6) * Z1 + 1.5 * size * Z1);
                    OrgPt1 = OrgPt1 + (6 * size * Math.Cos(Math.PI / 6) * y * Z2 + 3 * size * Z2 * y) + (3 * size * Math.Cos(Math.PI / 6) * Z2 + 1.5 * size * Z2);
                    List<Polyline>
                        output1 =
                        new List<Polyline>
                        {

                            Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[1],
                            Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[2],
                        };
                    grid.AddRange(output1);
                }
                // Piece 5 is taken from a unit two column steps back along X, −2 × s(1.5 + cos
                // 30°), on the row baseline.
                if (extendX > 0)
                {
                    Vector3d Z1 = plane.XAxis;
                    Vector3d Z2 = plane.YAxis;

                    Point3d OrgPt1 = plane.Origin + (-2 * size * Math.Cos(Math.PI / 6) * Z1 - 3 * size * Z1);
                    OrgPt1 = OrgPt1 + (6 * size * Math.Cos(Math.PI / 6) * y * Z2 + 3 * size * Z2 * y);
                    List<Polyline>
                        output1 =
                        new List<Polyline>
                        {
                            Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[5],

                        };
                    grid.AddRange(output1);

                }
                // Pieces 3, 4 and 5 are taken from a unit one column step back and lifted like an
                // odd column. This block and the one above test the same condition, so both run
                // for every row whenever Ex is at least 1.
                if (extendX > 0)
                {
                    Vector3d Z1 = plane.XAxis;
                    Vector3d Z2 = plane.YAxis;
                    Point3d OrgPt1 = plane.Origin + (-1 * size * Math.Cos(Math.PI / 6) * Z1 - 1.5 * size * Z1);
                    OrgPt1 = OrgPt1 + (6 * size * Math.Cos(Math.PI / 6) * y * Z2 + 3 * size * Z2 * y) + (1.5 * size + 3 * size * Math.Cos(Math.PI / 6)) * Z2;
                    List<Polyline>
                        output1 =
                        new List<Polyline>
                        {

                            Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[3],
                            Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[4],
                            Lpl(new Plane(OrgPt1, plane.XAxis, plane.YAxis), size)[5]
                        };
                    grid.AddRange(output1);
                }

            }

            // With the defaults Ex 6 and Ey 2, each row gets 4 pieces from column 0, 6 from each
            // of columns 1 to 5 and 4 border pieces. That is 38 per row and 76 polylines in all. A
            // single column gives 10 per row.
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
            // Z is the unit X direction, used for the dodecagon's first edge and for the square
            // and hexagon offsets.
            Vector3d Z = Pn.XAxis; Z.Unitize();

            Point3d Pt2 = Pt1 + Pn.XAxis * Sgm;

            // Each Sg is a copy of the previous vector turned a further 30° about the plane
            // normal, so Sg k points k × 30° from X.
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


            // Stepping along Sg1 to Sg10 traces eleven dodecagon edges; the closing edge from Pt12
            // to Pt1 follows because twelve equal edges turned 30° apart sum to zero.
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

            // Pt13 and Pt14 lie one edge length along −X from the ends of the 270° edge Pt10–Pt11,
            // which gives a square outside the dodecagon on that edge.
            Point3d Pt13 = Pt10 + Z * -1 * Sgm;
            Point3d Pt14 = Pt11 + Z * -1 * Sgm;
            // From Pt14, Pt15 and Pt16 step along 240° and 300°, and Pt17 one edge along X. This
            // closes a regular hexagon that shares edge Pt11–Pt12 with the dodecagon and edge
            // Pt11–Pt14 with the square.
            Point3d Pt15 = Pt14 + Sg8 * Sgm;
            Point3d Pt16 = Pt15 + Sg10 * Sgm;
            Point3d Pt17 = Pt16 + Z * Sgm;


            // Pt18 and Pt19 move the ends of the 150° edge Pt6–Pt7 one edge length along Sg2
            // (60°), perpendicular and outward, giving square Pl4.
            Point3d Pt18 = Pt7 + Sg2 * Sgm;
            Point3d Pt19 = Pt6 + Sg2 * Sgm;
            // Pt20, Pt22 and Pt21 build hexagon Pl5 on the 120° edge Pt5–Pt6, sharing edge
            // Pt6–Pt19 with Pl4. Pt23 and Pt24 shift its edge Pt22–Pt21 along Sg1 (30°) to form
            // square Pl6.
            Point3d Pt20 = Pt5 + Z * Sgm;
            Point3d Pt21 = Pt19 + Z * Sgm;
            Point3d Pt22 = Pt20 + Sg2 * Sgm;
            Point3d Pt23 = Pt21 + Sg1 * Sgm;
            Point3d Pt24 = Pt22 + Sg1 * Sgm;

            // Every outline repeats its first point at the end, so each polyline is closed.
            Polyline Pl1 = new Polyline(); Pl1.Add(Pt1); Pl1.Add(Pt2); Pl1.Add(Pt3); Pl1.Add(Pt4); Pl1.Add(Pt5); Pl1.Add(Pt6); Pl1.Add(Pt7); Pl1.Add(Pt8); Pl1.Add(Pt9); Pl1.Add(Pt10); Pl1.Add(Pt11); Pl1.Add(Pt12); Pl1.Add(Pt1);
            Polyline Pl2 = new Polyline(); Pl2.Add(Pt14); Pl2.Add(Pt11); Pl2.Add(Pt10); Pl2.Add(Pt13); Pl2.Add(Pt14);
            Polyline Pl3 = new Polyline(); Pl3.Add(Pt16); Pl3.Add(Pt17); Pl3.Add(Pt12); Pl3.Add(Pt11); Pl3.Add(Pt14); Pl3.Add(Pt15); Pl3.Add(Pt16);
            Polyline Pl4 = new Polyline(); Pl4.Add(Pt6); Pl4.Add(Pt19); Pl4.Add(Pt18); Pl4.Add(Pt7); Pl4.Add(Pt6);
            Polyline Pl5 = new Polyline(); Pl5.Add(Pt5); Pl5.Add(Pt20); Pl5.Add(Pt22); Pl5.Add(Pt21); Pl5.Add(Pt19); Pl5.Add(Pt6); Pl5.Add(Pt5);
            Polyline Pl6 = new Polyline(); Pl6.Add(Pt22); Pl6.Add(Pt24); Pl6.Add(Pt23); Pl6.Add(Pt21); Pl6.Add(Pt22);

            // SolveInstance selects pieces by these indices: 0 is the dodecagon, 1 the square on
            // the 270° edge, 2 the hexagon beside it, 3 the square on the 150° edge, 4 the hexagon
            // on the 120° edge and 5 the square beyond that hexagon. Reordering this list changes
            // every indexed pick.
            List<Polyline> OA = new List<Polyline> { Pl1, Pl2, Pl3, Pl4, Pl5, Pl6 };
            return OA;
        }


        /// <summary>
        /// Specifies the GH Component's icon
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.F;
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
            get { return new Guid("7002b4ae-acd9-4069-abd1-a4f86ba687df"); }
        }
    }
}
