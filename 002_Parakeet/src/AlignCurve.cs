/*
 * Moves the seam of a closed curve to the point nearest the guide curve's start, then reverses the
 * curve if its winding differs from the guide's. The input curve is duplicated first, so only the
 * copy is changed and output. The one-element arrays each hold a single curve, and a null curve
 * produces no output. If Time.TimeChecking fails, only a warning is raised.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Parakeet
{
    public class AlignCurve : GH_Component
    {
        public AlignCurve()
          : base("Align Curves", "AlignCrv", "Aligns a List of Curves Based on a Guide Curve by Adjusting Both Curve Seam and Direction", "Parakeet", "Curve")
        {
        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources.Z_aligncrv;
        public override GH_Exposure Exposure => GH_Exposure.secondary;

        public override Guid ComponentGuid => new Guid("9874af61-e5f6-4ddd-85d1-7172cccd1823");

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Curves to Align", GH_ParamAccess.item);
            pManager.AddCurveParameter("Guide", "G", "Guide Curves", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Aligned Curves", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time TM = new Time();
            if (!TM.TimeChecking()) {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TM.GetMessage());
            }
            else
            {
                Curve[] Crvs = new Curve[1];
                Curve[] GCrvs = new Curve[1];

                // Get Data
                if (!DA.GetData(0, ref Crvs[0])) return;
                if (!DA.GetData(1, ref GCrvs[0])) return;

                if (Crvs[0] != null) 
                {
                    Crvs[0] = Crvs[0].DuplicateCurve();
                    double t;
                    // t is the parameter on the curve closest to the guide's start point. Passing
                    // t to ChangeClosedCurveSeam puts the curve's start there, so both curves
                    // begin near the same location.
                    Crvs[0].ClosestPoint(GCrvs[0].PointAtStart, out t);

                    Crvs[0].ChangeClosedCurveSeam(t);
                    Plane temp;

                    // Both orientations are measured against the guide's own plane, so the test
                    // compares clockwise against counterclockwise as seen from the same side.
                    GCrvs[0].TryGetPlane(out temp);

                    if (Crvs[0].ClosedCurveOrientation(temp) != GCrvs[0].ClosedCurveOrientation(temp)) 
                    {
                        Crvs[0].Reverse();
                    }
                    
                    DA.SetData(0, Crvs[0]);

                }

            }
        }
    }
}
