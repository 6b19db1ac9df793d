/*
 * For each edge of a polyline cell, outputs a three-point open polyline from a point on that edge,
 * through a bend, to the cell's vertex average. Both the edge point and the bend sit at fraction
 * F: along the edge, and along the line from the edge's start corner to the center. For the square
 * (0,0),(2,0),(2,2),(0,2), center (1,1) and F 0.25, the first edge gives
 * (0.5,0),(0.25,0.25),(1,1).
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class GeometricPattern08 : GH_Component
    {
        public GeometricPattern08()
          : base("Pattern Genotype H", "PatternGenH", "a Method of Generating Patterns on Custom Cells (Hint: Works Best with Cells from Parakeet’s “Tiling” Category)  " +
              "\n \n [Based on Alex Sample’s Dissertation [See https://patterns.example/], Shared under Creative Common License “Attribution-ShareAlike” (CC BY-SA)]" , "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base Polylines", "B", "Base Polylines (Cells)", GH_ParamAccess.item);
            pManager.AddNumberParameter("Factor", "F", "Normalized Genotype Factor (a Number between 0~1)", GH_ParamAccess.item, 0.5);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "P", "Geometric Pattern", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {

            // If the ArabesquePattern.Time check fails, the warning shows its message and P stays
            // empty.
            ArabesquePattern.Time Time = new ArabesquePattern.Time();
            if(!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }
            Curve[] InputCurve = new Curve[1];
            double t = 0.5;
            if (!DA.GetData(0, ref InputCurve[0])) return;
            // An unconnected Factor reads as 0.5; a missing base curve stops the solve with no
            // output.
            if (!DA.GetData(1, ref t)) return;
            Polyline polyline = new Polyline();
            // A curve that is not a polyline gives a warning and no output.
            if (!InputCurve[0].TryGetPolyline(out polyline))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                return;
            }
            List<Polyline> polylineList = new List<Polyline>();
            List<Line> lineList = new List<Line>();
            List<Point3d> PointList = new List<Point3d>();
            // A closed cell's segments include the closing edge, so each edge, taken in polyline
            // order, contributes one output.
            lineList.AddRange(polyline.GetSegments());
            PointList.AddRange(polyline.ToNurbsCurve().GrevillePoints());
            // CenterPoint is the average of the vertices, used as the last point of every output.
            Point3d CenterPoint = polyline.CenterPoint();
            for (int i = 0; i < lineList.Count; i++)
            {
                // With one F for both points, F 0 puts both on the corner, giving
                // (0,0),(0,0),(1,1) on the first square edge, and F 1 gives the edge end then the
                // center twice, (2,0),(1,1),(1,1); F is not clamped.
                Point3d[] p = { lineList[i].PointAt(t), new Line(lineList[i].From,CenterPoint).PointAt(t), CenterPoint };
                polylineList.Add(new Polyline(p));
            }
            DA.SetDataList(0, polylineList);
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.PG_VIII;
            }
        }

        public override GH_Exposure Exposure
        {
            // Shares the third exposure band with the other pattern components.
            get { return GH_Exposure.tertiary; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("a048d7f3-f1e5-4cac-b3ca-0731fcf542e7"); }
        }
    }
}
