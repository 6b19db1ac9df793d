/*
 * Builds a kaleidoscope pattern from the input curves. The curves are reduced to pieces, and a
 * working plane and a wedge-shaped triangle are derived from those pieces. Only the pieces lying
 * inside the wedge are kept. Those pieces are then copied around the base plane's origin, with a
 * direct copy and a mirrored copy on each ray, so the wedges tile the full circle. Nothing is
 * output unless there are at least two pieces.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino;
using Grasshopper.Kernel.Data;
using System.Drawing;
using Parakeet.Properties;
using static Parakeet.ArabesquePattern;
using Rhino.Geometry.Intersect;

namespace Parakeet
{
    public class Kelidoscope : GH_Component
    {

        public Kelidoscope() : base("Kelidoscope", "Kelidoscope", "Generates a Pattern based on ‘kaleidoscope’ Mechanism.\n \n" +
            "Shared under Attribution-NonCommercial license (CC BY-NC), Contact Support Email for Commercial use", "Parakeet", "Pattern Generation")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("BasePlane", "P", "Base Plane", GH_ParamAccess.item, Plane.WorldXY);
            pManager.AddCurveParameter("Curves", "Crs", "List of Curves (and Polylines) to Form the Pattern with", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Count", "Cn", "Number of Divisions in Polar Direction", GH_ParamAccess.item, 6);
            pManager.AddNumberParameter("Angle", "A", "Angle", GH_ParamAccess.item, 0.01);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("K-Pattern", "KP", "Kelidoscope Pattern", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var TC = new Time();
            if (!TC.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TC.GetMessage()); return; }

            Plane bp = Plane.WorldXY;
            int divitr = 6;
            double angle = 1.0;
            List<Curve> curves = new List<Curve>();

            if (!DA.GetData(0, ref bp)) return;
            if (!DA.GetDataList(1, curves)) return;
            if (!DA.GetData(2, ref divitr)) return;
            if (!DA.GetData(3, ref angle)) return;

            List<Curve> CL = new List<Curve>();
            // Linear curves are kept whole; any other curve is replaced by the segments
            // DuplicateSegments returns for its NURBS form.
            foreach (Curve crv in curves) { if (crv.IsLinear()) CL.Add(crv); else CL.AddRange(crv.ToNurbsCurve().DuplicateSegments()); }
            List<Curve> crvlist = new List<Curve>();
            // Count is raised to at least 2 and then doubled into the wedge count, so Count 6
            // gives 12 wedges of 30°.
            if (divitr < 2) divitr = 2;
            divitr = 2 * divitr;

            if (CL.Count > 1)
            {
                Curve crv1 = CL[0].DuplicateCurve();
                Curve crv2 = CL[1].DuplicateCurve();
                crv1.Domain = new Interval(0, 1);
                crv2.Domain = new Interval(0, 1);

                // The working plane passes through points at 10% and 90% along the first piece and
                // 90% along the second, then turns by Angle in radians about its normal.
                Plane pl = new Plane(crv1.PointAt(0.1), crv1.PointAt(0.9), crv2.PointAt(0.9));
                pl.Rotate(angle, pl.ZAxis);
                // The box is taken in the working plane's coordinates, so the wedge is built in
                // that local frame and moved to world space afterwards.
                BoundingBox bbox = CL[0].GetBoundingBox(pl);

                for (int i = 1; i < CL.Count; i++)
                {
                    bbox.Union(CL[i].GetBoundingBox(pl));
                }

                // Corners 0 and 1 lie on one side of the box's bottom face, and 2 and 3 on the
                // opposite side. pt1 and pt2 are the midpoints of those two sides.
                Point3d c1 = bbox.GetCorners()[0];
                Point3d c2 = bbox.GetCorners()[1];
                Point3d c3 = bbox.GetCorners()[2];
                Point3d c4 = bbox.GetCorners()[3];
                Point3d[] cols = new Point3d[4];
                Line ln = new Line(c1, c2);
                Point3d pt1 = Av(c1, c2, 0.5);
                Point3d pt2 = Av(c3, c4, 0.5);

                // vec runs from pt2 back to pt1 along the wedge's axis. ang is half the wedge
                // angle, π/12 for 12 wedges.
                Vector3d vec = pt1 - pt2;
                double ang = Math.PI / divitr;
                Vector3d vcL = vec;
                Vector3d vcR = vec;
                // Two rays turned ±half-angle from the axis, about the working plane's own Z, are
                // met with the unbounded line of the far edge, giving the other two wedge corners.
                vcL.Rotate(-ang, Vector3d.ZAxis);
                vcR.Rotate(ang, Vector3d.ZAxis);
                Line RL = new Line(pt2, vcL, 1);
                Line LL = new Line(pt2, vcR, 1);
                double Rp; double Lp;
                // With finite set to false, both lines are unbounded, so the unit length of RL and
                // LL does not limit where they meet the edge.
                Intersection.LineLine(RL, ln, out Rp, out _, 0.01, false);
                Intersection.LineLine(LL, ln, out Lp, out _, 0.01, false);

                // Closed triangle listed as apex pt2, the vcL corner, the vcR corner, and apex
                // again.
                cols[0] = pt2;
                cols[1] = RL.PointAt(Rp);
                cols[2] = LL.PointAt(Lp);
                cols[3] = pt2;

                Curve pCrv = new Polyline(cols).ToNurbsCurve();
                // Maps the wedge from the plane's local coordinates into world space.
                Transform transform = Transform.PlaneToPlane(Plane.WorldXY, pl);
                Curve TrCrv = pCrv.DuplicateCurve();
                TrCrv.Transform(transform);
                double distcolcrv = cols[0].DistanceTo(cols[1]);

                List<double> DbL = new List<double>();
                List<Curve> segmentcurves = new List<Curve>();
                List<Curve> filteredcurves = new List<Curve>();


                for (int c = 0; c < CL.Count; c++)
                {
                    Curve crv = CL[c];
                    // Setting the domain to 0..1 first keeps the intersection parameters
                    // comparable with the 0 and 1 end values below.
                    crv.Domain = new Interval(0, 1);
                    CurveIntersections Cinter = Intersection.CurveCurve(crv, TrCrv, 0.01, 0.01);
                    if (Cinter.Count > 0)
                    {
                        foreach (IntersectionEvent inter in Cinter) DbL.Add(inter.ParameterA);
                        double[] array = DbL.ToArray();
                        Array.Sort(array);
                        DbL.Clear();
                        DbL = array.ToList<double>();

                        // The start 0 is added unless the first hit is within 0.05 of it. Because
                        // DbL[0] is then 0 or at most 0.05, the end 1 is always added.
                        if (DbL[0] > 0.05) DbL.Insert(0, 0);
                        if (DbL[0] < 0.95) DbL.Add(1);

                        for (int i = 0; i < DbL.Count - 1; i++)
                        {
                            // Each span between consecutive parameters is kept only if its
                            // midpoint tests inside the wedge in the working plane.
                            Curve SCrv = crv.Trim(DbL[i], DbL[i + 1]);
                            if (SCrv != null)
                            {
                                SCrv.Domain = new Interval(0, 1);
                                if (TrCrv.Contains(SCrv.PointAt(0.5), pl, 0.01) == PointContainment.Inside) filteredcurves.Add(SCrv);
                            }

                        }

                        DbL.Clear();
                    }
                    else
                    {
                        // A curve that never crosses the wedge is kept whole or dropped, depending
                        // on its midpoint.
                        if (TrCrv.Contains(crv.PointAt(0.5), pl, 0.01) == PointContainment.Inside) filteredcurves.Add(crv);
                    }
                }

                Curve distcrv = new Circle(bp, distcolcrv).ToNurbsCurve();
                List<Point3d> pts = new List<Point3d>();
                pts.Add(bp.Origin);
                // After the origin come points on the unit circle at odd multiples of π/divitr.
                // For divitr 12 these are at 15°, 45° … 345°, giving 13 entries.
                for (int a = 1; a <= divitr * 2; a += 2)
                {
                    Transform tr = Transform.Rotation((Math.PI / divitr) * a, bp.ZAxis, bp.Origin);
                    Point3d pt = bp.Origin + bp.XAxis;
                    pt.Transform(tr);
                    pts.Add(pt);
                }

                // Each odd i and the even i after it aim at the same point, pts[i+1]. For Count 6,
                // only the six rays toward pts[2], pts[4] … pts[12], 60° apart, are used.
                for (int i = 1; i < pts.Count; i++)
                {
                    if (i % 2 == 0)
                    {
                        foreach (Curve cr in filteredcurves)
                        {
                            // plane1 sits at the wedge apex with X along the wedge's first side.
                            // plane2 puts that side on the ray, so the copy opens to one side of
                            // it.
                            Point3d ps = TrCrv.ToNurbsCurve().GrevillePoints()[0];
                            Vector3d v1 = TrCrv.ToNurbsCurve().GrevillePoints()[1] - ps;
                            Vector3d v2 = v1;
                            v2.Rotate(Math.PI / 2, pl.ZAxis);
                            Plane plane1 = new Plane(ps, v1, v2);
                            Point3d c = bp.Origin;
                            Vector3d v3 = pts[i] - c;
                            Vector3d v4 = v3;
                            v4.Rotate(Math.PI / 2, bp.ZAxis);
                            Plane plane2 = new Plane(c, v3, v4);
                            Transform tr = Transform.PlaneToPlane(plane1, plane2);
                            Curve newc = cr.DuplicateCurve();
                            newc.Transform(tr);
                            segmentcurves.Add(newc);
                        }
                    }
                    else
                    {
                        foreach (Curve cr in filteredcurves)
                        {
                            Point3d ps = TrCrv.ToNurbsCurve().GrevillePoints()[0];
                            Vector3d v1 = TrCrv.ToNurbsCurve().GrevillePoints()[1] - ps;
                            Vector3d v2 = v1;
                            v2.Rotate(Math.PI / 2, pl.ZAxis);
                            Plane plane1 = new Plane(ps, v1, v2);
                            Point3d c = bp.Origin;
                            Vector3d v4 = pts[i + 1] - c;
                            Vector3d v3 = v4;
                            // Turning the Y axis by -90° flips plane2's orientation. This copy is
                            // therefore the mirror image across the same ray and fills the wedge
                            // on the ray's other side.
                            v3.Rotate(-Math.PI / 2, bp.ZAxis);
                            Plane plane2 = new Plane(c, v4, v3); 
                            Transform tr = Transform.PlaneToPlane(plane1, plane2);
                            Curve newc = cr.DuplicateCurve();
                            newc.Transform(tr);
                            segmentcurves.Add(newc);
                        }
                    }
                }
                DA.SetDataList(0, segmentcurves);
            }
        }
        /// <summary>
        /// Weighted blend of two points: f = 0.5 gives the midpoint, f = 1 returns p1 and f = 0
        /// returns p2.
        /// </summary>
        public Point3d Av(Point3d p1, Point3d p2, double f)
        {
            Point3d result = p1 * f + p2 * (1 - f);
            return result;
        }
        public override GH_Exposure Exposure { get { return GH_Exposure.quarternary; } }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.keli_2_B;
            }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("f95d5798-efa0-423d-a44c-7f63e5edc49e"); }
        }
    }
}
