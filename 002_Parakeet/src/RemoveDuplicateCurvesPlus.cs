/*
 * Splits a list of curves into the indexes of unique curves and of duplicates with a greedy
 * pairwise scan. Each non-null curve not already marked is kept and compared against every later
 * curve. A later curve is marked as a duplicate when its endpoints match in the same or reversed
 * direction, its length is within the threshold, and each of five interior samples that can be
 * evaluated lies within the threshold. The shared isDuplicate array stops a marked curve from ever
 * being kept or compared again. Null curves appear in neither output.
 */
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Parakeet
{
    // ─────────────────────────────────────────────────────────────────────────
    //  RemoveDuplicateCurvesPlus
    //  Compares every pair of curves using three criteria:
    //    1. Length difference  <= Threshold
    //    2. StartPoint AND EndPoint pairing (same or reversed direction) within Threshold
    //    3. Point-sampling: 5 internal normalised-length samples must all agree
    // ─────────────────────────────────────────────────────────────────────────
    public class RemoveDuplicateCurvesPlus : GH_Component
    {
        public RemoveDuplicateCurvesPlus()
          : base("Remove Duplicate Curves+", "RmDupCrv+",
                "Removes duplicate curves using length, direction, and point-sampling with a tolerance threshold.",
                "Parakeet", "Curve") { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "List of curves to filter", GH_ParamAccess.list);
            pManager.AddNumberParameter("Threshold", "T", "Distance tolerance for duplicate detection", GH_ParamAccess.item, 0.01);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddIntegerParameter("Unique Indexes", "UI", "Indexes of unique curves in the input list", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Duplicate Indexes", "DI", "Indexes of duplicate curves in the input list", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage()); return; }

            var curves = new List<Curve>();
            double threshold = 0.01;
            if (!DA.GetDataList(0, curves)) return;
            if (!DA.GetData(1, ref threshold)) return;

            var uniqueIndexes = new List<int>();
            var duplicateIndexes = new List<int>();

            // An empty list still sets both outputs to empty lists rather than leaving them unset.
            if (curves == null || curves.Count == 0)
            {
                DA.SetDataList(0, uniqueIndexes);
                DA.SetDataList(1, duplicateIndexes);
                return;
            }

            bool[] isDuplicate = new bool[curves.Count];

            for (int i = 0; i < curves.Count; i++)
            {
                // Because marked curves are never kept, matching does not chain: if A matches B
                // and B matches C but A does not match C, then C stays unique.
                if (curves[i] == null || isDuplicate[i]) continue;

                uniqueIndexes.Add(i);
                Curve ci = curves[i];
                Point3d s1 = ci.PointAtStart;
                Point3d e1 = ci.PointAtEnd;
                double len1 = ci.GetLength();

                for (int j = i + 1; j < curves.Count; j++)
                {
                    if (curves[j] == null || isDuplicate[j]) continue;

                    Curve cj = curves[j];
                    Point3d s2 = cj.PointAtStart;
                    Point3d e2 = cj.PointAtEnd;
                    double len2 = cj.GetLength();

                    // With threshold 0.01, a curve from (0,0,0) to (10,0,0) and one from (10,0,0)
                    // to (0,0,0.005) give forward false and reverse true.
                    bool forward = (s1.DistanceTo(s2) <= threshold) && (e1.DistanceTo(e2) <= threshold);
                    bool reverse = (s1.DistanceTo(e2) <= threshold) && (e1.DistanceTo(s2) <= threshold);
                    bool lengthOk = Math.Abs(len1 - len2) <= threshold;

                    // The cheap endpoint and length tests filter candidates before the costlier
                    // sampling.
                    if (!(forward || reverse) || !lengthOk) continue;

                    int sampleCount = 5;
                    bool pointsMatch = true;
                    bool useForward = forward;

                    for (int k = 1; k <= sampleCount; k++)
                    {
                        // With k from 1 to 5 the fractions run from 1/6 to 5/6, so the endpoints
                        // already tested are excluded.
                        double normalizedParam = (double)k / (sampleCount + 1);
                        double param1, param2;

                        // If a parameter lookup fails, that sample is skipped rather than counted
                        // as a mismatch.
                        if (!ci.NormalizedLengthParameter(normalizedParam, out param1)) continue;
                        if (!cj.NormalizedLengthParameter(useForward ? normalizedParam : (1.0 - normalizedParam), out param2)) continue;

                        if (ci.PointAt(param1).DistanceTo(cj.PointAt(param2)) > threshold)
                        {
                            // When both directions matched at the endpoints, for example on closed
                            // curves, a forward mismatch restarts sampling in reverse. Setting k
                            // to 0 lets the loop increment bring it back to 1. Reverse is tried
                            // only once, because useForward stays false afterwards.
                            if (useForward && reverse) { useForward = false; k = 0; continue; }
                            pointsMatch = false;
                            break;
                        }
                    }

                    if (pointsMatch)
                    {
                        isDuplicate[j] = true;
                        duplicateIndexes.Add(j);
                    }
                }
            }


            // Unique indexes are ascending. Duplicates are in detection order, so i=0 marking 5
            // and then i=1 marking 3 gives [5,3].
            DA.SetDataList(0, uniqueIndexes);
            DA.SetDataList(1, duplicateIndexes);
        }

        protected override Bitmap Icon { get => Properties.Resources.removeduplicatecurvesplus24; }
        public override Guid ComponentGuid => new Guid("DAFCB079-1EFA-4A3B-6C9D-7FEA0B8E1C25");
    }
}
