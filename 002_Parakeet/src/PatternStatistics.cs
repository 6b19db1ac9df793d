using static Parakeet.ArabesquePattern;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;



namespace Parakeet
{
    /// <summary>
    /// Reports segment length extremes, the number of closed curves and whether any curve is
    /// invalid, for a list of curves.
    /// </summary>
    public class PatternStatistics : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the PatternStatistics class.
        /// </summary>
        public PatternStatistics()
          : base("Pattern Statistics", "PatternStat",
              "Retrieves some statistics regarding a Pattern (Network of Lines/Curves) ",
              "Parakeet", "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "P", "Pattern to Analyze", GH_ParamAccess.list);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddNumberParameter("Shortest Segment", "SS", "Length of Shortest Segment", GH_ParamAccess.item);
            pManager.AddNumberParameter("Longest Segment", "LS", "Length of Longest Segment", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Closed Regions", "R", "Total Number of Closed Regions", GH_ParamAccess.item);
            pManager.AddBooleanParameter("Invalid Curve", "I", "‘True’ if the input Pattern Contains at least one Invalid Curve", GH_ParamAccess.item);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time Ticks = new Time();
            if (!Ticks.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Ticks.GetMessage());
                return;
            }


            double ShortestSegment = 0.0;
            double LongestSegment = 0.0;
            int Regions = 0;
            bool InvalidCurve;

            List<Curve> Pt = new List<Curve>();
            if (!DA.GetDataList(0, Pt)) { return; }
            // Null entries are dropped before counting. If every entry is null, SegsArray is empty
            // and the component reports a warning.
            Pt.RemoveAll(item => item == null);

            List<double> SegmntCollector = new List<double>();
            int coundClosed = 0;
            int countInvalid = 0;

            foreach (Curve Crv in Pt)
            {
                List<Curve> Seg = new List<Curve>();

                // Line curves are measured whole. Other curves are split into their segments so
                // that polylines and polycurves add one length per segment.
                if (Crv.GetType().Name != "LineCurve")
                {
                    Seg.AddRange(Crv.DuplicateSegments());
                }
                else
                {
                    Seg.Add(Crv);
                }

                for (int i = 0; i < Seg.Count; i++)
                {
                    SegmntCollector.Add(Seg[i].GetLength());
                }

                // Closed regions are counted as closed input curves. Areas enclosed only by
                // separate open curves meeting each other are not counted.
                if (Crv.IsClosed)
                {
                    coundClosed++;
                }

                if (!Crv.IsValid)
                {
                    countInvalid++;
                }
            }

            double[] SegsArray = SegmntCollector.ToArray();
            // After sorting, the first entry is the shortest length and the last entry is the
            // longest. For lengths {2, 0.5, 3}, SS is 0.5 and LS is 3.
            Array.Sort(SegsArray);

            if (SegsArray.Length == 0)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The Pattern contains no segments to analyze");
                return;
            }

            ShortestSegment = SegsArray[0];
            LongestSegment = SegsArray[SegsArray.Length - 1];

            Regions = coundClosed;

            if (countInvalid > 0)
            {
                InvalidCurve = true;
            }
            else
            {
                InvalidCurve = false;
            }

            DA.SetData(0, ShortestSegment);
            DA.SetData(1, LongestSegment);
            DA.SetData(2, Regions);
            DA.SetData(3, InvalidCurve);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.statistic_B;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("377e124e-97e2-4503-b4e8-62477f7534c9"); }
        }
    }
}
