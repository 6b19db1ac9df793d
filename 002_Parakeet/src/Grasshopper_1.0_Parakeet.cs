/*
 * Builds a crack-like line pattern from a base curve and a set of points, all in a plane fitted
 * through the points. The base curve is split at mid-domain into two halves, and each half is
 * extended by the points' bounding-box diagonal and moved so it starts on a point, which gives two
 * rays per point. CurveTriming cuts each ray at its first qualifying crossing with another ray,
 * then passes the result to UnExtendedCurves, which re-extends free ends. TrimWithBndry then keeps
 * only the pieces inside an offset rectangle around the points. The plane, the boundary curve and
 * the diagonal length are computed once in SolveInstance and passed to these helpers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Accord.Collections;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class GilbertTesselationC : GH_Component
    {
        public GilbertTesselationC() : base("Gilbert Tesselation C", "GilbertC",
            "Generates a Pattern Based on a re-envision of Gilbert Tessellation.\n \nShared under Attribution-NonCommercial license (CC BY-NC), Contact Support Email for Commercial use",
            "Parakeet", "Pattern Generation")
        { }
        /// <summary>
        /// The default input is a 5×5 grid of integer points from (0,0,0) to (4,4,0), because both
        /// loops include 4, giving 25 points.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            var points = new List<Point3d>();
            for (int i = 0; i <= 4; i++)
            {
                for (int j = 0; j <= 4; j++)
                {
                    points.Add(new Point3d(i, j, 0));
                }
            }
            pManager.AddPointParameter("Points", "P", "Point for Gilbert Tesselation", GH_ParamAccess.list, points);
            pManager.AddCurveParameter("Curve", "Crv", "Base Curve", GH_ParamAccess.item);
            pManager.AddNumberParameter("Offset", "RO", "Bounding Rectangle Offset", GH_ParamAccess.item, 0.5);
            // Hides the preview of the Points input only; its data is still used.
            pManager.HideParameter(0);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "GP", "Gilbert Tesselation Pattern", GH_ParamAccess.list);
            pManager.AddCurveParameter("Boundary", "B", "Bounding Rectangle", GH_ParamAccess.item);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Check Time limit and if expires active 'return'
            ArabesquePattern.Time TimeLimit = new ArabesquePattern.Time();
            // When this check fails, the component shows the returned message and sets no outputs.
            if (!TimeLimit.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TimeLimit.GetMessage());
                return;
            }
            List<Point3d> Points = new List<Point3d>();
            // These defaults are only placeholders, because each of the GetData calls below
            // returns early when its input is missing.
            double Offset = 1;
            Interval UnitInterval = new Interval(0, 1);
            Curve BaseCurve = new Line(new Point3d(0,0,0), new Point3d(1, 0, 0)).ToNurbsCurve();
            if (!DA.GetDataList(0, Points))
            {
                return;
            }
            if (!DA.GetData(1, ref BaseCurve))
            {
                return;
            }
            if (!DA.GetData(2, ref Offset))
            {
                return;
            }
            // A single point produces no output, because no plane or rectangle can be built from
            // it.
            if (Points.Count > 1)
            {
                // A closed circle is rebuilt with 4 control points of degree 2, reparameterised to
                // 0..1 and trimmed to 0..0.999, which opens it just short of its seam. It is then
                // re-interpolated through the Greville points, so the mid-domain split below works
                // on an open curve.
                if(BaseCurve.IsCircle())
                {
                    Curve baseCurve = BaseCurve.DuplicateCurve();
                    baseCurve.Rebuild(4, 2, true);
                    baseCurve.Domain = new Interval(0, 1);
                    Curve curvetrim = baseCurve.Trim(0, 0.999);
                    Curve interpolatedCurve = Curve.CreateInterpolatedCurve(curvetrim.ToNurbsCurve().GrevillePoints(), 3);
                    BaseCurve = interpolatedCurve;
                }
                // Offsets below 0.01 are raised to 0.1, not to 0.01; for example, 0.005 becomes
                // 0.1.
                if (Offset < 0.01)
                {
                    Offset = 0.1;
                }

                Polyline p_line = new Polyline(Points);
                // The plane comes from the polyline through the points in input order, and every
                // point is then projected onto it.
                Plane l_ClosestPlane; p_line.ToNurbsCurve().TryGetPlane(out l_ClosestPlane);
                var l_ProjectedPointList = new List<Point3d>();
                foreach (Point3d l_P in Points)
                {
                    l_ProjectedPointList.Add(l_ClosestPlane.ClosestPoint(l_P));
                }
                // The box is world-axis aligned and built from the unprojected points, so its
                // corners are projected onto the plane before use.
                BoundingBox boundary = p_line.BoundingBox;
                List<Point3d> corners = new List<Point3d>();
                List<Point3d> cornersSortedbyAngle = new List<Point3d>();
                List<Point3d> rectPoints = new List<Point3d>();
                // The set drops corners that coincide after projection; for points on z=0, the
                // box's 8 corners collapse to 4.
                HashSet<Point3d> lstNORep = new HashSet<Point3d>();

                corners.AddRange(boundary.GetCorners());
                foreach (Point3d pts in corners)
                {
                    lstNORep.Add(l_ClosestPlane.ClosestPoint(pts));
                }
                rectPoints.AddRange(lstNORep);
                // The corners are ordered by their angle around the box centre, measured in the
                // plane from the first corner (angle 0). Array.Sort reorders the corner array in
                // step with the angle keys, so the polyline walks around the rectangle instead of
                // crossing it.
                var baseVector = rectPoints[0] - boundary.Center;
                var angleDefinedBycorners = new List<double>();
                foreach (Point3d c in rectPoints)
                {
                    angleDefinedBycorners.Add(Vector3d.VectorAngle(baseVector, c - boundary.Center, l_ClosestPlane));
                }
                var anglearray = angleDefinedBycorners.ToArray();
                var rectPointsarray = rectPoints.ToArray();
                Array.Sort(anglearray, rectPointsarray);
                cornersSortedbyAngle.AddRange(rectPointsarray);
                // Repeating the first corner closes the polyline so it can be offset as a loop.
                cornersSortedbyAngle.Add(cornersSortedbyAngle[0]);
                Curve[] boundaryOffsets = new PolylineCurve(cornersSortedbyAngle).Offset(new Plane(l_ClosestPlane.Origin, l_ClosestPlane.ZAxis), Offset, 0.01, CurveOffsetCornerStyle.Sharp);
                // Collinear points give a degenerate rectangle, and the offset then returns
                // nothing.
                if (boundaryOffsets == null || boundaryOffsets.Length == 0)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Points do not span an area, so no bounding rectangle can be built.");
                    return;
                }
                Curve boundaryCrv = boundaryOffsets[0];
                // The diagonal is used as the extension length, so each ray can reach across the
                // whole point spread.
                double dgo = boundary.Diagonal.Length;
                List<Curve> gridlines = new List<Curve>();
                List<double> UnExtendedCurvesIndices = new List<double>();
                Transform pj = Transform.PlanarProjection(l_ClosestPlane);
                // The base curve is duplicated before projection so the input geometry itself is
                // not transformed.
                BaseCurve = BaseCurve.DuplicateCurve();
                BaseCurve.Transform(pj);
                // For each point, the domain is reset to 0..1 so that 0.5 splits the curve at
                // mid-parameter, not at mid-length. The first half is reversed so that it also
                // starts at the split point. Each half is extended by dgo and translated from its
                // start to the projected point, so every point emits two rays in opposite
                // directions; for example, 25 points give 50 rays.
                for (int i = 0; i < l_ProjectedPointList.Count; i++)
                {
                    // Trim Location
                    BaseCurve.Domain = new Interval(0, 1);
                    Curve newCrv = BaseCurve.DuplicateCurve();
                    newCrv = newCrv.Trim(0, 0.5);
                    newCrv.Reverse();
                    Curve newCrv1 = newCrv.Extend(CurveEnd.End, dgo, CurveExtensionStyle.Smooth);
                    Curve newCrv2 = newCrv1.DuplicateCurve();
                    newCrv2.Translate(l_ProjectedPointList[i] - newCrv.PointAtStart);
                    gridlines.Add(newCrv2);
                    Curve newCrv3 = BaseCurve.DuplicateCurve();
                    newCrv3 = newCrv3.Trim(0.5, 1);
                    Curve newCrv4 = newCrv3.Extend(CurveEnd.End, dgo, CurveExtensionStyle.Smooth);
                    Curve newCrv5 = newCrv4.DuplicateCurve();
                    newCrv5.Translate(l_ProjectedPointList[i] - newCrv3.PointAtStart);
                    gridlines.Add(newCrv5);
                }

                List<Curve> gridlines2 = new List<Curve>();
                // The rays are modified in place. The 0..1 domain lets CurveTriming compare
                // intersection parameters across different curves.
                foreach (Curve h in gridlines)
                {
                    Interval I = new Interval(0, 1);
                    h.Domain = I;
                    gridlines2.Add(h);
                }
                List<Curve> FinalOutput = new List<Curve>();
                // The order matters: rays are first cut against each other and re-extended, and
                // only then clipped by the boundary.
                FinalOutput.AddRange(TrimWithBndry(CurveTriming(gridlines2, dgo), boundaryCrv, l_ClosestPlane));

                DA.SetDataList(0, FinalOutput);
                DA.SetData(1, boundaryCrv);
            }
        }


        /// <summary>
        /// Splits each curve at its crossings with the boundary and keeps a piece only if its
        /// midpoint lies inside the boundary in the given plane. For example, crossings at 0.3 and
        /// 0.005 give the split list 0, 0.3, 1: the 0.005 crossing is dropped as lying within 0.01
        /// of an end, so no sliver piece is made. A curve with no crossing is kept whole only if
        /// its midpoint is inside. Each input curve's domain is reset to 0..1 in place.
        /// </summary>
        private List<Curve> TrimWithBndry(List<Curve> LstLn2, Curve Boundry, Plane ple)
        {
            List<Curve> LstLn = new List<Curve>();
            List<double> SplitedVal = new List<double>();
            foreach (var X in LstLn2)
            {
                X.Domain = new Interval(0, 1);
                // Intersections use 0.1 tolerances, which are looser than the 0.01 containment
                // tolerance below.
                Rhino.Geometry.Intersect.CurveIntersections Intersections = Rhino.Geometry.Intersect.Intersection.CurveCurve(Boundry, X, 0.1, 0.1);
                if ((Intersections != null) && Intersections.Count > 0)
                {
                    SplitedVal.Add(0);
                    foreach (var r in Intersections)
                    {
                        if (r.ParameterB > 0.01 && r.ParameterB < 0.99)
                            SplitedVal.Add(r.ParameterB);
                    }
                    SplitedVal.Add(1);
                    double[] tosS = SplitedVal.ToArray();
                    Array.Sort(tosS);
                    SplitedVal.Clear();
                    SplitedVal.AddRange(tosS);
                    for (int i = 0; i < SplitedVal.Count - 1; i++)
                    {
                        Curve xg = X.Trim(SplitedVal[i], SplitedVal[i + 1]);
                        xg.Domain = new Interval(0, 1);
                        if (Boundry.Contains(xg.PointAt(0.5), ple, 0.01) == PointContainment.Inside)
                            LstLn.Add(xg);
                    }
                    SplitedVal.Clear();
                }
                else
                {
                    if (Boundry.Contains(X.PointAt(0.5), ple, 0.01) == PointContainment.Inside)
                        LstLn.Add(X);
                }
            }
            return LstLn;
        }

        /// <summary>
        /// LstLn1 holds the trimmed curves and X the untrimmed ones, matched by index. A curve
        /// whose length changed in trimming, but whose end no longer touches any other trimmed
        /// curve within 0.01, is extended by ExtD and cut at its first crossing beyond its old end.
        /// If nothing is crossed, it is replaced by its untrimmed original. Curves that were not
        /// shortened, or whose end still touches another curve, pass through unchanged, so the
        /// output keeps the input count and order.
        /// </summary>
        private List<Curve> UnExtendedCurves(List<Curve> LstLn1, List<Curve> X, double ExtD)
        {
            List<Curve> LstLn = new List<Curve>();
            List<double> SimilarConditionIndices = new List<double>();
            List<double> Trimmerindices = new List<double>();
            for (int i = 0; i < LstLn1.Count; i++)
            {
                // Lengths are compared exactly, so any change from trimming counts as shortened.
                if (X[i].GetLength() != LstLn1[i].GetLength())
                {
                    for (int s = 0; s < LstLn1.Count; s++)
                    {
                        if (i != s)
                        {
                            double parammm = 0;
                            LstLn1[s].ClosestPoint(LstLn1[i].PointAtEnd, out parammm);
                            double dg = LstLn1[s].PointAt(parammm).DistanceTo(LstLn1[i].PointAtEnd);
                            SimilarConditionIndices.Add(dg);
                        }
                    }
                    // After sorting, ary1[0] is the smallest distance from this curve's end to any
                    // other curve.
                    double[] ary1 = SimilarConditionIndices.ToArray();
                    Array.Sort(ary1);
                    SimilarConditionIndices.Clear();
                    if (ary1[0] > 0.01)
                    {
                        Curve ExtendedCurve = LstLn1[i].Extend(CurveEnd.End, ExtD, CurveExtensionStyle.Smooth);
                        double ParamtrX;
                        // ParamtrX is the old end's parameter on the extended curve, so only
                        // crossings beyond it are used as cut points.
                        ExtendedCurve.ClosestPoint(LstLn1[i].PointAtEnd, out ParamtrX);

                        for (int f = 0; f < LstLn1.Count; f++)
                        {
                            if (i != f)
                            {
                                if (Rhino.Geometry.Intersect.Intersection.CurveCurve(ExtendedCurve, LstLn1[f], 0.001, 0.001).Count > 0)
                                {
                                    Rhino.Geometry.Intersect.CurveIntersections Inter = Rhino.Geometry.Intersect.Intersection.CurveCurve(ExtendedCurve, LstLn1[f], 0.001, 0.001);
                                    for (int ys = 0; ys < Inter.Count; ys++)
                                    {
                                        if (Inter[ys].ParameterA > ParamtrX)
                                            Trimmerindices.Add(Inter[ys].ParameterA);
                                    }
                                }
                            }
                        }
                        if (Trimmerindices.Count > 0)
                        {
                            double[] Trimmerindicesarray = Trimmerindices.ToArray();
                            Array.Sort(Trimmerindicesarray);
                            Curve Trimmedone = ExtendedCurve.Trim(0, Trimmerindicesarray[0]);
                            LstLn.Add(Trimmedone);
                            Trimmerindices.Clear();
                        }
                        else
                            LstLn.Add(X[i]);
                    }
                    else
                        LstLn.Add(LstLn1[i]);
                }
                else
                    LstLn.Add(LstLn1[i]);
            }
            return LstLn;
        }

        /// <summary>
        /// For each curve i, collects the parameters on i where it crosses another curve f at a
        /// point farther along i than along f, and trims i at the smallest of these. For example,
        /// crossing parameters A=0.6 on i and B=0.3 on f cut i at 0.6, while seen from f (A=0.3,
        /// B=0.6) the same crossing is skipped. A pair with no crossing adds 1, so a curve that is
        /// never cut keeps 0..1. Rays from the same point meet at parameter 0 on both and are
        /// ignored.
        /// </summary>
        private List<Curve> CurveTriming(List<Curve> X, double ExtD)
        {
            List<Curve> LstLn = new List<Curve>();
            List<Curve> normalized = new List<Curve>();
            List<Curve> untrimmed = new List<Curve>();
            List<double> Trimmerindices = new List<double>();
            for (int i = 0; i < X.Count; i++)
            {
                for (int f = 0; f < X.Count; f++)
                {
                    if (i != f)
                    {
                        if (Rhino.Geometry.Intersect.Intersection.CurveCurve(X[i], X[f], 0.001, 0.001).Count > 0)
                        {
                            Rhino.Geometry.Intersect.CurveIntersections Inter = Rhino.Geometry.Intersect.Intersection.CurveCurve(X[i], X[f], 0.001, 0.001);
                            for (int ys = 0; ys < Inter.Count; ys++)
                            {
                                if (Inter[ys].ParameterA > Inter[ys].ParameterB)
                                    Trimmerindices.Add(Inter[ys].ParameterA);
                            }
                        }
                        else
                            {
                                Trimmerindices.Add(1);
                            }
                    }
                }
                if (Trimmerindices.Count == 0)
                    Trimmerindices.Add(1);
                double[] Trimmerindicesarray = Trimmerindices.ToArray();
                Array.Sort(Trimmerindicesarray);
                Curve Trimmedone = X[i].Trim(0, Trimmerindicesarray[0]);
                // A curve whose trim returns null is dropped from both lists, which keeps the
                // trimmed and untrimmed lists aligned by index for UnExtendedCurves.
                if (Trimmedone != null)
                {
                    LstLn.Add(Trimmedone);
                    untrimmed.Add(X[i]);
                }
                Trimmerindices.Clear();

            }
            normalized.AddRange(UnExtendedCurves(LstLn, untrimmed, ExtD));
            return normalized;
        }
        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        protected override System.Drawing.Bitmap Icon => Properties.Resources.Gill_C;

        /// <summary>
        /// This GUID identifies the component in saved definitions, so it must stay fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("384a5df1-756c-4e29-87bc-aea3efb41598");
    }
}
