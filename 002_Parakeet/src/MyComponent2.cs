/*
 * Grows a pattern of closed planar curves by mirroring each newest curve across its own segments,
 * keeping a copy only when it barely meets the curves already placed. SolveInstance seeds three
 * lists from the input. newCurves is the generation being mirrored, polyCurves holds every
 * accepted curve for the overlap test, and outputCrvs collects the result. Kept copies gather in
 * srfCurves and become the next newCurves. The loop runs Iteration times and records how many
 * curves each generation added, starting with the input count.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;


namespace Parakeet
{
    public class MyComponent2 : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the MyComponent2 class.
        /// </summary>
        public MyComponent2()
          : base("2D Aggregation", "2D Aggregation",
              "Generates an aggregated system consist of an arbitrary base curve",
              "Parakeet", "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base Curve", "B", "Base curve (Closed Polyline) to proliferate", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Iteration", "I", "Number of iterations", GH_ParamAccess.item, 10);
            // Branch Count caps how many mirrored copies each parent curve may add per iteration,
            // not the total added per iteration.
            pManager.AddIntegerParameter("Branch Count", "B", "Number of proliferations in each iteration", GH_ParamAccess.item, 1);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Aggregated Curves", "C", "Aggregated Curves", GH_ParamAccess.list);
            // Holds Iteration + 1 entries when Iteration is positive: the input count, then one
            // count per generation, each at most the previous count times Branch Count; with
            // Iteration of zero or less only the input count is output.
            pManager.AddIntegerParameter("Curve Count", "Cc", "Number of Curves generated in each iteration as List", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            List<Curve> baseCurve = new List<Curve>();
            int iteration = 1;
            int branchNr = 1;

            if (!DA.GetDataList(0, baseCurve)) return;
            if (!DA.GetData(1, ref iteration)) return;
            if (!DA.GetData(2, ref branchNr)) return;

            // generate empty geometries
            List<Curve> newCurves = new List<Curve>();
            List<Curve> srfCurves = new List<Curve>();
            List<Curve> curve2Gen = new List<Curve>();
            List<Curve> polyCurves = new List<Curve>();
            List<Point3d> crashPts = new List<Point3d>();
            List<Plane> mirrorPln = new List<Plane>();
            List<Curve> outputCrvs = new List<Curve>();

            curve2Gen.AddRange(baseCurve);
            polyCurves.AddRange(curve2Gen);
            newCurves.AddRange(curve2Gen);
            outputCrvs.AddRange(curve2Gen);

            int count = 0;

            //add curve Count

            List<int> numberOfCrvs = new List<int>();
            numberOfCrvs.Add(curve2Gen.Count);

            for (int i = 1; i <= iteration; i++)

            {
                foreach (var crv in newCurves)
                {

                    // count restarts for every parent, so Branch Count applies to each curve
                    // separately.
                    count = 0;
                    int j = 0;

                    // Each segment yields one candidate: the plane below passes through the
                    // segment midpoint and contains both the segment direction and world Z, so
                    // mirroring reflects the whole curve across that segment's line, giving a copy
                    // that shares a straight segment with its parent.
                    foreach (var segment in crv.DuplicateSegments())
                    {
                        // generate plane of mirror based on middle of the curve
                        Plane pln = new Plane(

                            segment.PointAtNormalizedLength(0.5),
                            new Vector3d(segment.PointAtNormalizedLength(1) - segment.PointAtNormalizedLength(0)),
                            new Vector3d(0, 0, 1));
                        mirrorPln.Add(pln);

                        Curve crv2 = crv.DuplicateCurve();
                        Transform xform = Transform.Mirror(pln);
                        crv2.Transform(xform);


                        //Check if Mirrored Curve is Overlapping

                        var crvVertices = new List<Point3d>();


                        // The candidate is tested against every accepted curve, including its own
                        // parent and copies kept earlier in this same iteration, because
                        // polyCurves grows inside the loop.
                        foreach (var crv3 in polyCurves)
                        {
                            Point3d barycenter = new Point3d();

                            crvVertices.Clear();
                            crvVertices.AddRange((crv3.ToNurbsCurve()).GrevillePoints());
                            // Stops one short of the last Greville point because a closed polyline
                            // repeats its first vertex at the end, and divides each by Count-1 to
                            // average the rest; a unit square has five points and the first four
                            // average to (0.5, 0.5).
                            for (int w = 0; w < crvVertices.Count - 1; w++)
                            {
                                barycenter += crvVertices[w] / (crvVertices.Count - 1);
                            }

                            Curve crv3scaled = crv3.DuplicateCurve();
                            // Shrinking each existing curve by 1% toward that centroid pulls its
                            // edges off a shared segment, so a copy that only touches it along
                            // that edge gives few or no hits while a real overlap still crosses
                            // it.
                            Transform scale = Transform.Scale(barycenter, 0.99);
                            crv3scaled.Transform(scale);

                            // Hit points from all tested curves are pooled in crashPts, so the
                            // acceptance test below counts hits against the whole pattern at once.
                            CurveIntersections intersections = Rhino.Geometry.Intersect.Intersection.CurveCurve(crv3scaled, crv2, 0.01, 0.01);
                            foreach (var intx in intersections)
                            {
                                crashPts.Add(intx.PointA);

                            }


                        }

                        // A candidate is kept with zero or one hit in total; two or more hits mean
                        // it crosses the existing pattern.
                        if (crashPts.Count <= 1)
                        {
                            srfCurves.Add(crv2);
                            polyCurves.Add(crv2);


                            count += 1;

                        }

                        // Clearing here stops one candidate's hits from counting against the next.
                        crashPts.Clear();
                        // Once this parent has produced Branch Count copies its remaining segments
                        // are skipped.
                        if (count >= branchNr)
                        {
                            break;
                        }
                        j += 1;
                    }


                }

                // ready for new round
                newCurves.Clear();
                // Only the copies kept in this iteration are mirrored next time; older generations
                // stay in polyCurves purely as obstacles.
                newCurves.AddRange(srfCurves);
                srfCurves.Clear();
                outputCrvs.AddRange(newCurves);
                numberOfCrvs.Add(newCurves.Count);
            }

            DA.SetDataList(0, outputCrvs);
            DA.SetDataList(1, numberOfCrvs);
        }
        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_2dAgre;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("2bc7e1f7-00a8-41f8-b113-bfee00ab7992"); }
        }
    }
}
