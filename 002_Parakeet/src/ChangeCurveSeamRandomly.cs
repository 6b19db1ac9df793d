/*
 * The curves are handled in input order. For each one, the NURBS form's Greville points are
 * listed, one is picked by a Random seeded from the Seed input, and the seam moves to the curve
 * parameter closest to it.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Drawing;

namespace Parakeet
{
    /// <summary>
    /// Moves each closed curve's seam to a randomly chosen Greville point, editing copies of the
    /// input curves.
    /// </summary>
    public class ChangeCurveSeamRandomly : GH_Component
    {
        public ChangeCurveSeamRandomly()
          : base("Random Seam", "Random Seam", "Randomly adjusts the seam of given curves (and Polylines)", "Parakeet", "Curve")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Curves to be adjusted", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Seed", "S", "Seed of random engine", GH_ParamAccess.item, 5);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Adjusted curves", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time timechecking = new ArabesquePattern.Time();
            if (timechecking.TimeChecking() == false)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timechecking.GetMessage());
                return;
            }
            List<Curve> Crvs = new List<Curve>();
            List<Curve> Temp1 = new List<Curve>();
            int SeedN = 20;
            if (!DA.GetDataList(0, Temp1)) { return; }
            // Editing the duplicates keeps the seam changes off the curve objects passed in from
            // upstream.
            for (int k = 0; k < Temp1.Count; k++) { Temp1[k] = Temp1[k].DuplicateCurve(); }
            if (!DA.GetData(1, ref SeedN)) { return; }
            // One Random serves every curve in turn, so the seed and the curve order together fix
            // each pick.
            Random Seed = new Random(SeedN);
            List<Curve> Outf = new List<Curve>();
            foreach (Curve Temp in Temp1)
            {
                List<Point3d> TempPts = new List<Point3d>();
                TempPts.AddRange(Temp.ToNurbsCurve().GrevillePoints());
                int Num = TempPts.Count;
                // Next(Num - 1) returns an index from 0 to Num-2, so the last Greville point is
                // never picked; with 5 Greville points the index falls in 0 to 3.
                int RN = Seed.Next(Num - 1);
                double t;
                // Greville points need not lie on the curve, so the closest curve parameter t
                // becomes the seam. The boolean from ChangeClosedCurveSeam is not checked, and the
                // curve is output either way.
                Temp.ClosestPoint(TempPts[RN], out t);
                Temp.ChangeClosedCurveSeam(t);
                Outf.Add(Temp);
            }
            Crvs = Outf;
            DA.SetDataList(0, Crvs);
        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.seam;
            }
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary; }
        }
        public override Guid ComponentGuid
        {
            get
            {
                return new Guid("6b5f7575-f4a1-4f00-ad0f-71b1975e8163");
            }
        }
    }
}
