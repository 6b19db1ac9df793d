/*
 * Draws curved spokes inside one polyline cell. Each spoke runs from the midpoint of a chosen
 * start edge to the midpoint of one other edge. SolveInstance reads the cell, the blend factor and
 * the start index, then splits the cell into its edge segments. For every edge except the start
 * edge, it builds a three-point degree-2 curve whose middle control point Av pulls toward the cell
 * centre by the blend factor. The curves go out as one list. A failed time check or a cell that is
 * not a polyline gives only a warning and no output.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;


namespace Parakeet
{
    public class GeometricPattern14 : GH_Component
    {
        public GeometricPattern14()
          : base("Pattern Genotype N (TA)", "PatternGenN",
              @"a Method of Generating Patterns on Custom Cells (Hint: Works Best with Cells from Parakeet’s “Tiling” Category)
 
[Shared under Creative Common License “Attribution-ShareAlike” (CC BY-SA)]", "Parakeet", "Pattern Generation")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter(
                "Base Polylines", "B", "Base Polylines (Cells)",
                GH_ParamAccess.item);
            pManager.AddNumberParameter(
                "Blend", "B", "a Normalized Value [between 0 to 1] as Blend Factor",
                GH_ParamAccess.item, .9);
            pManager.AddIntegerParameter(
                "StartIndex", "Si", "an Integer Number defining Starting index",
                GH_ParamAccess.item, 0);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter(
                "Pattern", "P", "Geometric Pattern",
                GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When the check fails, the component only posts the message from Time.GetMessage and
            // sets no output.
            Time Time = new Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
            }
            else
            {
                Curve[] B = new Curve[1];                
                double Bf = .5;
                int StIndex = 0;                

                // Any input that cannot be read ends the solve with no output.
                if (!DA.GetData(0, ref B[0])) return;
                if (!DA.GetData(1, ref Bf)) return;
                if (!DA.GetData(2, ref StIndex)) return;
                
                List<Point3d> Pts0 = new List<Point3d>();
                List<Curve> Crvs = new List<Curve>();
                // Crvs holds one segment per polyline edge, in the polyline's order, so an index
                // into Crvs is an edge number.
                Crvs.AddRange(B[0].DuplicateSegments());

                List<Curve> Pattern = new List<Curve>();
                var rnd = new Random();
                int Index0 = rnd.Next(0, Crvs.Count);
                // An index at or past the last edge is clamped to it: with a 4-edge cell, StIndex
                // 7 becomes 3.
                if (!(StIndex < Crvs.Count - 1)) { StIndex = Crvs.Count - 1; }
                
                for (int i = 0; i < Crvs.Count; i++)
                {
                    if (!B[0].TryGetPolyline(out Polyline BP))
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                        return;
                    }
                    Point3d BC = BP.CenterPoint();

                    Line A = new Line(Crvs[StIndex].PointAtStart, Crvs[StIndex].PointAtEnd);
                    Line R = new Line(Crvs[Index0].PointAtStart, Crvs[Index0].PointAtEnd);
                    // The start edge is skipped, so an n-edge cell yields n-1 curves.
                    if (i != StIndex)
                    {

                        Line C = new Line(Crvs[i].PointAtStart, Crvs[i].PointAtEnd);

                        // Av weights its first point by f, so IPt = 0.4 * midA + 0.6 * midC, which
                        // lies 60% of the way from A's midpoint to C's.
                        Point3d IPt = Av(A.PointAt(.5), C.PointAt(.5), .4);
                        Pts0.Add(A.PointAt(.5));
                        // The middle control point takes Bf parts centre and 1-Bf parts IPt: Bf =
                        // .9 puts it 10% of the way from the centre toward IPt, and Bf = 0 puts it
                        // on IPt.
                        Pts0.Add(Av(BC, IPt, Bf));
                        
                        Pts0.Add(C.PointAt(.5));
                        // The curve is clamped, so it starts on A's midpoint and ends on C's
                        // midpoint; Pts0 is then cleared for the next edge.
                        Pattern.Add(Curve.CreateControlPointCurve(Pts0, 2));
                        Pts0.Clear();
                    }
                   
                }
                DA.SetDataList(0, Pattern);

            }
        }
        /// <summary>
        /// Returns the affine blend p1*f + p2*(1-f): f = 1 gives p1, f = 0 gives p2, and values
        /// outside 0..1 extrapolate past either point.
        /// </summary>
        public Point3d Av(Point3d p1, Point3d p2, double f)
        {
            Point3d AvPt = p1 * f + p2 * (1 - f);
            return AvPt;
        }
        protected override Bitmap Icon
        {
            get
            {
                return Properties.Resources.Genotype_TA;
            }
        }

        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        public override Guid ComponentGuid
        {
            get { return new Guid("20f81f55-df98-4bf2-ad4d-ba75ebf87c92"); }
        }
    }
}
