/*
 * Draws Chladni-style nodal lines on a square plate of side L centered at the origin. The height z
 * = 1000(cos nπx cos mπy − cos mπx cos nπy) is sampled on a grid over x and y from −0.5 to just
 * under 0.5. A cubic NURBS surface is fitted through the samples and intersected with a flat
 * square at z = 0, and the output is the curves where the fitted height is zero. Swapping x and y
 * flips the sign of the field, and equal N and M make it zero everywhere.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace Parakeet
{
    public class Cymatics_new : GH_Component
    {
        public Cymatics_new()
    : base("Cymatic Pattern ", "Cymatics",
      "[Experimental Component] Creates Cymatic patterns " +
      "(Also Known as Chladni Plates; https://monoskop.org/Ernst_Chladni) " +
      "Note: ‘N’ and ‘M’ Numbers should have different values",
      "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddIntegerParameter("N", "N", "‘N’ Factor", GH_ParamAccess.item, 50);
            pManager.AddIntegerParameter("M", "M", "‘M’ Factor", GH_ParamAccess.item, 20);
            pManager.AddNumberParameter("Length", "L", "Length of the Plate", GH_ParamAccess.item, 100);
            pManager.AddNumberParameter("Tolerance", "T", "Tolerance", GH_ParamAccess.item, 0.01);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Cymatics", "C", "Cymatic Pattern", GH_ParamAccess.list);

        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }

            //Inputs

            int n = 1;
            // These starting values are replaced by GetData, or by the registered defaults when
            // inputs are unwired.
            int m = 1;
            double length = 100;
            double tolerance = 0.01;


            // A missing input stops the solve. If N, M or length is not positive, the algorithm
            // block is skipped and no output is set.
            if (!DA.GetData(0, ref n)) return;
            if (!DA.GetData(1, ref m)) return;
            if (!DA.GetData(2, ref length)) return;
            if (!DA.GetData(3, ref tolerance)) return;



            //Algorithm

            if (n > 0 && m > 0 && length > 0)
            {
                var pts = new List<Point3d>();
                // Samples per axis: at least 20, and several per wave of the highest factor; the
                // loops cover -0.5 up to just under 0.5, giving about num x num points.
                var num = Math.Max(20, 4 * Math.Max(n, m));
                var step = 1.0 / num;
                // count tallies the outer x rows. The inner loop uses the same bounds and step, so
                // every row has as many points as there are rows. This gives the count-by-count
                // layout CreateFromPoints expects. For example, N = 50 and M = 20 give num = 200
                // and step 0.005, which is about 200 rows of 200 points.
                var count = 0;
                for (var x = -0.5; x < 0.5; x += step)
                {
                    count++;
                    for (var y = -0.5; y < 0.5; y += step)
                    {
                        // Only the plan coordinates are multiplied by length. The cosines use the
                        // unscaled x and y, so the pattern keeps its shape at any plate size. The
                        // factor 1000 stretches heights without moving the zero crossings.
                        pts.Add(new Point3d(x * length, y * length, 1000 *
                            (Math.Cos(n * System.Math.PI * x) * Math.Cos(m * System.Math.PI * y) -
                            Math.Cos(m * System.Math.PI * x) * Math.Cos(n * System.Math.PI * y))));
                    }
                }

                // The sample grid becomes a surface of degree 3 in both directions, and ToBrep
                // turns it into a brep so it can go into the brep–brep intersection.
                var surface = NurbsSurface.CreateFromPoints(pts, count, count, 3, 3).ToBrep();
                // This flat square lies in the XY plane at z = 0 and spans exactly the sampled
                // extent, from −L/2 to L/2 on both axes.
                var box = NurbsSurface.CreateFromCorners(
                Point3d.Origin + new Vector3d(-length * 0.5, -length * 0.5, 0),
                Point3d.Origin + new Vector3d(length * 0.5, -length * 0.5, 0),
                Point3d.Origin + new Vector3d(length * 0.5, length * 0.5, 0),
                Point3d.Origin + new Vector3d(-length * 0.5, length * 0.5, 0)).ToBrep();
                Curve[] curves;

                Point3d[] crvuv;

                // The tolerance input is passed straight to the intersection. The point output is
                // received but not used, and only the curves are returned.
                Intersection.BrepBrep(box, surface, tolerance, out curves, out crvuv);

                DA.SetDataList(0, curves);
            }
        }



        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources._00_cyma;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("123f2016-8b00-4de3-99fa-137de8c0a41c"); }
        }
    }
}
