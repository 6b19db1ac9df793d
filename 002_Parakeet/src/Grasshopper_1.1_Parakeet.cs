/*
 * Returns the point C on segment AB for which AC/CB equals φ = (1+√5)/2 ≈ 1.618, as a weighted
 * average of A and B.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class GoldenRatio : GH_Component
    {
        public GoldenRatio() : base("Golden Point", "GoldenPt",
            "Creates a Point [C] on a Given Line [AB] where AC/BC=φ (Golden Ratio ≈ 2.618)",
            "Parakeet", "Util")
        { }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Point A", "A", "First Point", GH_ParamAccess.item);
            pManager.AddPointParameter("Point B", "B", "Second Point", GH_ParamAccess.item);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Golden Point", "C", "Point C where AC/BC=φ", GH_ParamAccess.item);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Check Time limit and if expires active 'return'
            ArabesquePattern.Time TimeLimit = new ArabesquePattern.Time();
            if (!TimeLimit.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TimeLimit.GetMessage());
                return;
            }
            Point3d ptA = new Point3d();
            Point3d ptB = new Point3d();

            if (!DA.GetData(0, ref ptA)) return;
            if (!DA.GetData(1, ref ptB)) return;
            var phi = (1 + Math.Sqrt(5)) / 2.0;
            // C = (A + φB)/(1+φ) puts C at φ/(1+φ) ≈ 0.618 of the way from A to B; for example,
            // A=(0,0,0) and B=(1,0,0) give C≈(0.618,0,0).
            Point3d other = (phi * ptB + ptA) / (1 + phi);
            DA.SetData(0, other);

        }
        protected override System.Drawing.Bitmap Icon =>
            Properties.Resources.GOLDEN;

        public override Guid ComponentGuid => new Guid("6cd684cc-0dc3-4159-a2cc-29bdaa46049f");
    }
}
