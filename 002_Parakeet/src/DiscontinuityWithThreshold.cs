/*
 * Finds the corners of a curve, meaning the points where its tangent turns by more than a given
 * angle. SolveInstance reads the curve and a threshold in degrees, then calls the static
 * GetKinkPointsWithEnds. That method first checks the seam of a closed curve, then walks G1
 * discontinuities from start to end. At each one it compares tangents sampled just before and just
 * after. The points and their curve parameters come out as two matched lists in curve order.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.Runtime;

namespace Parakeet
{
    public class DiscontinuityWithThreshold : GH_Component
    {
        public DiscontinuityWithThreshold()
  : base("Discontinuity With Threshold", "Discontinuity+",
      "Finds angular discontinuities (G1 kinks) along a curve using a specified angle threshold.",
      "Parakeet", "Curve")
        {
        }

        #region Inputs/Outputs
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve to analyze", GH_ParamAccess.item);
            pManager.AddNumberParameter("Angle Threshold", "T", "Angular threshold (in degrees) for kink detection", GH_ParamAccess.item, 10.0);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "P", "Points at angular discontinuities (kinks)", GH_ParamAccess.list);
            pManager.AddNumberParameter("Parameters", "t", "Curve parameters at discontinuities", GH_ParamAccess.list);
        }
        #endregion
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Curve curve = null;
            double angleThresholdDegrees = 10.0;

            if (!DA.GetData(0, ref curve)) return;
            if (!DA.GetData(1, ref angleThresholdDegrees)) return;

            // Call the method to compute kink points with parameters
            GetKinkPointsWithEnds(curve, angleThresholdDegrees, out List<Point3d> points, out List<double> parameters);

            // Set output data
            DA.SetDataList(0, points);
            DA.SetDataList(1, parameters);
        }



        /// <summary>
        /// Because the method is static, it can be used without a component instance. Both out
        /// lists are always created, and they stay empty for a null or invalid curve.
        /// </summary>
        public static void GetKinkPointsWithEnds(Curve curve, double angleToleranceDegrees, out List<Point3d> points, out List<double> parameters)
        {
            points = new List<Point3d>();
            parameters = new List<double>();

            if (curve == null || !curve.IsValid) return;

            double t0 = curve.Domain.T0;
            double t1 = curve.Domain.T1;
            double current = t0;

            // With the default of 10 degrees, the threshold is about 0.1745 radians.
            double angleThreshold = RhinoMath.ToRadians(angleToleranceDegrees);
            // Tangents are sampled one millionth of the domain length to either side. On a domain
            // of 0..10, that is 1e-5 before and after each parameter.
            double epsilon = (t1 - t0) * 1e-6;

            // Check seam angle for closed curves
            if (curve.IsClosed)
            {
                // At the seam, the tangent just before the end is compared with the tangent just
                // after the start. If they differ by more than the threshold, the start point is
                // recorded with parameter t0.
                Vector3d tangentBefore = curve.TangentAt(t1 - epsilon);
                Vector3d tangentAfter = curve.TangentAt(t0 + epsilon);
                double angle = Vector3d.VectorAngle(tangentBefore, tangentAfter);

                if (angle > angleThreshold)
                {
                    points.Add(curve.PointAtStart);
                    parameters.Add(t0);
                }
            }

            // G1 Discontinuities
            while (curve.GetNextDiscontinuity(Continuity.G1_continuous, current, t1, out double t))
            {
                // Each discontinuity is searched for after the previous one, because current is
                // moved to t below.
                Vector3d tangentBefore = curve.TangentAt(t - epsilon);
                Vector3d tangentAfter = curve.TangentAt(t + epsilon);
                // VectorAngle gives 0 to π. A square corner gives π/2 ≈ 1.571, which passes a
                // 10-degree threshold. Smaller turns are dropped, but the search still moves past
                // them.
                double angle = Vector3d.VectorAngle(tangentBefore, tangentAfter);

                if (angle > angleThreshold)
                {
                    points.Add(curve.PointAt(t));
                    parameters.Add(t);
                }

                current = t;
            }

        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {

                return Parakeet.Properties.Resources.disconplus;
            }
        }
        /// <summary>
        /// Secondary exposure puts the component in the second section of its panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.secondary;



        public override Guid ComponentGuid
        {
            get { return new Guid("7A8DC49C-7E9E-4175-8775-E5B9D373C28C"); }
        }
    }
}
