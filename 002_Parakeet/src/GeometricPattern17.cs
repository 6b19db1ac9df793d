/*
 * Builds a pattern inside one closed cell by drawing, for each side of the cell, a polyline that
 * bridges that side toward the rest of the cell. The cell is first reduced to a straight-edged
 * polygon through its kink points. Then the seam is moved to each side's midpoint in turn. If
 * factor 1 is 0, the whole re-seamed cell is smoothed and divided; otherwise the side's span and
 * the remaining part of the cell are divided. The resulting points are divided into N steps and
 * blended by factor 2. GetKinkPoints supplies the corner lists at every stage.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class GeometricPattern17 : GH_Component
    {
        public GeometricPattern17()
          : base("Pattern Genotype Q", "PatternGenQ",
              "a Method of Generating Patterns on Custom Cells " +
              "(Hint: Works Best with Cells from Parakeet’s “Tiling” Category) " +
              " \n \n [Based on Draderix Norderia’s Dissertation " +
              "[See https://pattern-studio.example/], Shared under Creative Common License " +
              "“Attribution-ShareAlike” (CC BY-SA)]",
              "Parakeet", "Pattern Generation")
        {
        }

        #region Inputs/Outputs  
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base Polylines", "B", "Base Polylines (Cells)", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Segment Count", "N", "Number of segments to divide curves into.", GH_ParamAccess.item, 4);
            pManager.AddNumberParameter("Factor 1", "F1", "Defines where arcs start forming by shifting the curve midpoint toward endpoints (0 = arcs start at center, 1 = arcs start near ends).", GH_ParamAccess.item, 1.0);
            pManager.AddNumberParameter("Factor 2", "F2", "Defines the arc height by controlling how far points are pulled from the base toward the arc (0 = no height, 1 = full height).", GH_ParamAccess.item, 0.5);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "P", "Geometric Pattern", GH_ParamAccess.list);
        }
       
        #endregion
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }

            Curve baseCurve = null;
            int N = 0;
            double shift = 0.0;
            double arcHeightRatio = 0.0;

            if (!DA.GetData(0, ref baseCurve)) return;
            if (!DA.GetData(1, ref N)) return;
            if (!DA.GetData(2, ref shift)) return;
            if (!DA.GetData(3, ref arcHeightRatio)) return;

            // Only a closed cell with F1 in 0..1, at least one segment and a positive F2 proceeds;
            // anything else ends the solve with no output.
            if (!(baseCurve.IsClosed && shift >= 0.0 && shift <= 1.0 && N >= 1 && arcHeightRatio > 0.0)) return;

            // A degree-1 curve through the start, the G1 kinks and the end is the cell's polygon.
            // Since a closed curve's start and end coincide, the polygon is closed too.
            baseCurve = Curve.CreateControlPointCurve(GetKinkPoints(baseCurve), 1);

            // The sides are copied before the loop, so later seam changes on baseCurve do not
            // alter the segments being walked.
            Curve[] curves = baseCurve.DuplicateSegments();
            List<Curve> arcs = new List<Curve>();

            foreach (var crv in curves)
            {
                var pt0 = crv.PointAtStart;
                Point3d pt1 = crv.PointAtNormalizedLength(0.5);
                var pt2 = crv.PointAtEnd;

                // Both points slide from the midpoint toward the side's ends by F1. For a side
                // from (0,0) to (10,0) with F1 = 0.5, this gives pt0_ = (2.5,0) and pt2_ =
                // (7.5,0); F1 = 1 gives the ends themselves.
                var pt2_ = (pt2 - pt1) * shift + pt1;
                var pt0_ = (pt0 - pt1) * shift + pt1;

                double pt1_param;

                baseCurve.ClosestPoint(pt1, out pt1_param);
                // Putting the seam at this side's midpoint makes later kink lists and curve
                // divisions start there. The change stays on baseCurve into the following
                // iterations.
                baseCurve.ChangeClosedCurveSeam(pt1_param);

                if (shift == 0.0)
                {
                    // With F1 = 0, the whole polygon is rebuilt as a degree-2 curve on its
                    // corners. That curve passes through its first and last points but cuts the
                    // other corners.
                    var tmpPts = GetKinkPoints(baseCurve);
                    var tmpCrv = Curve.CreateControlPointCurve(tmpPts, 2);
                    tmpCrv.ClosestPoint(pt1, out pt1_param);
                    tmpCrv.ChangeClosedCurveSeam(pt1_param);
                    tmpCrv.DivideByCount(N, true, out Point3d[] pts);


                    // Each division point is pulled toward the side's midpoint: F2 = 1 leaves it
                    // in place, and 0.5 halves its distance.
                    for (int i = 0; i < pts.Length; i++)
                        pts[i] = (pts[i] - pt1) * arcHeightRatio + pt1;

                    // Appending the first point again closes the polyline.
                    arcs.Add(Curve.CreateControlPointCurve(pts.Concat(new[] { pts[0] }).ToArray(), 1));
                }
                else
                {
                    baseCurve.ClosestPoint(pt2_, out double shift1);
                    baseCurve.ClosestPoint(pt0_, out double shift0);
                    // The cell is cut at the points on it closest to pt2_ and pt0_.
                    var splittedCurves = baseCurve.Split(new[] { shift1, shift0 });

                    double[] lengths = {
                    splittedCurves[0].GetLength(),
                    splittedCurves[1].GetLength()
                    };
                    // Array.Sort with the lengths as keys puts the shorter piece first. That piece
                    // is used as the base span, and the longer piece as the destination.
                    Array.Sort(lengths, splittedCurves);

                    var wantedCrv = splittedCurves[1];
                    var tmpPts = GetKinkPoints(wantedCrv);
                    var tmpCrv = Curve.CreateControlPointCurve(tmpPts, 2);
                    // Reversing the destination curve makes its division points pair with basePts
                    // starting from the opposite end.
                    tmpCrv.Reverse();
                    tmpCrv.DivideByCount(N, true, out Point3d[] destinationPts);
                    splittedCurves[0].DivideByCount(N, true, out Point3d[] basePts);

                    // If the two divisions give different point counts, the whole solve returns,
                    // and no pattern is output, not even the polylines already built.
                    if (destinationPts.Length != basePts.Length) return;

                    // Each destination point moves toward its base partner: F2 = 1 keeps the
                    // destination point, and 0.5 gives the point halfway between the two.
                    for (int i = 0; i < basePts.Length; i++)
                        destinationPts[i] = (destinationPts[i] - basePts[i]) * arcHeightRatio + basePts[i];

                    arcs.Add(Curve.CreateControlPointCurve(destinationPts, 1));
                }
            }

            DA.SetDataList(0, arcs);
        }

        /// <summary>
        /// Returns the start point, each G1 discontinuity in order, and the end point. A null curve
        /// gives an empty list. For a closed curve the first point appears again at the end.
        /// </summary>
        public static List<Point3d> GetKinkPoints(Curve curve)
        {
            List<Point3d> pts = new List<Point3d>();
            if (curve == null) return pts;


            pts.Add(curve.PointAtStart);

            double t0 = curve.Domain.T0;
            double t1 = curve.Domain.T1;
            double current = t0;

            while (curve.GetNextDiscontinuity(Continuity.G1_continuous, current, t1, out double t))
            {
                pts.Add(curve.PointAt(t));
                current = t;
            }
            pts.Add(curve.PointAtEnd);


            return pts;
        }

        /// <summary>
        /// Tertiary exposure puts the component in the third section of its panel.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.tertiary; }
        }


        protected override System.Drawing.Bitmap Icon
        {
            get
            {

                return Parakeet.Properties.Resources.genotypeQ;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("C2580AB3-D561-4682-8C6A-2D90EA6E7BAB"); }
        }
    }
}
