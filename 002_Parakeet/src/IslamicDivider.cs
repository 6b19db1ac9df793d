/*
 * Splits one closed polyline into quad cells, one per vertex. Each cell runs from the previous
 * edge's midpoint to the vertex, then the next edge's midpoint, then the polyline's center point,
 * and back. With Mirror set, cells 1, 3, 5 and so on list the same corners in the opposite
 * direction, so neighbouring cells alternate.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Parakeet.Properties;
using Rhino.Geometry;
using System.Drawing;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class IslamicDivider : GH_Component
    {
        public IslamicDivider()
          : base("Mirrored Subdivide Quad", "QuadSubM", "Subdivides Closed Polygon into Quad Cells and mirrors the pieces alternately (Usefull for Generating Geometrical Patterns)", "Parakeet", "Curve")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base Polyline(s)", "B", "List of Closed Polylines (Cells) to Subdivide", GH_ParamAccess.item);
            pManager.AddBooleanParameter("Mirror?", "M", "Set 'true' to Mirror Subdivided Cells alternately ", GH_ParamAccess.item, true);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Subdivided Cells", "C", "Subdivided Cells", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var TC = new Time();
            if (!TC.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TC.GetMessage()); return; }

            Curve[] curve = new Curve[1];
            bool mirror = true;

            if (!DA.GetData(0, ref curve[0])) return;
            if (!DA.GetData(1, ref mirror)) return;

            Polyline pl = new Polyline();
            // Input that is not a polyline stops here with a warning and no output.
            if (!curve[0].TryGetPolyline(out pl))
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                return;
            }
            DA.SetDataList(0, LsPL(curve[0], mirror));

        }

        /// <summary>
        /// Returns one closed five-point polyline per vertex; y chooses the alternating reversed
        /// order.
        /// </summary>
        public List<Polyline> LsPL(Curve crv, bool y)
        {
            crv.TryGetPolyline(out Polyline pl);

            Point3d cp = pl.CenterPoint();

            List<Line> lnSemg = new List<Line>();
            List<Point3d> cnPts = new List<Point3d>();
            List<Point3d> SQPL = new List<Point3d>();

            lnSemg.AddRange(pl.GetSegments());
            // With the first segment repeated at the end, index Count - 2 is the last real
            // segment, the edge entering vertex 0.
            lnSemg.Add(lnSemg[0]);

            List<Polyline> polylines = new List<Polyline>();
            // The Greville points of the degree-1 NURBS form are the polyline's vertices, closing
            // point included. A square gives 5 points, so the loops below stop at index 3.
            cnPts.AddRange(pl.ToNurbsCurve().GrevillePoints());

            if (y == false)
            {
                // Cell 0 is built separately because its previous edge is the last one. pts[4]
                // repeats pts[0] to close every cell.
                Point3d[] pts = new Point3d[5];
                pts[0] = lnSemg[lnSemg.Count - 2].PointAt(0.5);
                pts[1] = cnPts[0];
                pts[2] = lnSemg[0].PointAt(0.5);
                pts[3] = cp;
                pts[4] = lnSemg[lnSemg.Count - 2].PointAt(0.5);
                polylines.Add(new Polyline(pts));


                // Vertex i takes the midpoints of edge i - 1 (entering) and edge i (leaving). A
                // square yields cells for vertices 0 to 3, four in all.
                for (int i = 1; i < cnPts.Count - 1; i++)
                {

                    pts[0] = lnSemg[i - 1].PointAt(0.5);
                    pts[1] = cnPts[i];
                    pts[2] = lnSemg[i].PointAt(0.5);
                    pts[3] = cp;
                    pts[4] = lnSemg[i - 1].PointAt(0.5);
                    polylines.Add(new Polyline(pts));
                }
            }
            else
            {
                Point3d[] pts = new Point3d[5];
                pts[0] = lnSemg[lnSemg.Count - 2].PointAt(0.5);
                pts[1] = cnPts[0];
                pts[2] = lnSemg[0].PointAt(0.5);
                pts[3] = cp;
                pts[4] = lnSemg[lnSemg.Count - 2].PointAt(0.5);
                polylines.Add(new Polyline(pts));


                for (int i = 1; i < cnPts.Count - 1; i++)
                {
                    // Cell 0 and even i keep the order midpoint, vertex, next midpoint, center.
                    // Odd i fill the array from the end, which traverses the same cell the other
                    // way round.
                    if (i % 2 == 0)
                    {
                        pts[0] = lnSemg[i - 1].PointAt(0.5);
                        pts[1] = cnPts[i];
                        pts[2] = lnSemg[i].PointAt(0.5);
                        pts[3] = cp;
                        pts[4] = lnSemg[i - 1].PointAt(0.5);
                        polylines.Add(new Polyline(pts));
                    }
                    else
                    {

                        pts[4] = lnSemg[i - 1].PointAt(0.5);
                        pts[3] = cnPts[i];
                        pts[2] = lnSemg[i].PointAt(0.5);
                        pts[1] = cp;
                        pts[0] = lnSemg[i - 1].PointAt(0.5);
                        polylines.Add(new Polyline(pts));
                    }
                }
            }
            return polylines;
        }
        protected override Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.ISLDIVIDER_2;
            }
        }

        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }

        public override Guid ComponentGuid
        {
            get { return new Guid("304efb81-2ac4-48ef-b8fb-125de386ca7d"); }
        }
    }
}
