/*
 * Grasshopper component that samples a base surface, after resetting both of its domains to 0..1,
 * on a grid of (U Count + 1) by (V Count + 1) points. It lays out a staggered brick pattern in
 * which three-cell bricks alternate with one-cell bricks. The longer bricks, together with the
 * edge pieces that fill out each row, go to the first output, and the one-cell bricks go to the
 * second. Rows at even grid indices start with a long brick at the left edge, while the rows
 * between them start with a one-cell piece so the short bricks are shifted. As in the
 * single-output brick component, a positive offset distance offsets each polyline on the plane
 * tangent to the surface at its center and joins the result; otherwise the raw polylines are
 * output as curves.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using System.Collections.Generic;
using Rhino.Geometry;
using System.Linq;

namespace Parakeet
{
    /// <summary>
    /// Registered under Parakeet &gt; Tiling with two list outputs that split the bricks by kind.
    /// </summary>
    public class Brick02 : GH_Component
    {
        #region Constructor
        /// <summary>
        ///Initializes a new instance of the Brick02 class.
        /// </summary>
        public Brick02()
          : base("Brick Type B", "Brick B",
              "Creates Bricks as closed polylines (Cell) on a Surface",
              "Parakeet", "Tiling")
        {
        }
        #endregion

        #region RegisterInputParams and RegisterOutputParams Method

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Base Surface", "S", "Base Surface", GH_ParamAccess.item);
            // The default of 20 applies when nothing is connected; a count of 0 leaves both
            // outputs empty.
            pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in Base surface U direction", GH_ParamAccess.item, 20);
            pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in Base surface V direction", GH_ParamAccess.item, 20);
            pManager.AddNumberParameter("Offset Distance", "D", "Offset Distance", GH_ParamAccess.item, 0);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            // Receives the three-cell bricks plus every edge piece of one or two cells that
            // completes a row.
            pManager.AddCurveParameter("Bricks_1", "B1", "Bricks as cell", GH_ParamAccess.list);
            // Receives only the one-cell bricks placed between the long ones.
            pManager.AddCurveParameter("Bricks_2", "B2", "Bricks as cell", GH_ParamAccess.list);

        } 
        #endregion
        #region SolveInstance Method
        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {

            var time = new ArabesquePattern.Time();
            // When the check fails, only the warning is shown and the method returns before any
            // input is read, so neither output is set.
            if (!time.TimeChecking())
            {

                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }


            // Both lists stay empty when a count is 0 or the surface is null, so both outputs are
            // then empty lists.
            List<Curve> brickA = new List<Curve>();
            List<Curve> brickB = new List<Curve>();


            Surface[] BaseSrf = new Surface[1];

            int ucount = 10;
            int vcount = 10;


            double offDistance = 0.5;
            // If any input cannot be read, the method returns without setting either output.
            if (!DA.GetData(0, ref BaseSrf[0])) return;

            if (!DA.GetData(1, ref ucount)) return;

            if (!DA.GetData(2, ref vcount)) return;

            if (!DA.GetData(3, ref offDistance)) return;

            if (ucount != 0 && vcount != 0 && BaseSrf[0] != null)
            {


                Surface[] s = new Surface[1];
                s[0] = BaseSrf[0];

                Interval uDom = new Interval(0, 1.0);
                Interval vDom = new Interval(0, 1.0);

                List<Polyline> brickAA = new List<Polyline>();
                List<Polyline> brickBB = new List<Polyline>();
                List<Curve> brickAtrim = new List<Curve>();
                List<Curve> brickBtrim = new List<Curve>();


                List<Curve> t1 = new List<Curve>();
                List<Curve> t2= new List<Curve>();

                List<Curve> outCurveA = new List<Curve>();
                List<Curve> outCurveB = new List<Curve>();

                // With both domains at 0..1, the grid parameters i and j below span the whole
                // surface; this changes the domain of the surface object read from the input.
                s[0].SetDomain(0, uDom);
                s[0].SetDomain(1, vDom);


                // The sampling fills indexes 0..ucount and 0..vcount, leaving one spare index in
                // each direction.
                Point3d[,] pt = new Point3d[ucount + 2, vcount + 2];


                //Lettura punti

                int U = 0;
                // The 1.001 bound admits the final sample near 1.0 despite rounding in the
                // accumulated 1/ucount steps, giving ucount + 1 samples.
                for (double i = 0; i < 1.001; i += (1.0) / ucount)
                {
                    int V = 0;
                    for (double j = 0; j < 1.001; j += (1.0) / vcount)
                    {
                        pt[U, V] = s[0].PointAt(i, j);
                        V += 1;
                    }
                    U += 1;
                }

                // A shared closing buffer whose fifth point repeats the first; each Polyline
                // copies it, so the buffer can be overwritten for the next brick.
                Point3d[] b = new Point3d[5];

                //Struttura brick 
                

                for (int v = 0; v < vcount + 1; v += 2)
                {
                    // Aligned row from v to v+1, which exists only while v+1 does not pass vcount.
                    if (v + 1 <= vcount)
                    {


                        // Each step of 4 covers one long brick from c to c+3, then one short brick
                        // from c+3 to c+4.
                        for (int c = 0; c < ucount; c += 4)
                        {
                            if (c + 3 < ucount)
                            {
                                b[0] = pt[c + 3, v];
                                b[1] = pt[c + 4, v];
                                b[2] = pt[c + 4, v + 1];
                                b[3] = pt[c + 3, v + 1];
                                b[4] = pt[c + 3, v];
                                brickBB.Add(new Polyline(b));
                                
                            }

                            if (c + 3 <= ucount)
                            {
                                b[0] = pt[c, v];
                                b[1] = pt[c + 3, v];
                                b[2] = pt[c + 3, v + 1];
                                b[3] = pt[c, v + 1];
                                b[4] = pt[c, v];
                                brickAA.Add(new Polyline(b));
                            }
                            // This fills the row end when ucount - c is 1 or 2. For example,
                            // ucount = 6 gives long 0-3, short 3-4, then, at c = 4, the two-cell
                            // piece 4-6; ucount = 5 ends with the one-cell piece 4-5.
                            if (c + 4 >= ucount && c <= ucount + 1)
                            {
                                if (c == ucount - 1)
                                {
                                    b[0] = pt[ucount - 1, v];
                                    b[1] = pt[ucount, v];
                                    b[2] = pt[ucount, v + 1];
                                    b[3] = pt[ucount - 1, v + 1];
                                    b[4] = pt[ucount - 1, v];
                                    brickAA.Add(new Polyline(b));
                                }
                                if (c == ucount - 2)
                                {
                                    b[0] = pt[ucount - 2, v];
                                    b[1] = pt[ucount, v];
                                    b[2] = pt[ucount, v + 1];
                                    b[3] = pt[ucount - 2, v + 1];
                                    b[4] = pt[ucount - 2, v];
                                    brickAA.Add(new Polyline(b));
                                }
                            }



                        }

                    }

                    // Staggered row from v+1 to v+2: a one-cell long-type piece at 0-1, then short
                    // and long bricks shifted one cell right of the aligned row.
                    if (v + 1 < vcount)
                    {
                        b[0] = pt[0, v + 1];
                        b[1] = pt[1, v + 1];
                        b[2] = pt[1, v + 2];
                        b[3] = pt[0, v + 2];
                        b[4] = pt[0, v + 1];
                        brickAA.Add(new Polyline(b));


                        // Each step places a short brick from c to c+1, then a long brick from
                        // c+1. For example, ucount = 8 gives 0-1, short 1-2, long 2-5, short 5-6,
                        // and then, since c + 3 equals ucount, the end piece 6-8.
                        for (int c = 1; c + 1 <= ucount; c += 4)
                        {
                            b[0] = pt[c, v + 1];
                            b[1] = pt[c + 1, v + 1];
                            b[2] = pt[c + 1, v + 2];
                            b[3] = pt[c, v + 2];
                            b[4] = pt[c, v + 1];
                            brickBB.Add(new Polyline(b));

                            if (c + 3 < ucount)
                            {
                                b[0] = pt[c + 1, v + 1];
                                b[1] = pt[c + 4, v + 1];
                                b[2] = pt[c + 4, v + 2];
                                b[3] = pt[c + 1, v + 2];
                                b[4] = pt[c + 1, v + 1];
                                brickAA.Add(new Polyline(b));
                            }

                            if (c + 3 == ucount)
                            {
                                b[0] = pt[c + 1, v + 1];
                                b[1] = pt[c + 3, v + 1];
                                b[2] = pt[c + 3, v + 2];
                                b[3] = pt[c + 1, v + 2];
                                b[4] = pt[c + 1, v + 1];
                                brickAA.Add(new Polyline(b));
                            }
                            // When ucount = c + 2, a one-cell piece closes the row; for example,
                            // ucount = 7 ends with short 5-6 and piece 6-7.
                            if (c + 3 == ucount + 1)
                            {
                                b[0] = pt[c + 1, v + 1];
                                b[1] = pt[c + 2, v + 1];
                                b[2] = pt[c + 2, v + 2];
                                b[3] = pt[c + 1, v + 2];
                                b[4] = pt[c + 1, v + 1];
                                brickAA.Add(new Polyline(b));
                            }
                        }

                    }
                }

               

                //Offset

                if (offDistance > 0)
                {
                    // Long bricks and edge pieces are offset one by one, each in the plane at its
                    // center with the surface normal at the nearest surface point.
                    foreach (var item in brickAA)
                    {

                        double u;
                        double v;

                        s[0].ClosestPoint(item.CenterPoint(), out u, out v);
                        // A failed offset yields null, which is replaced by an empty array so that
                        // brick adds nothing.
                        t1.AddRange(item.ToPolylineCurve().Offset(new Plane(item.CenterPoint(), s[0].NormalAt(u, v)), -1 * offDistance, 0.01, CurveOffsetCornerStyle.None) ?? new Curve[0]);

                        if (t1 != null)
                        {
                            brickAtrim.AddRange(Curve.JoinCurves(t1));
                            t1.Clear();
                        }
                        brickAtrim.AddRange(Curve.JoinCurves(t1));
                        t1.Clear();


                    }

                    // Short bricks are handled the same way but collected separately, so the two
                    // outputs stay apart after offsetting.
                    foreach (var item in brickBB)
                    {

                        double u;
                        double v;

                        s[0].ClosestPoint(item.CenterPoint(), out u, out v);
                        t2.AddRange(item.ToPolylineCurve().Offset(new Plane(item.CenterPoint(), s[0].NormalAt(u, v)), -1 * offDistance, 0.01, CurveOffsetCornerStyle.None) ?? new Curve[0]);

                        if (t2 != null)
                        {
                            // Joining reassembles the offset segments; clearing t2 keeps each
                            // brick's pieces from merging with the next.
                            brickBtrim.AddRange(Curve.JoinCurves(t2));
                            t2.Clear();
                        }

                    }
                    // Assegnazione curve if offset != 0


                    brickB = brickBtrim;
                    brickA = brickAtrim;
                }
                else
                {
                    // With no offset, the two polyline lists are converted to curves one for one,
                    // keeping their order.
                    foreach (var item in brickAA)
                    {
                        outCurveA.Add(item.ToPolylineCurve());
                    }
                    // Assegnazione curve if offset == 0

                    brickA = outCurveA;

                    foreach (var item in brickBB)
                    {
                        outCurveB.Add(item.ToPolylineCurve());
                    }
                    // Assegnazione curve if offset == 0

                    brickB = outCurveB;
                }
                

            }


            //Output dei dati
            DA.SetDataList(0, brickA);
            // The second output is always set alongside the first, even when both lists are empty.
            DA.SetDataList(1, brickB);

        }
        #endregion
        #region Properties
        /// <summary>
        /// Provides an Icon for every component that will be visible in the User Interface.
        /// Icons need to be 24x24 pixels.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_br2;
            }
        }



        /// <summary>
        /// Places the component in the sixth exposure group of its panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.senary;


        /// <summary>
        /// Each component must have a unique Guid to identify it. 
        /// It is vital this Guid doesn't change otherwise old ghx files 
        /// that use the old ID will partially fail during loading.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("d0eff239-aba2-46fe-9b50-7a4d5f6819e1"); }
        }
        #endregion


    }
}
