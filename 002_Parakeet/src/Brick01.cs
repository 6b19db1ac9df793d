/*
 * Grasshopper component that samples a base surface, after resetting both of its domains to 0..1,
 * on a grid of (U Count + 1) by (V Count + 1) points. It builds closed five-point polylines from
 * that grid in a running-bond brick pattern: rows at even grid indices hold bricks two cells wide
 * starting from the left edge, and the rows between them start with a half brick so their joints
 * fall midway along the bricks below. If the offset distance is positive, each polyline is offset
 * in the plane tangent to the surface at its center and the resulting pieces are joined again.
 * Otherwise the polylines are output as curves unchanged.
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
    /// Listed under the Parakeet &gt; Tiling panel with a single list output of brick outlines.
    /// </summary>
    public class Brick01 : GH_Component
    {
        #region Constructor
        /// <summary>
        ///Initializes a new instance of the Brick01 class.
        /// </summary>
        public Brick01()
          : base("Brick Type A", "Brick A",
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
            // The default of 15 applies when nothing is connected; a count of 0 makes
            // SolveInstance output an empty list.
            pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in Base surface U direction", GH_ParamAccess.item, 15);
            pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in Base surface V direction", GH_ParamAccess.item, 15);
            // Only values above 0 trigger the offset; 0 and negative values both output the raw
            // brick polylines.
            pManager.AddNumberParameter("Offset Distance", "D", "Offset Distance", GH_ParamAccess.item, 0);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            // Holds one closed curve per brick, or, when offsetting, whatever curves the join of
            // each brick's offset produces.
            pManager.AddCurveParameter("Bricks", "B", "Bricks as cell", GH_ParamAccess.list);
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
            // input is read, so the output is never set.
            if (!time.TimeChecking())
            {

                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }


            // Stays empty when a count is 0 or the surface is null, so those cases output an empty
            // list rather than nothing.
            List<Curve> brick = new List<Curve>();

            Surface[] BaseSrf = new Surface[1];

            int ucount = 10;
            int vcount = 10;

            double offDistance = 0.5;
            // If any input cannot be read, the method returns without setting the output.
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

                List<Polyline> brickA = new List<Polyline>();

                List<Curve> trim = new List<Curve>();

                List<Curve> outCurve = new List<Curve>();

                // With both domains at 0..1, the grid parameters i and j below span the whole
                // surface; this changes the domain of the surface object read from the input.
                s[0].SetDomain(0, uDom);
                s[0].SetDomain(1, vDom);


                // The sampling fills indexes 0..ucount and 0..vcount, so the array has one spare
                // index in each direction beyond the points it uses.
                Point3d[,] pt = new Point3d[ucount + 2, vcount + 2];


                //Lettura punti

                int u = 0;
                // Steps of 1/ucount accumulate rounding error, so the 1.001 bound still admits the
                // last sample near 1.0; for example, ucount = 4 samples i = 0, 0.25, 0.5, 0.75 and
                // 1 into u = 0 through 4.
                for (double i = 0; i < 1.001; i += (1.0) / ucount)
                {
                    int v = 0;
                    for (double j = 0; j < 1.001; j += (1.0) / vcount)
                    {
                        pt[u, v] = s[0].PointAt(i, j);
                        v += 1;
                    }
                    u += 1;
                }

                // The buffer is reused for every brick: the fifth point repeats the first to close
                // the outline, and each Polyline copies the points, so overwriting the buffer
                // afterwards is harmless.
                Point3d[] b = new Point3d[5];

                //Struttura brick A


                for(int v = 0; v< vcount+1; v+=2)
                {
                    // For example, with vcount = 4 the pass at v = 4 fails this test and adds
                    // nothing.
                    if (v + 1 <= vcount)
                    {


                        for (int c = 0; c <= ucount - 1; c += 2)
                        {
                            // Bricks span two cells. When ucount is odd, the last c equals ucount
                            // - 1 and gets a one-cell brick instead; for example, ucount = 5 gives
                            // cells 0-2, 2-4 and 4-5.
                            if (c + 1 < ucount)
                            {
                                b[0] = pt[c, v];
                                b[1] = pt[c + 2, v];
                                b[2] = pt[c + 2, v + 1];
                                b[3] = pt[c, v + 1];
                                b[4] = pt[c, v];
                                brickA.Add(new Polyline(b));
                            }
                            else
                            {
                                b[0] = pt[c, v];
                                b[1] = pt[c + 1, v];
                                b[2] = pt[c + 1, v + 1];
                                b[3] = pt[c, v + 1];
                                b[4] = pt[c, v];
                                brickA.Add(new Polyline(b));
                            }

                        }

                    }

                    // For even ucount the staggered row is a half brick at 0-1, full bricks from
                    // odd c, then a closing half brick. For example, ucount = 4 gives 0-1, 1-3 and
                    // 3-4.
                    if (v + 1 < vcount && ucount % 2 == 0)
                    {
                        b[0] = pt[0, v + 1];
                        b[1] = pt[1, v + 1];
                        b[2] = pt[1, v + 2];
                        b[3] = pt[0, v + 2];
                        b[4] = pt[0, v + 1];
                        brickA.Add(new Polyline(b));


                        for (int c = 1; c <= ucount - 2; c += 2)
                        {
                            b[0] = pt[c, v + 1];
                            b[1] = pt[c + 2, v + 1];
                            b[2] = pt[c + 2, v + 2];
                            b[3] = pt[c, v + 2];
                            b[4] = pt[c, v + 1];
                            brickA.Add(new Polyline(b));
                        }

                        b[0] = pt[ucount - 1, v + 1];
                        b[1] = pt[ucount, v + 1];
                        b[2] = pt[ucount, v + 2];
                        b[3] = pt[ucount - 1, v + 2];
                        b[4] = pt[ucount - 1, v + 1];
                        brickA.Add(new Polyline(b));
                    }



                    // For odd ucount the full bricks from odd c already reach ucount, so there is
                    // no closing half brick. For example, ucount = 5 gives 0-1, 1-3 and 3-5.
                    if (v + 1 < vcount  && ucount % 2 == 1)
                    {
                        b[0] = pt[0, v + 1];
                        b[1] = pt[1, v + 1];
                        b[2] = pt[1, v + 2];
                        b[3] = pt[0, v + 2];
                        b[4] = pt[0, v + 1];
                        brickA.Add(new Polyline(b));


                        for (int c = 1; c <= ucount - 2; c += 2)
                        {
                            b[0] = pt[c, v + 1];
                            b[1] = pt[c + 2, v + 1];
                            b[2] = pt[c + 2, v + 2];
                            b[3] = pt[c, v + 2];
                            b[4] = pt[c, v + 1];
                            brickA.Add(new Polyline(b));
                        }

                    }


                }

               

                //OFFSET 
                   

                if (offDistance > 0)
                {
                    // Each brick is offset in its own plane, centered on the brick with the
                    // surface normal at the nearest surface point, so the offset follows the local
                    // tilt of the surface.
                    foreach (var item in brickA)
                    {

                        double u1;
                        double v1;

                        s[0].ClosestPoint(item.CenterPoint(),out u1,out v1);
                        // A failed offset yields null, which is replaced by an empty array so that
                        // brick simply contributes nothing; the negated distance picks the offset
                        // side relative to the plane normal and the polyline's direction.
                        trim.AddRange(item.ToPolylineCurve().Offset(new Plane(item.CenterPoint(), s[0].NormalAt(u1, v1)), -1 * offDistance, 0.01, CurveOffsetCornerStyle.None) ?? new Curve[0]);

                        if (trim != null)
                        {
                            // Joining turns the offset segments back into as few curves as
                            // possible; clearing trim keeps the next brick's pieces separate.
                            outCurve.AddRange(Curve.JoinCurves(trim));
                            trim.Clear();
                        }


                    }

                    // Assegnazione curve if offset != 0
                    brick = outCurve;
                }
                else
                {
                    // Without an offset, trim simply collects each polyline converted to a curve.
                    foreach (var item in brickA)
                    {
                        trim.Add(item.ToPolylineCurve());
                    }
                    // Assegnazione curve if offset == 0
                    brick = trim;
                }
                

            }


            //Output dei dati
            DA.SetDataList(0, brick);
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

                return Properties.Resources._00_br1;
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
            get { return new Guid("ea47d3fb-69f7-4320-b299-50157b43b357"); }
        }
        #endregion


    }
}
