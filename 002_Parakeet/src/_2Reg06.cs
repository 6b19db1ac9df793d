/*
 * Grasshopper component that draws a patch of a 2-uniform tiling of triangles, squares and
 * dodecagons as closed outline polylines. SolveInstance reads a base plane, an edge length and
 * column and row counts. It then places one motif per grid cell by calling Lpl on a plane moved to
 * that cell's centre. Lpl builds the motif's vertices step by step from rotated axis vectors and
 * returns them as sixteen polylines. All cells' polylines are gathered into one flat list for the
 * single output.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Collections.Generic;

namespace Parakeet
{
    public class _2Reg06 : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the _2Reg06 class.
        /// </summary>
        public _2Reg06()
          : base("2-Uniform Tiling F ", "2TilingF", "Creates a Euclidean 2-Uniform tiling consisting of convex polygons with vertex configuration of ([3^6; 3^2.4.12])", "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The plane sets the origin and the X and Y directions of the whole pattern, and Size
            // becomes the edge length used for every polygon.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, Plane.WorldXY);
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1.0);
            // The two counts are the columns (X) and rows (Y) of motifs; zero in either gives an
            // empty output list.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 3);

        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // Each cell adds sixteen polylines to this flat list, with no grouping per cell.
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {



            ArabesquePattern.Time Num = new ArabesquePattern.Time();
            // The comparison reads false == TimeChecking(), so the warning is shown and nothing is
            // output only when TimeChecking returns false.
            if (!true == Num.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Num.GetMessage());
            }
            else
            {
                Plane basePlane = new Plane();
                double sigma = 1;
                int extendX = 5;
                int extendY = 5;

                // Each read returns early on missing input, so the defaults above are always
                // replaced before use.
                if (!DA.GetData(0, ref basePlane)) return;
                if (!DA.GetData(1, ref sigma)) return;
                if (!DA.GetData(2, ref extendX)) return;
                if (!DA.GetData(3, ref extendY)) return;

                Polyline[,] TriTileGrid = new Polyline[extendX, extendY];
                List<Polyline> RegHexagon = new List<Polyline>(), Tetrakaidecahedron = new List<Polyline>(), megaList = new List<Polyline>();
                Tetrakaidecahedron.AddRange(Lpl(basePlane, sigma));



                // The outer loop runs over rows and the inner loop over columns, so the output
                // holds one row of cells after another.
                for (int i = 0; i < extendY; i++)
                {
                    for (int j = 0; j < extendX; j++)
                    {
                        if (j % 2 == 0)
                        {
                            Vector3d Xu = basePlane.XAxis, Yu = basePlane.YAxis;
                            // Cos(PI/6) is about 0.866, so the column pitch is 3*0.866+1.5, about
                            // 4.098 times sigma; with sigma 1, column 2 starts 8.196 along X.
                            Point3d center = basePlane.Origin + 3 * sigma * Math.Cos(0.5 * Math.PI / 3) * j * Xu + j * 1.5 * sigma * Xu;
                            // The row pitch is 2*0.866+3, about 4.732 times sigma.
                            center = center + 2 * sigma * Math.Cos(0.5 * Math.PI / 3) * i * Yu + (3) * sigma * Yu * i;
                            RegHexagon.AddRange(Lpl(new Plane(center, basePlane.XAxis, basePlane.YAxis), sigma));

                        }
                        else
                        {
                            Vector3d Xu = basePlane.XAxis, Yu = basePlane.YAxis;
                            Point3d center = basePlane.Origin + 3 * sigma * Math.Cos(0.5 * Math.PI / 3) * j * Xu + j * 1.5 * sigma * Xu;

                            // Odd columns are lifted by 0.866+1.5, about 2.366 times sigma, which
                            // is half the row pitch. For sigma 1 and j 1, i 0, the centre sits at
                            // (4.098, 2.366), which is exactly the pt10 of cell (0,0).
                            center = center + 2 * sigma * Math.Cos(0.5 * Math.PI / 3) * i * Yu + (3) * sigma * Yu * i + sigma * Math.Cos(0.5 * Math.PI / 3) * Yu + 1.5 * sigma * Yu;
                            RegHexagon.AddRange(Lpl(new Plane(center, basePlane.XAxis, basePlane.YAxis), sigma));
                        }
                    }
                }


                DA.SetDataList(0, RegHexagon);
            }
        }

        /// <summary>
        /// Builds one motif in plane Pn with edge length Sgm. It gives two regular hexagons, each
        /// split into six triangles, plus three squares and one dodecagon. Vertices are chained
        /// from Pn.Origin by adding axis vectors rotated in multiples of 30 degrees.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {

            Point3d pt1 = Pn.Origin;
            Vector3d XAxis = (Pn.XAxis * Sgm);
            Vector3d deg60left = XAxis;
            // Rotate changes deg60left in place, so pt2 uses the -30 degree direction and pt3 uses
            // the +30 degree direction set on the line after.
            deg60left.Rotate(-Math.PI / 6, Pn.ZAxis);
            Point3d pt2 = pt1 + deg60left;
            Vector3d BackLeft = XAxis;
            deg60left.Rotate(Math.PI / 3, Pn.ZAxis);

            Vector3d RIGHT = XAxis;
            RIGHT.Rotate(Math.PI / 6, Pn.ZAxis);

            Point3d pt3 = pt2 + deg60left;
            // With sigma 1, pt1 to pt6 are (0,0), (0.866,-0.5), (1.732,0), (1.732,1), (0.866,1.5)
            // and (0,1), a regular hexagon around hexCenter (0.866,0.5).
            Point3d pt4 = pt3 + Pn.YAxis * Sgm;
            Vector3d FrontLeft = Pn.YAxis * Sgm;
            FrontLeft.Rotate(Math.PI / 3, Pn.ZAxis);
            Vector3d LEFT = Pn.YAxis * Sgm;
            LEFT.Rotate(Math.PI / 6, Pn.ZAxis);

            Point3d pt5 = pt4 + FrontLeft;
            Point3d pt6 = pt1 + Pn.YAxis * Sgm;
            Vector3d back = deg60left;
            back.Rotate(-Math.PI / 2, Pn.ZAxis);
            // pt3, pt7, pt8 and pt4 form the square to the right of the first hexagon.
            Point3d pt7 = pt3 + XAxis;

            Vector3d p1p7 = XAxis;
            p1p7.Rotate(-Math.PI / 6, Pn.ZAxis);
            Point3d pt8 = pt7 + Pn.YAxis * Sgm;
            Point3d pt9 = pt8 + deg60left;
            Vector3d p3p9 = XAxis;
            p3p9.Rotate(Math.PI / 3, Pn.ZAxis);
            // pt10 lands at (4.098, 2.366) for sigma 1, which matches the origin of the next odd
            // column, so neighbouring motifs share this vertex.
            Point3d pt10 = pt9 + p3p9;
            Point3d pt11 = pt10 + Pn.YAxis * Sgm;
            Point3d f7 = pt6 + LEFT;
            Point3d f4 = pt5 + LEFT;

            Point3d pt12 = f4 + Pn.YAxis * Sgm;
            Point3d pt13 = pt12 + p3p9;
            Point3d pt14 = pt13 + RIGHT;
            Point3d pt15 = pt14 + XAxis;
            Point3d f11 = pt11 + LEFT;
            Point3d pt36 = pt6 + LEFT;
            // pt17 lands at (0, 4.732) for sigma 1, which is the origin of the motif one row
            // above.
            Point3d pt17 = pt13 + -1 * p1p7;
            Point3d pt18 = pt12 + -1 * p1p7;
            Point3d pt19 = pt36 + -1 * p1p7;
            Point3d pt20 = pt19 + Pn.YAxis * Sgm;
            Point3d hexCenter = pt2 + Pn.YAxis * Sgm;
            // The second hexagon is pt36, f4, pt12, pt18, pt20 and pt19, centred at (-0.5, 2.866)
            // for sigma 1.
            Point3d hexCenter2 = f7 + Pn.YAxis * Sgm;

            // Each face repeats its first point at the end, so every triangle is a closed
            // four-point polyline.
            Polyline face1 = new Polyline { hexCenter, pt2, pt3, hexCenter };
            Polyline face2 = new Polyline { hexCenter, pt3, pt4, hexCenter };
            Polyline face3 = new Polyline { hexCenter, pt4, pt5, hexCenter };
            Polyline face4 = new Polyline { hexCenter, pt5, pt6, hexCenter };
            Polyline face5 = new Polyline { hexCenter, pt6, pt1, hexCenter };
            Polyline face6 = new Polyline { hexCenter, pt1, pt2, hexCenter };

            Polyline face7 = new Polyline { pt3, pt7, pt8, pt4, pt3 };
            // The twelve-vertex outline runs around the dodecagon that lies between the first
            // hexagon, the two squares and the second hexagon.
            Polyline face8 = new Polyline { pt4, pt8, pt9, pt10, pt11, f11, pt15, pt14, pt13, pt12, f4, pt5, pt4 };
            Polyline face9 = new Polyline { pt6, pt5, f4, pt36, pt6 };
            Polyline face10 = new Polyline { pt12, pt13, pt17, pt18, pt12 };

            Polyline face11 = new Polyline { hexCenter2, pt36, f4, hexCenter2 };
            Polyline face12 = new Polyline { hexCenter2, f4, pt12, hexCenter2 };
            Polyline face13 = new Polyline { hexCenter2, pt12, pt18, hexCenter2 };
            Polyline face14 = new Polyline { hexCenter2, pt18, pt20, hexCenter2 };
            Polyline face15 = new Polyline { hexCenter2, pt20, pt19, hexCenter2 };
            Polyline face16 = new Polyline { hexCenter2, pt19, pt36, hexCenter2 };

            // The list puts the squares and dodecagon first, then the first hexagon's triangles,
            // then the second hexagon's triangles.
            List<Polyline> fullList = new List<Polyline> { face7, face8, face9, face10, face1, face2, face3, face4, face5, face6, face11, face12, face13, face14, face15, face16 };
            return fullList;
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._2TilingF;
            }
        }

        /// <summary>
        /// Secondary exposure places the component in the second group of its toolbar panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.secondary;

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("5a9b2033-c180-44da-b9e2-400fa380e5e5"); }
        }
    }
}
