/*
 * Computes descriptive statistics for a list of numbers and groups the input indexes by value.
 * SolveInstance uses a sorted copy for min, max, median and quartiles, and the input order for
 * mean, population variance, skewness and kurtosis. It counts rounded values for the mode and bins
 * values into ten equal-width bins. It also builds a tree whose branch b holds the indexes of the
 * b-th distinct value, with those values listed on the last output.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static Parakeet.ArabesquePattern;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

namespace Parakeet
{
    /// <summary>
    /// Computes comprehensive statistical properties of a list of numbers.
    /// </summary>
    public class NumberAnalyzer : GH_Component
    {
        public NumberAnalyzer()
          : base("Number Analyzer", "NumAnalyze",
                "Computes comprehensive statistical properties of a list of numbers.",
                "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddNumberParameter("Values", "V", "List of numbers to analyze", GH_ParamAccess.list);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddNumberParameter    ("Min",            "Min",     "Minimum value",                                          GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Max",            "Max",     "Maximum value",                                          GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Average",        "Avg",     "Arithmetic mean",                                        GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Mode",           "Mode",    "Most frequently occurring value",                        GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Median",         "Med",     "Middle value",                                           GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Variance",       "Var",     "Variance",                                               GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Std Dev",        "StdDev",  "Standard deviation",                                     GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Skewness",       "Skew",    "Skewness",                                               GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Kurtosis",       "Kurt",    "Kurtosis",                                               GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Q1",             "Q1",      "First quartile",                                         GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Q3",             "Q3",      "Third quartile",                                         GH_ParamAccess.item);
            pManager.AddNumberParameter    ("IQR",            "IQR",     "Interquartile range",                                    GH_ParamAccess.item);
            pManager.AddNumberParameter    ("Range",          "Rng",     "Max minus Min",                                          GH_ParamAccess.item);
            pManager.AddIntegerParameter   ("Mode Indexes",   "MIdx",    "Indexes of modal value in the input list",               GH_ParamAccess.list);
            pManager.AddNumberParameter    ("Histogram Bins", "Hist",    "Counts per bin (10 equal-width bins)",                   GH_ParamAccess.list);
            pManager.AddIntegerParameter   ("Value Index Tree","VTree",  "Tree: each branch = one unique value; items = indexes in input list", GH_ParamAccess.tree);
            pManager.AddNumberParameter    ("Branch Values",  "BVals",   "Unique values corresponding to each branch in Value Index Tree", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage());
                return;
            }

            List<double> values = new List<double>();
            if (!DA.GetDataList(0, values)) return;

            // An empty list stops with an error, so First, Last, Max and the index arithmetic
            // below never run on an empty list.
            if (values == null || values.Count == 0)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input list is empty.");
                return;
            }

            // Promote to double for uniform math
            List<double> vals = values.Select(v => Convert.ToDouble(v)).ToList();

            // Basic stats
            var sorted = new List<double>(vals);
            // The sorted copy feeds min, max, median and quartiles, while vals keeps the input
            // order needed for the mode indexes and the value tree.
            sorted.Sort();
            int n = vals.Count;
            double min = sorted.First();
            double max = sorted.Last();
            double avg = vals.Average();
            double range = max - min;

            // Mode and mode indexes
            var counts = new Dictionary<double, int>();
            foreach (double v in vals)
            {
                // Values are grouped after rounding to six decimals, so 1.0000001 and 1.0000004
                // share one count under the key 1.0.
                double key = Math.Round(v, 6);
                counts[key] = counts.ContainsKey(key) ? counts[key] + 1 : 1;
            }
            int maxFreq = counts.Values.Max();
            // On a tie, the first key enumerated with the highest count wins; Dictionary
            // enumeration order is not guaranteed by its contract.
            double modeVal = counts.First(kvp => kvp.Value == maxFreq).Key;

            // Mode indexes — values within a small tolerance of the mode
            double modeTolerance = 1e-6;
            var modeIndexes = new List<int>();
            // Every value rounded into the modal group lies within 5e-7 of modeVal, which is
            // inside the 1e-6 tolerance, so each of its indexes is listed.
            for (int i = 0; i < vals.Count; i++)
                if (Math.Abs(vals[i] - modeVal) < modeTolerance) modeIndexes.Add(i);

            // Median
            double median = n % 2 == 1
                ? sorted[n / 2]
                : (sorted[n / 2 - 1] + sorted[n / 2]) / 2.0;

            // Quartiles
            int q1Idx = n / 4;
            // Like the median, which for n = 4 averages sorted[1] and sorted[2], the quartiles
            // average two neighbours only when n is a multiple of 4. For n = 8, q1 averages
            // sorted[1] and sorted[2], and q3 averages sorted[5] and sorted[6]. For n = 5, q1 is
            // sorted[1] and q3 is sorted[3]. For n = 1, both are sorted[0].
            int q3Idx = 3 * n / 4;
            double q1 = n % 4 == 0 ? (sorted[q1Idx - 1] + sorted[q1Idx]) / 2.0 : sorted[q1Idx];
            double q3 = n % 4 == 0 ? (sorted[q3Idx - 1] + sorted[q3Idx]) / 2.0 : sorted[q3Idx];
            double iqr = q3 - q1;

            // Variance / StdDev
            double variance = vals.Average(v => Math.Pow(v - avg, 2));
            // Variance divides by n, not n − 1, so [1, 3] gives mean 2, variance 1 and standard
            // deviation 1.
            double stdDev = Math.Sqrt(variance);

            // Skewness and kurtosis (population)
            double skewness = stdDev != 0 && n > 2
                ? vals.Sum(v => Math.Pow((v - avg) / stdDev, 3)) / n
                : 0.0;
            // Both moments are standardised by the population standard deviation, and kurtosis has
            // 3 subtracted. When all values are equal or n ≤ 2, skewness is reported as 0 and
            // kurtosis as −3, as for [1, 3].
            double kurtosis = stdDev != 0 && n > 2
                ? vals.Sum(v => Math.Pow((v - avg) / stdDev, 4)) / n - 3.0
                : -3.0;

            // Histogram (10 equal-width bins)
            int binCount = 10;
            var hist = new List<double>(new double[binCount]);
            // With range 0 (all values equal) the loop is skipped and every bin stays 0.
            if (range > 0)
            {
                double binWidth = range / binCount;
                foreach (double v in vals)
                {
                    // The bin index is the offset divided by range/10. The maximum gives index 10
                    // and is moved into the last bin, so for min 0 and max 10, 3.5 goes to bin 3
                    // and 10 goes to bin 9.
                    int b = (int)((v - min) / binWidth);
                    if (b == binCount) b--;
                    hist[b]++;
                }
            }

            // Value index tree — each branch is one unique value, items are its indexes
            var tree = new GH_Structure<GH_Integer>();
            // Distinct compares exact doubles, unlike the rounded mode grouping, so 1.0 and
            // 1.0000001 get separate branches. Branch b and branchLabels[b] always refer to the
            // same value.
            var uniqueVals = vals.Distinct().ToList();
            var branchLabels = new List<double>();

            for (int b = 0; b < uniqueVals.Count; b++)
            {
                double uval = uniqueVals[b];
                branchLabels.Add(uval);
                var path = new GH_Path(b);
                // Each branch scans the whole list, so this step grows with the number of distinct
                // values times n.
                for (int i = 0; i < vals.Count; i++)
                    if (vals[i] == uval)
                        tree.Append(new GH_Integer(i), path);
            }

            // Output
            DA.SetData(0,  min);
            DA.SetData(1,  max);
            DA.SetData(2,  avg);
            DA.SetData(3,  modeVal);
            DA.SetData(4,  median);
            DA.SetData(5,  variance);
            DA.SetData(6,  stdDev);
            DA.SetData(7,  skewness);
            DA.SetData(8,  kurtosis);
            DA.SetData(9,  q1);
            DA.SetData(10, q3);
            DA.SetData(11, iqr);
            DA.SetData(12, range);
            DA.SetDataList(13, modeIndexes);
            DA.SetDataList(14, hist);
            DA.SetDataTree(15, tree);
            DA.SetDataList(16, branchLabels);
        }

        protected override System.Drawing.Bitmap Icon =>
            Properties.Resources.numberanalyzer24;

        public override Guid ComponentGuid => new Guid("B8DAFE57-9CDE-4E1F-4A7B-5DCE8F6C9A03");
    }
}
