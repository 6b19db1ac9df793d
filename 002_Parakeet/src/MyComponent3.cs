/*
 * Lays out a repeating planar tiling: Lpl builds one motif of fifteen closed polylines (triangles,
 * quadrilaterals and a hexagon) around a plane origin, and SolveInstance stamps that motif on an
 * Exx by Exy grid of centres in the base plane, returning every polyline as a flat curve list.
 * Even and odd rows are offset by half a column pitch. Column 0 of even rows omits two motif
 * pieces, and the last column of even rows adds two pieces from one further column position.
 * SolveInstance addresses pieces by index, so it depends on the fixed order of the list Lpl
 * returns.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Parakeet
{
    /// <summary>
    /// Grasshopper component with four inputs (plane, size, X count, Y count) and one list output
    /// of cell outlines.
    /// </summary>
    public class MyComponent3 : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the MyComponent3 class.
        /// </summary>
        public MyComponent3()
          : base("2-Uniform Tiling A", "2TilingA",
              "Creates a Euclidean 2-Uniform tiling consisting of convex polygons with vertex configuration of ([3.4.6.4 ; 3^2.4.3.4])",
              "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // Default plane is the world XY plane at the origin, built from the origin and the
            // unit X and Y points.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // Sgm is the edge length of every piece; all motif steps in Lpl are this long.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            // Column count; zero gives an empty output list.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
            // Row count; row parity decides which centre formula and which pieces each row uses.
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 4);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            // Filled by SetDataList from HexL, in row-major order: rows outer, columns inner,
            // motif order within each cell.
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Time check comes before any input is read; when it fails the component reports the
            // message as an error and returns with no output.
            Time Ticks = new Time();
            if (!Ticks.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Ticks.GetMessage());
                return;
            }

            //Inputs 
            Plane BasePl = new Plane();
            // These starting values are overwritten by GetData when the inputs supply data.
            double Sgm = 1.0;
            int Exx = 5; int Exy = 5;

            // Any failed read returns before HexL is built, so the output stays unset for this
            // solve.
            if (!DA.GetData(0, ref BasePl)) { return; }            //base plane
            if (!DA.GetData(1, ref Sgm)) { return; }               //Gridcell Size
            if (!DA.GetData(2, ref Exx)) { return; }               //Extend X
            if (!DA.GetData(3, ref Exy)) { return; }               //Extend Y

            // Rhino Variables and General Variables

            Polyline[,] Pll = new Polyline[Exx, Exy];
            // Only HexL is sent to the output; every piece produced by the grid loop lands here.
            List<Polyline> HexL = new List<Polyline>();
            List<Polyline> HexBL = new List<Polyline>();
            List<Polyline> Output = new List<Polyline>();


            HexBL.AddRange(Lpl(BasePl, Sgm));
            for (int j = 0; j < Exy; j++)
            {
                for (int i = 0; i < Exx; i++)
                {
                    // Even rows: centre x = i*(2+√3)*Sgm + Sgm*cos30, so with Sgm = 1 column 1
                    // sits at about 4.598 along X. Row offset is j*(√3+1.5)*Sgm, about 3.232 per
                    // row.
                    if (j % 2 == 0)
                    {
                        // Columns 1 onward of even rows get the full fifteen-piece motif.
                        if (i != 0)
                        {
                            Vector3d XT = BasePl.XAxis; Vector3d YT = BasePl.YAxis;
                            Point3d vertex_centre1 = (((BasePl.Origin + i * 2 * Sgm * XT) + (2 * Sgm * Math.Cos(Math.PI / 6) * i) * XT) + (Sgm * Math.Cos(Math.PI / 6) * XT));
                            vertex_centre1 = vertex_centre1 + (2 * Sgm * Math.Cos(Math.PI / 6) * j) * YT + (1.5 * Sgm * YT * j);//CENTRE OAF FIRST HEXGON;
                            // AddRange appends all fifteen pieces in Lpl order.
                            HexL.AddRange(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm));
                            
                            //--------------------------LEFT SIDE TRIGLYPHS-----------------------------------                      
                            if (i == Exx-1)
                            {
                                // Extra pieces are taken only at the last column, and only when
                                // Exx is at least 2, since this branch sits inside i != 0.
                                Vector3d XTA = BasePl.XAxis; Vector3d YTA = BasePl.YAxis;
                                // One column pitch (2*Sgm + 2*Sgm*cos30, about 3.732 for Sgm = 1)
                                // further along X, where a column Exx would sit.
                                Point3d vertex_centreLeftSide = vertex_centre1 + 2 * Sgm * XT + 2 * Sgm * Math.Cos(Math.PI / 6) * XT; //CENTRE OAF 1st LEFT SIDE HEXGON;
                                //Get segments of 1st left and 2nd left side Hexagons
                                HexL.Add(Lpl(new Plane(vertex_centreLeftSide, BasePl.XAxis, BasePl.YAxis), Sgm)[0]);
                                // Index 0 is Surf1 and index 13 is triglyph6Up in the list Lpl
                                // returns.
                                HexL.Add(Lpl(new Plane(vertex_centreLeftSide, BasePl.XAxis, BasePl.YAxis), Sgm)[13]);
                            }
                        }
                        else
                        {
                            // Column 0 of even rows uses the same centre formula as other even
                            // columns with i = 0.
                            Vector3d XT = BasePl.XAxis; Vector3d YT = BasePl.YAxis;
                            Point3d vertex_centre1 = (((BasePl.Origin + i * 2 * Sgm * XT) + (2 * Sgm * Math.Cos(Math.PI / 6) * i) * XT) + (Sgm * Math.Cos(Math.PI / 6) * XT));
                            vertex_centre1 = vertex_centre1 + (2 * Sgm * Math.Cos(Math.PI / 6) * j) * YT + (1.5 * Sgm * YT * j);//CENTRE OAF FIRST HEXGON;

                            //-----------------------
                            //Constructing oppsite triglyphs of first Hexagon
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[1]);
                            // Each index is read from a fresh Lpl call on the same plane, so all
                            // calls produce the same geometry; indices 0 and 13 are left out for
                            // this column.
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[2]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[3]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[4]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[5]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[6]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[7]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[8]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[9]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[10]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[11]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[12]);
                            HexL.Add(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm)[14]);
                        }
                    }
                    else
                    {
                        // Odd rows: the centre formula adds Sgm + 2*Sgm*cos30 instead of
                        // Sgm*cos30, an extra Sgm + Sgm*cos30 (about 1.866 for Sgm = 1), which is
                        // half the column pitch.
                        Vector3d XT = BasePl.XAxis; Vector3d YT = BasePl.YAxis;
                        Point3d vertex_centre1 = (((BasePl.Origin + i * 2 * Sgm * XT + Sgm * XT) + (2 * Sgm * Math.Cos(Math.PI / 6) * i) * XT) + (2 * Sgm * Math.Cos(Math.PI / 6) * XT));
                        vertex_centre1 = vertex_centre1 + (2 * Sgm * Math.Cos(Math.PI / 6) * j) * YT + (1.5 * Sgm * YT * j);//CENTRE OAF FIRST HEXGON;
                        // Odd rows always take the full motif, with no first-column or last-column
                        // special cases.
                        HexL.AddRange(Lpl(new Plane(vertex_centre1, BasePl.XAxis, BasePl.YAxis), Sgm));


                    }
                }
            }

            // With the defaults Ex = 3, Ey = 4, each even row yields 13 + 15 + 15 + 2 and each odd
            // row 45, so 180 polylines in total.
            DA.SetDataList(0, HexL);
        }

        /// <summary>
        /// Builds one motif around Pn.Origin by chaining steps of length Sgm whose directions are
        /// the plane X or Y axis rotated about the plane normal by multiples of 30 degrees. Each
        /// polyline repeats its first point to close it. Return order is fixed: 0 Surf1 through 13
        /// triglyph6Up, then 14 triglyph1Surf.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            Point3d vertex_centre1 = Pn.Origin;              //Input Plane Centre Point and get Z-Axis to rotate
            // Scaling the axes by Sgm makes every later step vector Sgm long, since rotation keeps
            // length.
            Vector3d XT = Pn.XAxis * Sgm;
            Vector3d YT = Pn.YAxis * Sgm;
            Point3d z = vertex_centre1 + XT;
            Vector3d V1 = new Vector3d(XT);
            // V1 is XT turned 60 degrees, so origin, z and y form an equilateral triangle of side
            // Sgm.
            V1.Rotate(Math.PI * 2 / 6, Pn.ZAxis);
            Point3d y = vertex_centre1 + V1;
            Vector3d V2 = new Vector3d(XT);
            // V2 is XT turned 30 degrees; in the world XY plane with Sgm = 1, w = (1.866, 0.5) and
            // yV2 = (1.366, 1.366).
            V2.Rotate(Math.PI / 6, Pn.ZAxis);
            Point3d w = z + V2;
            Point3d yV2 = y + V2;

            Vector3d V2inv = new Vector3d(XT);
            // V2inv is turned -30 degrees, so x = (1.866, -0.5) in that example and z, x, w form a
            // triangle.
            V2inv.Rotate(-(Math.PI / 6), Pn.ZAxis);
            Point3d x = z + V2inv;
            Point3d ww = x + XT;
            Point3d wr = w + XT;

            Point3d www = ww + V2;
            Point3d wwr = www + V1;
            Point3d wwR = wr + V1;
            Point3d wwa = wwR + V2;


            Vector3d V4 = new Vector3d(YT);
            // V4 is YT turned 30 degrees, pointing 120 degrees from the X axis.
            V4.Rotate(Math.PI / 6, Pn.ZAxis);
            Point3d wwf = wwR + V4;
            Point3d wwf1 = wwa + V4;
            Point3d wwf2 = wwf + YT;

            // XTinv is minus XT, a step of length Sgm back along the plane X axis.
            Vector3d XTinv = -1 * XT;
            Point3d P3D1 = wwf + XTinv;

            Point3d P3D2 = wwf2 + XTinv;

            Vector3d Z4op = new Vector3d(XTinv);
            // Z4op points at 210 degrees from the X axis and Z41op at 240 degrees, both as turns
            // of the reversed X step.
            Z4op.Rotate(Math.PI / 6, Pn.ZAxis);

            Vector3d Z41op = new Vector3d(XTinv);
            Z41op.Rotate(Math.PI * 2 / 6, Pn.ZAxis);

            Point3d P3D3 = P3D2 + Z4op;
            Point3d P3D4 = P3D3 + Z41op;

            Vector3d V4op = new Vector3d(YT);
            V4op.Rotate(Math.PI / 6, Pn.ZAxis);
            Point3d P3D5 = P3D4 + V4op;

            //----------
            Polyline Surf1 = new Polyline();
            // Surf1, index 0: the triangle at the plane origin.
            Surf1.Add(vertex_centre1);
            Surf1.Add(z);
            Surf1.Add(y);
            Surf1.Add(vertex_centre1);
            //----------

            //----------
            Polyline triglyph1 = new Polyline();
            // triglyph1, index 1: four corners built on the z to y edge of Surf1 shifted by V2.
            triglyph1.Add(z);
            triglyph1.Add(w);
            triglyph1.Add(yV2);
            triglyph1.Add(y);
            triglyph1.Add(z);
            //----------

            //----------
            Polyline triglyph1Down = new Polyline();
            triglyph1Down.Add(z);
            triglyph1Down.Add(x);
            triglyph1Down.Add(w);
            triglyph1Down.Add(z);
            //----------

            //---------
            Polyline triglyph2 = new Polyline();
            triglyph2.Add(x);
            triglyph2.Add(ww);
            triglyph2.Add(wr);
            triglyph2.Add(w);
            triglyph2.Add(x);
            //-------

            //-------------
            Polyline triglyph2Up = new Polyline();
            triglyph2Up.Add(ww);
            triglyph2Up.Add(wr);
            triglyph2Up.Add(www);
            triglyph2Up.Add(ww);
            //---------

            //--------
            Polyline triglyph3 = new Polyline();
            triglyph3.Add(www);
            triglyph3.Add(wwr);
            triglyph3.Add(wwR);
            triglyph3.Add(wr);
            triglyph3.Add(www);
            //---------

            //----------
            Polyline triglyph3Up = new Polyline();
            triglyph3Up.Add(wwr);
            triglyph3Up.Add(wwa);
            triglyph3Up.Add(wwR);
            triglyph3Up.Add(wwr);
            //--------

            //--------
            Polyline triglyph4 = new Polyline();
            triglyph4.Add(wwR);
            triglyph4.Add(wwa);
            triglyph4.Add(wwf1);
            triglyph4.Add(wwf);
            triglyph4.Add(wwR);
            //---------

            //---------------
            Polyline triglyph4Down = new Polyline();
            triglyph4Down.Add(wwf);
            triglyph4Down.Add(wwf1);
            triglyph4Down.Add(wwf2);
            triglyph4Down.Add(wwf);
            //------

            //------
            Polyline triglyph5 = new Polyline();
            triglyph5.Add(P3D1);
            triglyph5.Add(wwf);
            triglyph5.Add(wwf2);
            triglyph5.Add(P3D2);
            triglyph5.Add(P3D1);
            //----------

            //----------
            Polyline triglyph5Right = new Polyline();
            triglyph5Right.Add(P3D1);
            triglyph5Right.Add(P3D2);
            triglyph5Right.Add(P3D3);
            triglyph5Right.Add(P3D1);
            //----------

            //--------
            Polyline triglyph5Left = new Polyline();
            triglyph5Left.Add(yV2);
            triglyph5Left.Add(P3D1);
            triglyph5Left.Add(P3D3);
            triglyph5Left.Add(P3D4);
            triglyph5Left.Add(yV2);
            //-------

            //--------
            Polyline triglyph6 = new Polyline();
            triglyph6.Add(yV2);
            triglyph6.Add(P3D4);
            triglyph6.Add(y);
            triglyph6.Add(yV2);
            //------

            //--------
            Polyline triglyph6Up = new Polyline();
            triglyph6Up.Add(P3D4);
            triglyph6Up.Add(P3D3);
            triglyph6Up.Add(P3D5);
            triglyph6Up.Add(P3D4);
            //------

            //----------
            Polyline triglyph1Surf = new Polyline();
            // triglyph1Surf, index 14: six corners linking points of the surrounding pieces, so it
            // shares its edges with neighbouring pieces.
            triglyph1Surf.Add(w);
            triglyph1Surf.Add(wr);
            triglyph1Surf.Add(wwR);
            triglyph1Surf.Add(wwf);
            triglyph1Surf.Add(P3D1);
            triglyph1Surf.Add(yV2);
            triglyph1Surf.Add(w);
            //-----------

            //---------
            List<Polyline> Hexa = new List<Polyline> { Surf1, triglyph1, triglyph1Down, triglyph2,
                triglyph2Up,
                    triglyph3,
                    triglyph3Up,
                    triglyph4,
                    triglyph4Down,
                    triglyph5,
                    triglyph5Right,
                    triglyph5Left,
                    triglyph6,
                    triglyph6Up,
                    triglyph1Surf};
            // The caller relies on these positions; reordering this list changes which pieces
            // SolveInstance adds or skips.
            return Hexa;
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            // Icon shown on the component in the Grasshopper canvas.
            get
            {
                return Properties.Resources._2reg1;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            // Grasshopper identifies the component by this value in saved documents.
            get { return new Guid("11420bd0-4b94-4d67-8378-60ac2e5f014e"); }
        }
        /// <summary>
        /// Places the component in the secondary group of its panel.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get
            {
                return GH_Exposure.secondary;
            }
        }
    }
}
