using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Grasshopper component that builds a star-like pattern inside one polygon cell, drawing two
    /// control-point curves for each edge.
    /// </summary>
    public class StarPatternIII : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the StarPatternIII class.
        /// </summary>
        public StarPatternIII()
          : base("Star Pattern III", "StarPatternIII",
              "a Geometrical method for designing Islamic Patterns ( a method presented by Eric Broug http://broug.com/) in order to get a heterogenous Pattern, inpute various parameters (A and D) for each Cell",
              "Parakeet", "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base Polylines", "B", "Base Polylines (Cells)", GH_ParamAccess.item);
            pManager.AddNumberParameter("Star Size", "SS", "The Size of Central Star", GH_ParamAccess.item, 0.25);
            pManager.AddNumberParameter("Parameter B", "P", "Parameter B", GH_ParamAccess.item, 0.25);
            // With degree 1 each curve is two straight lines; a higher degree rounds them through
            // the middle control point.
            pManager.AddIntegerParameter("Degree", "d", "the degree of output curves", GH_ParamAccess.item,1); 
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "P", "Geometric Pattern", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time timeCheck = new Time();
            if (!timeCheck.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timeCheck.GetMessage());
                return;
            }
            //input
            Curve[] Pol = new Curve[1];
            double lamda = 0.25;
            int deg = 2;
            double mu = 0.25;

            if (!DA.GetData(0, ref Pol[0])) { return; }
            if (!DA.GetData(1, ref lamda)) { return; }
            if (!DA.GetData(2, ref mu)) { return; }
            if (!DA.GetData(3, ref deg)) { return; }

            //Create Line Segment
            List<Curve> segment = new List<Curve>();
            List<Curve> pattern = new List<Curve>();
            segment.AddRange(Pol[0].DuplicateSegments());
            Polyline pl = new Polyline();
            // The cell must convert to a polyline, because its center point is the middle of the
            // star.
            if (!Pol[0].TryGetPolyline(out pl))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                return;
            }
            Point3d c = pl.CenterPoint();
            
            // Starts at 1 and wraps with modulo, so segment i - 1 and the next segment around are
            // always valid, including at the last edge.
            for (int i = 1; i <= segment.Count; i++)
            {
                Point3d[] ctr = new Point3d[3];

                //Creat A Tangent Line Segment (Normalized Value)
                double dis = segment[i % segment.Count].PointAtStart.DistanceTo(c);
                Vector3d midVec = ((segment[i % segment.Count].PointAtStart + segment[i% segment.Count].PointAtEnd) * .5) - c;
                midVec.Unitize();
                // The star size is a fraction of that distance; 0.25 with a distance of 10 puts
                // the tip 2.5 from the center.
                midVec *= (lamda) * dis;
                ctr[1] = c + midVec;
                // With mu 0.25, the ends sit 12.5% of a segment away from the shared corner, on
                // the previous and next segments.
                ctr[0] = segment[i - 1].PointAtNormalizedLength(1 - mu * .5);
                ctr[2] = segment[(i + 1) % segment.Count].PointAtNormalizedLength(mu * .5);
                pattern.Add(Curve.CreateControlPointCurve(ctr, deg));

                //Creat A Tangent Line Segment
                Point3d[] ctr2 = new Point3d[3];
                // The second curve goes toward the vertex direction and joins the midpoints of the
                // two segments that meet there.
                Vector3d startVec = segment[i % segment.Count].PointAtStart - c;
                startVec.Unitize();
                startVec *= lamda * dis;
                ctr2[1] = c + startVec;
                ctr2[0] = segment[i % segment.Count].PointAtNormalizedLength(.5); 
                ctr2[2] = segment[i -1].PointAtNormalizedLength(.5); 
                pattern.Add(Curve.CreateControlPointCurve(ctr2, deg));
            }
            DA.SetDataList(0,pattern);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.rsz_starpattern;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("3186ed18-b648-41f2-9e3c-654c567354d3"); }
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary; }
        }
    }
}
