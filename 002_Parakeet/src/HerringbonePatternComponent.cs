/*
 * Builds a grid of herringbone brick outlines as closed polylines in a chosen plane and outputs
 * them as one flat list. SolveInstance reads the inputs and asks createModule for two base bricks
 * and two translation vectors. It then copies both bricks into every row and column cell by adding
 * whole multiples of those vectors, and can offset each copy. The two bricks sit at right angles
 * to each other, and that, together with the vectors, gives the herringbone layout.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

namespace Parakeet
{
    public class HerringbonePatternComponent : GH_Component
    {
        public HerringbonePatternComponent()
          : base("Brick Type K", "Brick K",
                "Generates a herringbone pattern grid using a parametric curve module.",
                "Parakeet", "Tiling")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Base Plane", "Pl", "Base plane from which the herringbone pattern starts.", GH_ParamAccess.item, Plane.WorldXY);
            // Before the module is rotated, length runs along the plane's Y axis and width runs
            // along its negative X axis (see createModule).
            pManager.AddNumberParameter("Module Length", "L", "Length of each herringbone module.", GH_ParamAccess.item, 2.5);
            pManager.AddNumberParameter("Module Width", "W", "Width of each herringbone module.", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("Row Count", "R", "Number of rows in the herringbone grid.", GH_ParamAccess.item, 6);
            pManager.AddIntegerParameter("Column Count", "C", "Number of columns in the herringbone grid.", GH_ParamAccess.item, 4);
            pManager.AddNumberParameter("Offset Distance", "D", "Optional gap/offset between tiles (half-width value).", GH_ParamAccess.item, 0);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Bricks", "B", "Bricks as cell", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When the Time check fails, the component shows the check's message as a warning and
            // sets no output.
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            Plane plane = Plane.WorldXY;
            double length = 1.0;
            double width = 1.0;
            double offset = 0.0;
            int row = 1;
            int column = 1;

            // The locals above are only starting values and are overwritten by the inputs; if any
            // input cannot be read, the solve ends with no output.
            if (!DA.GetData(0, ref plane)) return;
            if (!DA.GetData(1, ref length)) return;
            if (!DA.GetData(2, ref width)) return;
            if (!DA.GetData(3, ref row)) return;
            if (!DA.GetData(4, ref column)) return;
            if (!DA.GetData(5, ref offset)) return;

            var bricks = new List<Curve>();

            //validation
            var maxOffset = Math.Min(width, length);

            // Only half of the entered distance is used as the curve offset. Example: D = 0.4 with
            // W = 1 and L = 2.5 gives offset 0.2 and maxOffset = min(1, 2.5) = 1, so the test
            // below (0 < 0.2 < 0.5) passes and each brick is offset by 0.2. D = 1.2 gives 0.6,
            // which fails the test and leaves the bricks unchanged.
            offset = offset / 2;

            //Create Base Module
            createModule(plane, length, width, out var crvModule, out var vecModule);

            // Each cell adds two bricks, so the list holds 2 × row × column curves, filled row by
            // row with the first brick of each cell before its second. Zero or negative counts
            // give an empty list.
            for (int r = 0; r < row; r++)
            {
                for (int c = 0; c < column; c++)
                {
                    // Only duplicates are translated, so the shared base module stays in place for
                    // every cell. vecModule[0] steps between columns and vecModule[1] steps
                    // between rows.
                    var b1 = crvModule[0].DuplicateCurve();
                    b1.Translate(c * vecModule[0] + r * vecModule[1]);

                    // The offset uses a 0.001 tolerance and sharp corners, and only the first
                    // curve that Offset returns is kept.
                    if (offset > 0 && offset < maxOffset / 2) b1 = b1.Offset(plane, offset, 0.001, CurveOffsetCornerStyle.Sharp)[0];

                    bricks.Add(b1);

                    var b2 = crvModule[1].DuplicateCurve();
                    b2.Translate(c * vecModule[0] + r * vecModule[1]);

                    if (offset > 0 && offset < maxOffset / 2) b2 = b2.Offset(plane, offset, 0.001, CurveOffsetCornerStyle.Sharp)[0];

                    bricks.Add(b2);
                }
            }
            DA.SetDataList(0, bricks);
        }

        #region Module Creation
        /// <summary>
        /// Draws a width by length rectangle in the plane as a degree-1 curve and turns it 45
        /// degrees clockwise about the plane origin to get the first brick. A copy is turned 90
        /// degrees about that brick's fourth corner to get the second brick. Because both curves
        /// are degree 1, their Greville points are exactly their five control points, so each index
        /// picks a corner.
        /// </summary>
        private void createModule(Plane plane, double length, double width,
                                    out List<Curve> curves, out List<Vector3d> vectors)
        {
            curves = new List<Curve>();
            vectors = new List<Vector3d>();
            // The corners run from the origin, along negative X by width, along Y by length, back
            // along X, and then repeat the origin so the polyline closes. With WorldXY, W = 1 and
            // L = 2.5 they are (0,0), (-1,0), (-1,2.5), (0,2.5), (0,0).
            var pts = new List<Point3d>
                {
                    plane.Origin,
                    plane.Origin - plane.XAxis*width,
                    plane.Origin - plane.XAxis*width + plane.YAxis*length,
                    plane.Origin + plane.YAxis*length,
                    plane.Origin
                };
            // A negative angle about the plane normal turns clockwise when seen from the normal's
            // side.
            var xForm = Transform.Rotation(-Math.PI / 4, plane.ZAxis, plane.Origin);
            var crv = Curve.CreateControlPointCurve(pts, 1);
            var crv1 = crv.DuplicateCurve();
            crv1.Transform(xForm);
            var pt = crv1.ToNurbsCurve().GrevillePoints()[2];
            // pt1 is the fourth corner (origin plus Y times length, after rotation) and is the
            // pivot for the second brick.
            var pt1 = crv1.ToNurbsCurve().GrevillePoints()[3];
            var crv2 = crv1.DuplicateCurve();
            var xForm1 = Transform.Rotation(Math.PI / 2, plane.ZAxis, pt1);
            crv2.Transform(xForm1);
            var pt2 = crv2.ToNurbsCurve().GrevillePoints()[2];

            //Get First Vector to translate module
            var pt3 = crv1.ToNurbsCurve().GrevillePoints()[2];
            // movVec carries the second brick's third corner onto the first brick's third corner;
            // it is the row step.
            var movVec = pt3 - pt2;

            //Get Second Vector to translate module
            var v1 = crv2.ToNurbsCurve().GrevillePoints()[0];
            var v2 = crv1.ToNurbsCurve().GrevillePoints()[0];
            // movVec1 is the shift from the first brick's start corner to the second brick's start
            // corner; it is the column step.
            var movVec1 = v1 - v2;

            //Add Base Curves
            curves.Add(crv1);
            curves.Add(crv2);

            //Add vectors
            vectors.Add(movVec1);
            vectors.Add(movVec);
        }
        #endregion
        /// <summary>
        /// Places the component in the sixth section of its panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.senary;
        protected override System.Drawing.Bitmap Icon => Properties.Resources.herringbone;
        /// <summary>
        /// Grasshopper uses this GUID to identify the component in saved definitions, so it must
        /// stay unchanged.
        /// </summary>
        public override Guid ComponentGuid => new Guid("870F747D-20E2-4DBB-9BAF-593F6FF207E9");
    }
}
