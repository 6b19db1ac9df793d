/*
 * Builds a dual network from a set of polygons. Each input curve that reads as a polyline
 * contributes its vertices, which are the Greville points of its degree-1 NURBS form. For each
 * distinct vertex, the centre points of all polygons passing through it are ordered by angle
 * around that vertex and joined into a closed polyline. Vertices touched by fewer than three
 * polygons produce no output.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.Collections;
using GH_IO;
using GH_IO.Serialization;
using Grasshopper.Kernel.Parameters.Hints;
using Grasshopper.Kernel.Parameters;
using Parakeet;


namespace Parakeet
{
    public class DualGraph : GH_Component
    {
        public DualGraph() : base("Dual Garph", "Dual", "Generates the Dual graph for a List of Polygons", "Parakeet", "Curve")
        {

        }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Polygons", "P", "Input Polygons", GH_ParamAccess.list);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Dual Graph", "D", "Dual graph as polygones", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time instant = new ArabesquePattern.Time();

            // If the check through ArabesquePattern.Time fails, its message is shown as a warning
            // and nothing is output.
            if (!instant.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, instant.GetMessage());
                return;
            }

            List<Curve> RDE = new List<Curve>();
            List<Curve> curves = new List<Curve>();

            if (!DA.GetDataList(0, curves)) return;

            List<Polyline> curves_polyline = new List<Polyline>();

            foreach (Curve curve in curves)
            {
                Polyline polyline_from_curve;
                // Only curves that can be read as a polyline are added; other curves are skipped.
                if (curve.TryGetPolyline(out polyline_from_curve))
                {
                    curves_polyline.Add(polyline_from_curve);
                }
            }


            // The HashSet merges vertices with identical coordinates, such as the repeated
            // start/end point of a closed polygon and corners shared exactly by neighbouring
            // polygons; points that differ only by rounding stay separate.
            HashSet<Point3d> grevillepoints = new HashSet<Point3d>();

            foreach (Polyline polyline in curves_polyline)
            {
                foreach (Point3d point in polyline.ToNurbsCurve().GrevillePoints())
                {
                    grevillepoints.Add(point);
                }
            }

            foreach (Point3d gpoint in grevillepoints)
            {
                List<Point3d> hexagonpoints = new List<Point3d>();
                foreach (Polyline hexagon in curves_polyline)
                {
                    // A polygon counts as touching the vertex when its closest point lies within
                    // 1e-6 units (squared distance 1e-12), and its centre point is then collected.
                    if (gpoint.DistanceToSquared(hexagon.ClosestPoint(gpoint)) <= 0.000000000001)
                    {
                        hexagonpoints.Add(hexagon.CenterPoint());
                    }
                }
                // Plane P is fitted through the collected centres and gives the orientation for
                // the angles measured below.
                PolylineCurve C = new PolylineCurve(hexagonpoints);
                Plane P;
                C.TryGetPlane(out P);
                double[] angles = new double[hexagonpoints.Count];
                Point3d[] points = new Point3d[hexagonpoints.Count];

                for (int i = 0; i < hexagonpoints.Count; i++)
                {
                    // Each centre's angle is measured against the direction to the first centre,
                    // so the first centre gets angle 0.
                    angles[i] = Vector3d.VectorAngle(hexagonpoints[i] - gpoint, hexagonpoints[0] - gpoint, P);
                }

                points = hexagonpoints.ToArray();
                // Array.Sort with two arrays reorders the points by their angle keys, putting the
                // centres in order around the vertex.
                Array.Sort(angles, points);
                List<Point3d> dualpoints = new List<Point3d>();
                dualpoints.AddRange(points);
                dualpoints.Add(dualpoints[0]);
                // The first point is repeated to close the loop, so a count above 3 means at least
                // three centres. A vertex shared by three hexagons gives 3 centres and 4 points,
                // which makes a closed triangle; a point shared by only two polygons gives 3
                // points and is skipped.
                if (dualpoints.Count > 3) { RDE.Add(Curve.CreateControlPointCurve(dualpoints, 1)); }
                hexagonpoints.Clear();
                dualpoints.Clear();
            }
            DA.SetDataList(0, RDE);
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.Z_dual;
            }
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.primary; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("77ff3acb-a83e-439d-a59a-22200d946f9e"); }
        }
    }
}
