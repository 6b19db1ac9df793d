/*
 * Builds a Grasshopper component that lays out a patch of regular hexagons with edge length S on a
 * base plane and replaces every hexagon edge with a curve blended from one of three input curve
 * lists. SolveInstance first builds three hexagon templates and translates copies of them into
 * rows. It then scores each edge by the summed distance from the meta points to the edge's
 * midpoint and rescales those scores to 0..1. Each curve list is scaled so its chord is S, and
 * TweenCurve blends through the list by the edge's score. Edges 0 and 1 of a hexagon draw from C1,
 * edges 2 and 3 from C2, and edges 4 and 5 from C3. Each blended curve is mapped onto its edge
 * with a plane-to-plane transform, and the six curves of each hexagon are joined.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Accord.MachineLearning.Structures;
using Rhino.Collections;
using System.Windows.Forms;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// The class has no fields, so every solve rebuilds the grid, the scores and the curves from
    /// the current inputs alone.
    /// </summary>
    public class DfmPrq_escher_Hexagonal_A : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the DfmPrq_escher_Hexagonal_A class.
        /// </summary>
        public DfmPrq_escher_Hexagonal_A()
          : base("Meta Escher Hexagonal A", "MetaEscherHexA",
              "Generates a Heterogeneous Tiling (Deformation Parquet) of Custom Curves Based on a Hexagonal Grid [Best Known from Drawings of M.C.Escher (1898-1972)]",
              "Parakeet", "M.C.Escher Tilings")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, Plane.WorldXY);
            pManager.AddCurveParameter("#1 Curve(s)", "C1", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            pManager.AddCurveParameter("#2 Curve(s)", "C2", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            pManager.AddCurveParameter("#3 Curve(s)", "C3", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            // When nothing is connected, one meta point at the world origin is used, so the scores
            // then grow with distance from that origin.
            pManager.AddPointParameter("Meta Points", "MP", "Point(s) to manipulate Pattern-Metamorphosis (Similar to Attractor Points)", GH_ParamAccess.list, new List<Point3d> { new Point3d(0, 0, 0) });
            // Read into u, which is the column count. On odd rows the first column leaves out its
            // base hexagon, so rows do not all hold the same number of hexagons.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 3);
            // S is the hexagon edge length. It is also the chord length that every input curve and
            // every blended curve is scaled to, so that curve ends land exactly on the hexagon
            // corners.
            pManager.AddNumberParameter("Size", "S", "Size of Grid-Cells", GH_ParamAccess.item, 1.0);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Escherized! Network of Curves [Deformation Parquet]", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {

            var Time = new ArabesquePattern.Time();
            // When TimeChecking fails, the component reports the message as an error and produces
            // no output.
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Time.GetMessage());
                return;
            }

            //============INPUT================//
            Plane P = new Plane();
            List<Point3d> IP = new List<Point3d>();
            List<Curve> ICrv1 = new List<Curve>();
            List<Curve> ICrv2 = new List<Curve>();
            List<Curve> ICrv3 = new List<Curve>();
            // These starting values are replaced by the GetData calls below.
            int u = 5;
            int v = 5;
            double s = 1.0;
            // Each GetData call returns false when its input yields no value, and the solve then
            // ends with no output.
            if (!DA.GetData(0, ref P)) return;
            if (!DA.GetDataList(1, ICrv1)) return;
            if (!DA.GetDataList(2, ICrv2)) return;
            if (!DA.GetDataList(3, ICrv3)) return;
            if (!DA.GetDataList(4, IP)) return;
            if (!DA.GetData(5, ref u)) return;
            if (!DA.GetData(6, ref v)) return;
            if (!DA.GetData(7, ref s)) return;

            //==============Main=================//
            List<Curve> Crvs = new List<Curve>();
            // The first index is the row, the second is the column, and the third picks the
            // template (0 is the base hexagon, 1 and 2 are the translated copies). Slots that are
            // skipped stay unset. Only Pls, which holds the hexagons in creation order, is read
            // later.
            Polyline[,,] PlLs = new Polyline[v, u, 3]; 
            List<Polyline> Pls = new List<Polyline>();
            Polyline[] Pl = new Polyline[3];

            // The hexagon is walked corner by corner, each step turning 60 degrees. With s = 1, in
            // plane coordinates, the corners are (0,0), (1,0), (1.5,0.866), (1,1.732), (0,1.732)
            // and (-0.5,0.866), and pts[6] closes the loop. The result is a regular hexagon with a
            // flat bottom edge.
            Point3d[] pts;
            pts = new Point3d[7];
            pts[0] = P.Origin;
            pts[1] = P.XAxis * s + pts[0];
            Vector3d vec1 = P.XAxis;
            vec1.Rotate(Math.PI / 3, P.ZAxis);
            pts[2] = pts[1] + vec1 * s;
            Vector3d vec2 = P.XAxis;
            vec2.Rotate(2 * Math.PI / 3, P.ZAxis);
            pts[3] = pts[2] + vec2 * s;
            Vector3d vec3 = P.XAxis;
            vec3 = -1.0 * vec3;
            pts[4] = pts[3] + vec3 * s;
            Vector3d vec4 = vec3;
            vec4.Rotate(Math.PI / 3, P.ZAxis);
            pts[5] = pts[4] + vec4 * s;
            pts[6] = pts[0];
            Polyline p0 = new Polyline(pts);
            Pl[0] = p0;

            Point3d[] pt_Rhombus;
            pt_Rhombus = new Point3d[7];
            // Since cos 60° = 0.5, t is (1.5s, 0.866s). That moves the hexagon up and to the right
            // so that it shares the edge pts[2]-pts[3]. The corner list starts two corners further
            // on, so edge index l, which picks the curve list, falls on different sides than in
            // the base hexagon.
            Vector3d t = P.XAxis * s + s * P.YAxis * Math.Sin(Math.PI / 3) + s * P.XAxis * Math.Cos(Math.PI / 3);
            pt_Rhombus[0] = pts[2] + t;
            pt_Rhombus[1] = pts[3] + t;
            pt_Rhombus[2] = pts[4] + t;
            pt_Rhombus[3] = pts[5] + t;
            pt_Rhombus[4] = pts[0] + t;
            pt_Rhombus[5] = pts[1] + t;
            pt_Rhombus[6] = pts[2] + t;
            Polyline Pl_Rhom = new Polyline(pt_Rhombus);
            Pl[1] = Pl_Rhom;

            Point3d[] pt_Rhombus_X;
            pt_Rhombus_X = new Point3d[7];
            // tx is (1.5s, -0.866s), the neighbour below and to the right, which shares the edge
            // pts[1]-pts[2]. Its corner list starts four corners on, which rotates the edge
            // indices again.
            Vector3d tx = P.XAxis * s + s * P.YAxis * Math.Sin(-1 * (Math.PI / 3)) + s * P.XAxis * Math.Cos(Math.PI / 3);
            pt_Rhombus_X[0] = pts[4] + tx;
            pt_Rhombus_X[1] = pts[5] + tx;
            pt_Rhombus_X[2] = pts[0] + tx;
            pt_Rhombus_X[3] = pts[1] + tx;
            pt_Rhombus_X[4] = pts[2] + tx;
            pt_Rhombus_X[5] = pts[3] + tx;
            pt_Rhombus_X[6] = pts[4] + tx;
            Polyline Pl_Rhom_X = new Polyline(pt_Rhombus_X);
            Pl[2] = Pl_Rhom_X;

            double[,] Dist, Dist_norm;
            for (int j = 0; j < v; j++)
            {
                for (int k = 0; k < u; k++)
                {
                    if (j % 2 == 0)
                    {
                        // On even rows, columns are 3s apart and rows are 3·sin60·s ≈ 2.598s
                        // apart. For example, s = 1, j = 2, k = 1 gives a move of (3, 5.196). The
                        // last column leaves out the two neighbours, so the row ends on a base
                        // hexagon.
                        Vector3d Move = P.XAxis * 3.0 * k * s + 3.0 * P.YAxis * Math.Sin(Math.PI / 3) * j * s;
                        PlLs[j, k, 0] = Pl[0].Duplicate();
                        Transform T0 = Transform.Translation(Move);
                        PlLs[j, k, 0].Transform(T0);
                        Pls.Add(PlLs[j, k, 0]);
                        if (k != u - 1)
                        {
                            PlLs[j, k, 1] = Pl[1].Duplicate();
                            Transform T1 = Transform.Translation(Move);
                            PlLs[j, k, 1].Transform(T1);
                            Pls.Add(PlLs[j, k, 1]);
                            PlLs[j, k, 2] = Pl[2].Duplicate();
                            Transform T2 = Transform.Translation(Move);
                            PlLs[j, k, 2].Transform(T2);
                            Pls.Add(PlLs[j, k, 2]);
                        }
                    }
                    if (j % 2 == 1)
                    {
                        // Odd rows are shifted back by 1.5s. The first column therefore leaves out
                        // its base hexagon, which would stick out past the left side, and keeps
                        // only the two neighbours.
                        Vector3d Move = P.XAxis * 3.0 * k * s + 3.0 * P.YAxis * Math.Sin(Math.PI / 3) * j * s - P.XAxis * 1.5 * s;
                        if (k != 0)
                        {
                            PlLs[j, k, 0] = Pl[0].Duplicate();
                            Transform T0 = Transform.Translation(Move);
                            PlLs[j, k, 0].Transform(T0);
                            Pls.Add(PlLs[j, k, 0]);
                        }
                        PlLs[j, k, 1] = Pl[1].Duplicate();
                        Transform T1 = Transform.Translation(Move);
                        PlLs[j, k, 1].Transform(T1);
                        Pls.Add(PlLs[j, k, 1]);
                        PlLs[j, k, 2] = Pl[2].Duplicate();
                        Transform T2 = Transform.Translation(Move);
                        PlLs[j, k, 2].Transform(T2);
                        Pls.Add(PlLs[j, k, 2]);
                    }
                }
            }

            // This guard keeps the distance sums below from being all zero when the point list is
            // empty.
            if (IP.Count < 1) { IP.Add(new Point3d(0, 0, 0)); }

            // Each edge score is the sum of the distances from every meta point to the edge's
            // midpoint. For example, two points at distances 1 and 3 give 4. Row i of Dist lines
            // up with Pls[i], and column l lines up with segment l.
            Dist = new double[Pls.Count, 6];
            Dist_norm = new double[Pls.Count, 6];
            for (int i = 0; i < Pls.Count; i++)
            {
                for (int l = 0; l < 6; l++)
                {
                    double L = 0.0;
                    foreach (Point3d mp in IP)
                    {
                        L = L + mp.DistanceTo(Pls[i].GetSegments()[l].PointAt(0.5));
                    }
                    Dist[i, l] = L;
                }
            }
            // The minimum and maximum are taken over all edges of all hexagons, so the 0..1 range
            // spans the whole patch.
            double max = Dist[0, 0];
            double min = Dist[0, 0];
            for (int i = 0; i < Pls.Count; i++)
            {
                for (int l = 0; l < 6; l++)
                {
                    if (Dist[i, l] > max) { max = Dist[i, l]; }
                    if (Dist[i, l] < min) { min = Dist[i, l]; }
                }
            }
            double Diff = max - min;
            for (int i = 0; i < Pls.Count; i++)
            {
                for (int l = 0; l < 6; l++)
                {
                    // Rescales the sums so the nearest edge gets 0 and the farthest gets 1. For
                    // example, with min 2 and max 6, a sum of 3 maps to 0.25. That value is the
                    // tween parameter for the edge. When every sum is equal, every edge takes 0.
                    Dist_norm[i, l] = max == min ? 0 : (Dist[i, l] - min) / (max - min);
                }
            }


            // Output is set only inside this branch, so the component outputs nothing unless all
            // three lists hold at least one curve.
            if (ICrv1.Count > 0 && ICrv2.Count > 0 && ICrv3.Count > 0)
            {
                List<Curve> ICurve = new List<Curve>();
                List<Curve> ICurve2 = new List<Curve>();
                // A single curve is listed twice so that TweenCurve has two curves to blend
                // between. Both entries are the same curve, so every score gives the same shape.
                if (ICrv1.Count == 1) { ICrv1.Add(ICrv1[0]); }
                if (ICrv2.Count == 1) { ICrv2.Add(ICrv2[0]); }
                if (ICrv3.Count == 1) { ICrv3.Add(ICrv3[0]); }

                List<Line> Segs_10 = new List<Line>();
                Segs_10.AddRange(Pls[0].GetSegments().ToList());


                //Uniformed-Curves(1-LineDistance between Immediate Greville Points==Length of Grid)
                List<Curve> Grev_ext0 = new List<Curve>();
                List<Curve> Grev_ext1 = new List<Curve>();
                List<Curve> Grev_ext2 = new List<Curve>();
                foreach (Curve ic in ICrv1)
                {
                    Curve[] cnv = new Curve[2];
                    // For a degree-1 curve the Greville points are the control points, so a count
                    // of 3 means a two-segment polyline. The added midpoint B splits the first
                    // segment and leaves the shape unchanged. It gives the curve three segments,
                    // so TweenCurve, which collects only the ends of segments that touch neither
                    // curve end, picks up B and C.
                    if (ic.Degree == 1 && ic.ToNurbsCurve().GrevillePoints().Count == 3)
                    {
                        Point3d A = ic.ToNurbsCurve().GrevillePoints()[0];
                        Point3d B = (ic.ToNurbsCurve().GrevillePoints()[0] + ic.ToNurbsCurve().GrevillePoints()[1]) / 2.0;
                        Point3d C = ic.ToNurbsCurve().GrevillePoints()[1];
                        Point3d D = ic.ToNurbsCurve().GrevillePoints()[2];
                        List<Point3d> pts_frm_grev = new List<Point3d> { A, B, C, D };
                        PolylineCurve pl_frm_grev = new PolylineCurve(pts_frm_grev);
                        cnv[0] = pl_frm_grev.ToNurbsCurve();
                    }
                    else
                    {
                        cnv[0] = ic.DuplicateCurve();
                    }

                    // Scaling, which centres on the world origin, brings the start-to-end distance
                    // to s. For example, a chord of 4 with s = 1 gives a factor of 0.25. Position
                    // does not matter here because the plane mapping later places the curve.
                    double Line_crv = cnv[0].PointAtStart.DistanceTo(cnv[0].PointAtEnd);
                    double ScaleF = s / Line_crv;
                    cnv[0].Scale(ScaleF);
                    Grev_ext0.Add(cnv[0]);
                }
                // The list now holds only the scaled copies. TweenCurve's in-place reversal and
                // domain changes therefore apply to these copies.
                ICrv1.Clear();
                ICrv1.AddRange(Grev_ext0);
                Grev_ext0.Clear();

                // C2 gets the same midpoint insertion and chord scaling as C1.
                foreach (Curve ic in ICrv2)
                {
                    Curve[] cnv = new Curve[1];
                    if (ic.Degree == 1 && ic.ToNurbsCurve().GrevillePoints().Count == 3)
                    {
                        Point3d A = ic.ToNurbsCurve().GrevillePoints()[0];
                        Point3d B = (ic.ToNurbsCurve().GrevillePoints()[0] + ic.ToNurbsCurve().GrevillePoints()[1]) / 2.0;
                        Point3d C = ic.ToNurbsCurve().GrevillePoints()[1];
                        Point3d D = ic.ToNurbsCurve().GrevillePoints()[2];
                        List<Point3d> pts_frm_grev = new List<Point3d> { A, B, C, D };
                        PolylineCurve pl_frm_grev = new PolylineCurve(pts_frm_grev);
                        cnv[0] = pl_frm_grev.ToNurbsCurve();
                    }
                    else
                    {
                        cnv[0] = ic.DuplicateCurve();
                    }

                    double Line_crv = cnv[0].PointAtStart.DistanceTo(cnv[0].PointAtEnd);
                    double ScaleF = s / Line_crv;
                    cnv[0].Scale(ScaleF);
                    Grev_ext1.Add(cnv[0]);
                }
                ICrv2.Clear();
                ICrv2.AddRange(Grev_ext1);
                Grev_ext1.Clear();

                // C3 gets the same midpoint insertion and chord scaling as C1.
                foreach (Curve ic in ICrv3)
                {
                    Curve[] cnv = new Curve[1];
                    if (ic.Degree == 1 && ic.ToNurbsCurve().GrevillePoints().Count == 3)
                    {
                        Point3d A = ic.ToNurbsCurve().GrevillePoints()[0];
                        Point3d B = (ic.ToNurbsCurve().GrevillePoints()[0] + ic.ToNurbsCurve().GrevillePoints()[1]) / 2.0;
                        Point3d C = ic.ToNurbsCurve().GrevillePoints()[1];
                        Point3d D = ic.ToNurbsCurve().GrevillePoints()[2];
                        List<Point3d> pts_frm_grev = new List<Point3d> { A, B, C, D };
                        PolylineCurve pl_frm_grev = new PolylineCurve(pts_frm_grev);
                        cnv[0] = pl_frm_grev.ToNurbsCurve();
                    }
                    else
                    {
                        cnv[0] = ic.DuplicateCurve();
                    }

                    double Line_crv = cnv[0].PointAtStart.DistanceTo(cnv[0].PointAtEnd);
                    double ScaleF = s / Line_crv;
                    cnv[0].Scale(ScaleF);
                    Grev_ext2.Add(cnv[0]);
                }
                ICrv3.Clear();
                ICrv3.AddRange(Grev_ext2);
                Grev_ext2.Clear();

                //Curve DepthMap
                double[] Len0 = new double[ICrv1.Count];
                for (int i = 0; i < ICrv1.Count; i++) { Len0[i] = ICrv1[i].GetLength(); }
                Curve[] CrvSet0 = ICrv1.ToArray();
                Array.Sort(Len0, CrvSet0);
                int L = ICrv1.Count - 1;
                Plane MaxInSet0;
                // The normal of the longest curve's plane is the axis used to turn each blended
                // chord by 90 degrees when the source frame is built.
                CrvSet0[L].ToNurbsCurve().TryGetPlane(out MaxInSet0);

                double[] Len1 = new double[ICrv2.Count];
                for (int i = 0; i < ICrv2.Count; i++) { Len1[i] = ICrv2[i].GetLength(); }
                Curve[] CrvSet1 = ICrv2.ToArray();
                Array.Sort(Len1, CrvSet1);
                int M = ICrv2.Count - 1;
                Plane MaxInSet1;
                CrvSet1[M].ToNurbsCurve().TryGetPlane(out MaxInSet1);

                double[] Len2 = new double[ICrv3.Count];
                for (int i = 0; i < ICrv3.Count; i++) { Len2[i] = ICrv3[i].GetLength(); }
                Curve[] CrvSet2 = ICrv3.ToArray();
                Array.Sort(Len2, CrvSet2);
                int N = ICrv3.Count - 1;
                Plane MaxInSet2;
                CrvSet2[N].ToNurbsCurve().TryGetPlane(out MaxInSet2);

                //Iteration
                List<Curve> Output_TileSet_10 = new List<Curve>();
                // Each hexagon produces six blended curves, one per segment. The score
                // Dist_norm[i, l] picks the point along its curve list, and 6 and 3 are the
                // division count and interpolation degree passed to TweenCurve.
                for (int i = 0; i < Pls.Count; i++)
                {
                    List<Line> Segs_10_a = new List<Line>();
                    List<Curve> Input_10 = new List<Curve>();
                    Segs_10_a.AddRange(Pls[i].GetSegments().ToList());

                    Curve Curve30_30_10 = TweenCurve(ICrv1, Dist_norm[i, 0], 6, 3);
                    // Blending can change the chord length. For example, curves with chords in
                    // different directions give a shorter chord. Rescaling to s again, such as by
                    // 1/0.9 ≈ 1.11 for a chord of 0.9, makes the ends match the edge's corners
                    // after mapping.
                    double Line_crv30_30_10 = Curve30_30_10.PointAtStart.DistanceTo(Curve30_30_10.PointAtEnd);
                    double ScaleF30_30_10 = s / Line_crv30_30_10;
                    Curve30_30_10.Scale(ScaleF30_30_10);
                    // The source frame has its origin at the curve start, its x axis along the
                    // chord, and its y axis turned 90 degrees in the longest curve's plane.
                    Vector3d e_vec30_30_10 = new Vector3d(Curve30_30_10.PointAtEnd - Curve30_30_10.PointAtStart);
                    Vector3d p_vec30_30_10 = e_vec30_30_10;
                    p_vec30_30_10.Rotate(Math.PI / 2, MaxInSet0.ZAxis);
                    Plane pln1_30_30_10 = new Plane(Curve30_30_10.PointAtStart, e_vec30_30_10, p_vec30_30_10);
                    // The target frame has its origin at segment 0's start and its x axis along
                    // the edge. Because both lengths equal s, the mapping puts the curve's start
                    // and end on the edge's two corners.
                    Vector3d e_vec2_30_30_10 = new Vector3d(Segs_10_a[0].To - Segs_10_a[0].From);
                    Vector3d p_vec2_30_30_10 = e_vec2_30_30_10;
                    p_vec2_30_30_10.Rotate(Math.PI / 2, P.ZAxis);
                    Plane pln2_30_30_10 = new Plane(Segs_10_a[0].From, e_vec2_30_30_10, p_vec2_30_30_10);
                    // The curve is copied before it is moved because, at a score of exactly 0 or
                    // 1, TweenCurve returns the list's own curve, and moving it would move the
                    // list entry.
                    Curve Orpln_30_30_10 = Curve30_30_10.DuplicateCurve();
                    Transform Tex_30_30_10 = Transform.PlaneToPlane(pln1_30_30_10, pln2_30_30_10);
                    Orpln_30_30_10.Transform(Tex_30_30_10);
                    Input_10.Add(Orpln_30_30_10);
                    Output_TileSet_10.Add(Orpln_30_30_10);

                    Curve Curve30_30_11 = TweenCurve(ICrv1, Dist_norm[i, 1], 6, 3);
                    double Line_crv30_30_11 = Curve30_30_11.PointAtStart.DistanceTo(Curve30_30_11.PointAtEnd);
                    double ScaleF30_30_11 = s / Line_crv30_30_11;
                    Curve30_30_11.Scale(ScaleF30_30_11);
                    Vector3d e_vec30_30_11 = new Vector3d(Curve30_30_11.PointAtEnd - Curve30_30_11.PointAtStart);
                    Vector3d p_vec30_30_11 = e_vec30_30_11;
                    p_vec30_30_11.Rotate(Math.PI / 2, MaxInSet0.ZAxis);
                    Plane pln1_30_30_11 = new Plane(Curve30_30_11.PointAtStart, e_vec30_30_11, p_vec30_30_11);
                    // Odd segments are mapped from To back toward From. The curves for segments 0
                    // and 1 therefore both end at the corner they share, pts[1], and the same
                    // holds at the shared corners of pairs 2-3 and 4-5.
                    Vector3d e_vec2_30_30_11 = new Vector3d(Segs_10_a[1].From - Segs_10_a[1].To);
                    Vector3d p_vec2_30_30_11 = e_vec2_30_30_11;
                    p_vec2_30_30_11.Rotate(Math.PI / 2, P.ZAxis);
                    Plane pln2_30_30_11 = new Plane(Segs_10_a[1].To, e_vec2_30_30_11, p_vec2_30_30_11);
                    Curve Orpln_30_30_11 = Curve30_30_11.DuplicateCurve();
                    Transform Tex_30_30_11 = Transform.PlaneToPlane(pln1_30_30_11, pln2_30_30_11);
                    Orpln_30_30_11.Transform(Tex_30_30_11);
                    Input_10.Add(Orpln_30_30_11);

                    Curve Curve30_30_20 = TweenCurve(ICrv2, Dist_norm[i, 2], 6, 3);
                    double Line_crv30_30_20 = Curve30_30_20.PointAtStart.DistanceTo(Curve30_30_20.PointAtEnd);
                    double ScaleF30_30_20 = s / Line_crv30_30_20;
                    Curve30_30_20.Scale(ScaleF30_30_20);
                    Vector3d e_vec30_30_20 = new Vector3d(Curve30_30_20.PointAtEnd - Curve30_30_20.PointAtStart);
                    Vector3d p_vec30_30_20 = e_vec30_30_20;
                    p_vec30_30_20.Rotate(Math.PI / 2, MaxInSet1.ZAxis);
                    Plane pln1_30_30_20 = new Plane(Curve30_30_20.PointAtStart, e_vec30_30_20, p_vec30_30_20);
                    Vector3d e_vec2_30_30_20 = new Vector3d(Segs_10_a[2].To - Segs_10_a[2].From);
                    Vector3d p_vec2_30_30_20 = e_vec2_30_30_20;
                    // For C2 the target y axis turns -90 degrees instead of +90. This mirrors
                    // those curves across their edge relative to the C1 and C3 curves.
                    p_vec2_30_30_20.Rotate(-1 * Math.PI / 2, P.ZAxis);
                    Plane pln2_30_30_20 = new Plane(Segs_10_a[2].From, e_vec2_30_30_20, p_vec2_30_30_20);
                    Curve Orpln_30_30_20 = Curve30_30_20.DuplicateCurve();
                    Transform Tex_30_30_20 = Transform.PlaneToPlane(pln1_30_30_20, pln2_30_30_20);
                    Orpln_30_30_20.Transform(Tex_30_30_20);
                    Input_10.Add(Orpln_30_30_20);
                    Output_TileSet_10.Add(Orpln_30_30_20);

                    Curve Curve30_30_21 = TweenCurve(ICrv2, Dist_norm[i, 3], 6, 3);
                    double Line_crv30_30_21 = Curve30_30_21.PointAtStart.DistanceTo(Curve30_30_21.PointAtEnd);
                    double ScaleF30_30_21 = s / Line_crv30_30_21;
                    Curve30_30_21.Scale(ScaleF30_30_21);
                    Vector3d e_vec30_30_21 = new Vector3d(Curve30_30_21.PointAtEnd - Curve30_30_21.PointAtStart);
                    Vector3d p_vec30_30_21 = e_vec30_30_21;
                    p_vec30_30_21.Rotate(Math.PI / 2, MaxInSet1.ZAxis);
                    Plane pln1_30_30_21 = new Plane(Curve30_30_21.PointAtStart, e_vec30_30_21, p_vec30_30_21);
                    Vector3d e_vec2_30_30_21 = new Vector3d(Segs_10_a[3].From - Segs_10_a[3].To);
                    Vector3d p_vec2_30_30_21 = e_vec2_30_30_21;
                    p_vec2_30_30_21.Rotate(-1 * Math.PI / 2, P.ZAxis);
                    Plane pln2_30_30_21 = new Plane(Segs_10_a[3].To, e_vec2_30_30_21, p_vec2_30_30_21);
                    Curve Orpln_30_30_21 = Curve30_30_21.DuplicateCurve();
                    Transform Tex_30_30_21 = Transform.PlaneToPlane(pln1_30_30_21, pln2_30_30_21);
                    Orpln_30_30_21.Transform(Tex_30_30_21);
                    Input_10.Add(Orpln_30_30_21);

                    Curve Curve30_30_30 = TweenCurve(ICrv3, Dist_norm[i, 4], 6, 3);
                    double Line_crv30_30_30 = Curve30_30_30.PointAtStart.DistanceTo(Curve30_30_30.PointAtEnd);
                    double ScaleF30_30_30 = s / Line_crv30_30_30;
                    Curve30_30_30.Scale(ScaleF30_30_30);
                    Vector3d e_vec30_30_30 = new Vector3d(Curve30_30_30.PointAtEnd - Curve30_30_30.PointAtStart);
                    Vector3d p_vec30_30_30 = e_vec30_30_30;
                    p_vec30_30_30.Rotate(Math.PI / 2, MaxInSet2.ZAxis);
                    Plane pln1_30_30_30 = new Plane(Curve30_30_30.PointAtStart, e_vec30_30_30, p_vec30_30_30);
                    Vector3d e_vec2_30_30_30 = new Vector3d(Segs_10_a[4].To - Segs_10_a[4].From);
                    Vector3d p_vec2_30_30_30 = e_vec2_30_30_30;
                    p_vec2_30_30_30.Rotate(Math.PI / 2, P.ZAxis);
                    Plane pln2_30_30_30 = new Plane(Segs_10_a[4].From, e_vec2_30_30_30, p_vec2_30_30_30);
                    Curve Orpln_30_30_30 = Curve30_30_30.DuplicateCurve();
                    Transform Tex_30_30_30 = Transform.PlaneToPlane(pln1_30_30_30, pln2_30_30_30);
                    Orpln_30_30_30.Transform(Tex_30_30_30);
                    Input_10.Add(Orpln_30_30_30);
                    Output_TileSet_10.Add(Orpln_30_30_30);

                    Curve Curve30_30_31 = TweenCurve(ICrv3, Dist_norm[i, 5], 6, 3);
                    double Line_crv30_30_31 = Curve30_30_31.PointAtStart.DistanceTo(Curve30_30_31.PointAtEnd);
                    double ScaleF30_30_31 = s / Line_crv30_30_31;
                    Curve30_30_31.Scale(ScaleF30_30_31);
                    Vector3d e_vec30_30_31 = new Vector3d(Curve30_30_31.PointAtEnd - Curve30_30_31.PointAtStart);
                    Vector3d p_vec30_30_31 = e_vec30_30_31;
                    p_vec30_30_31.Rotate(Math.PI / 2, MaxInSet2.ZAxis);
                    Plane pln1_30_30_31 = new Plane(Curve30_30_31.PointAtStart, e_vec30_30_31, p_vec30_30_31);
                    Vector3d e_vec2_30_30_31 = new Vector3d(Segs_10_a[5].From - Segs_10_a[5].To);
                    Vector3d p_vec2_30_30_31 = e_vec2_30_30_31;
                    p_vec2_30_30_31.Rotate(Math.PI / 2, P.ZAxis);
                    Plane pln2_30_30_31 = new Plane(Segs_10_a[5].To, e_vec2_30_30_31, p_vec2_30_30_31);
                    Curve Orpln_30_30_31 = Curve30_30_31.DuplicateCurve();
                    Transform Tex_30_30_31 = Transform.PlaneToPlane(pln1_30_30_31, pln2_30_30_31);
                    Orpln_30_30_31.Transform(Tex_30_30_31);
                    Input_10.Add(Orpln_30_30_31);
                    // JoinCurves joins the six edge curves where their ends meet. Each hexagon
                    // usually yields one closed outline, but it may yield several pieces if the
                    // ends do not meet.
                    Crvs.AddRange(Curve.JoinCurves(Input_10));
                    Input_10.Clear();
                    Segs_10_a.Clear();
                }

                // All hexagons' joined curves go out as one flat list in Pls order.
                DA.SetDataList(0, Crvs);
            }
        }

        /// <summary>
        /// Cuts the curve at each self-intersection and drops the pieces that close on themselves.
        /// For example, one crossing at 0.3 and 0.6 gives the pieces [0,0.3], [0.3,0.6] and
        /// [0.6,1]. The closed middle loop is dropped, and the other two are joined at the
        /// crossing. The curve's domain is reset to 0..1 in place.
        /// </summary>
        public List<Curve> SelfCrv(Curve x)
        {
            x.Domain = new Interval(0.0, 1.0);
            List<double> t = new List<double>();
            List<Curve> all_crv = new List<Curve>();
            List<Curve> nodes = new List<Curve>();
            List<Curve> nodes_reg = new List<Curve>();
            // 0.01 is the intersection tolerance in model units. Each event contributes both of
            // its parameters to the cut list.
            CurveIntersections xss = Intersection.CurveSelf(x, 0.01);
            t.Add(0.0);
            for (int i = 0; i < xss.Count; i++)
            {
                t.Add(xss[i].ParameterA);
                t.Add(xss[i].ParameterB);
            }
            t.Add(1.0);
            for (int i = 0; i < t.Count - 1; i++)
            {
                all_crv.Add(x.Trim(t[i], t[i + 1]));
            }
            for (int i = 0; i < all_crv.Count; i++)
            {
                if (!all_crv[i].IsClosed) { nodes.Add(all_crv[i]); }
            }
            nodes_reg.AddRange(Curve.JoinCurves(nodes));
            return nodes_reg;
        }

        /// <summary>
        /// Rounds to the nearest multiple of Scope. For example, 7.3 with Scope 2 gives 3.65, which
        /// rounds to 4 and returns 8. Math.Round rounds halves to even, so 5 with Scope 2 gives
        /// 2.5, then 2, and returns 4.
        /// </summary>
        public double Round(double Number, double Scope)
        {
            double rand = Number / Scope;
            double round1 = Math.Round(rand);
            return Scope * round1;
        }

        /// <summary>
        /// Linear blend: t = 0 gives a, t = 1 gives b, and t = 0.25 gives three quarters of a plus
        /// one quarter of b.
        /// </summary>
        public Point3d Av(Point3d a, Point3d b, double t)
        {
            Point3d c = (1 - t) * a + t * b;
            return c;
        }

        /// <summary>
        /// Blends across an ordered list of curves. Parameter t runs 0..1 over the whole list, and
        /// only the two curves that bracket t are used. Each curve is cut into matching pieces,
        /// each piece is sampled at Div+1 points, matching points are mixed with Av, and each mixed
        /// piece is interpolated at degree Deg. The caller's list and its curves are changed in
        /// place: they are reversed where needed and their domain is reset.
        /// </summary>
        public Curve TweenCurve(List<Curve> InputCurves, double t, int Div, int Deg)
        {
            //**********************CopyAndSortTheListOfCurves*************************//
            List<Curve> Rvsrd = new List<Curve>();
            for (int i = 0; i < InputCurves.Count; i++)
            {
                // A curve whose end is nearer than its start to the first curve's start is
                // reversed. All curves then run in the same direction, so matched points come from
                // the same end. The first curve is checked against itself and is never reversed
                // unless it is closed.
                if (InputCurves[0].PointAtStart.DistanceTo(InputCurves[i].PointAtStart) > InputCurves[0].PointAtStart.DistanceTo(InputCurves[i].PointAtEnd))
                    {
                    Curve crv = InputCurves[i];
                    crv.Reverse();
                    Rvsrd.Add(crv);
                }
                else
                {
                    Rvsrd.Add(InputCurves[i]);
                }

            }
            // The list is refilled with the same curve objects, so the caller sees the reversals.
            InputCurves.Clear();
            InputCurves.AddRange(Rvsrd);
            Rvsrd.Clear();
            //**********************CreateCommonDividependsOnAllTheInputCurves*************************//
            List<Curve> AlCrv = new List<Curve>();
            foreach (Curve c in InputCurves)
            {
                // With every domain set to 0..1, a parameter taken from one curve can also be used
                // to split another.
                c.Domain = new Interval(0.0, 1.0);
                AlCrv.Add(c);
            }
            HashSet<double> PCrv = new HashSet<double>();
            List<double> LisPCrv = new List<double>();
            foreach (Curve c in AlCrv)
            {
                List<Curve> DecCrv = new List<Curve>();
                DecCrv.AddRange(c.DuplicateSegments());
                HashSet<Point3d> Pts = new HashSet<Point3d>();
                foreach (Curve c_d in DecCrv)
                {
                    // Only segments that touch neither end of the whole curve are used, and the
                    // comparison is exact. For a polyline A-B-C-D only BC qualifies, which adds B
                    // and C. A two-segment polyline adds nothing.
                    if (c_d.PointAtStart != c.PointAtStart
                       && c_d.PointAtEnd != c.PointAtStart
                       && c_d.PointAtStart != c.PointAtEnd
                       && c_d.PointAtEnd != c.PointAtEnd)
                    {
                        Pts.Add(c_d.PointAtStart);
                        Pts.Add(c_d.PointAtEnd);
                    }
                }

                foreach (Point3d pt in Pts)
                {
                    double t4;
                    c.ClosestPoint(pt, out t4);
                    // PCrv gathers the parameters from every curve into one set. A value already
                    // in the set is not added again, so every curve is later split at the same
                    // parameters.
                    PCrv.Add(t4);
                }
                DecCrv.Clear();
                Pts.Clear();
            }
            LisPCrv.AddRange(PCrv);

            double[] Lp = LisPCrv.ToArray();
            Array.Sort(Lp);
            //Essential Device (To Make the Array[N] of Points as N Varaible for Computing Loops-better run-time then Lists)
            Curve[,] CrvDvdd = new Curve[AlCrv.Count, Lp.Length + 1];
            List<double> Act = new List<double>();
            // Act spaces Lp.Length+1 equal steps from 0 up to 1. For example, two split parameters
            // give 0, 1/3, 2/3 and about 1, although the last step may drop out through
            // floating-point rounding.
            for (double act = 0.0; act <= 1.0; act += 1.0 / (Lp.Length + 1))
            {
                Act.Add(act);
            }

            for (int c = 0; c < AlCrv.Count; c++)
            {
                List<Curve> si10 = new List<Curve>();
                // Curves with more than one segment are split at the shared parameters.
                // Single-segment curves are split at the even steps in Act. Pieces are stored by
                // order in CrvDvdd.
                if (AlCrv[c].DuplicateSegments().Length > 1)
                {
                    si10.AddRange(AlCrv[c].Split(Lp));
                    int k = 0;
                    while (k < si10.Count)
                    {
                        CrvDvdd[c, k] = si10[k];
                        k++;
                    }

                }
                else
                {
                    si10.AddRange(AlCrv[c].Split(Act));
                    int k = 0;
                    while (k < si10.Count)
                    {
                        CrvDvdd[c, k] = si10[k];
                        k++;
                    }

                }
                si10.Clear();
            }

            Point3d[,,] Pnt = new Point3d[AlCrv.Count, Lp.Length + 1, Div + 1];
            for (int i = 0; i < AlCrv.Count; i++)
            {
                int lt;
                if (AlCrv[i].IsClosed == true)
                {
                    // A closed curve fills one piece fewer, so its last slot is not divided.
                    lt = Lp.Length - 1;
                }
                else
                {
                    lt = Lp.Length;
                }
                for (int j = 0; j <= lt; j++)
                {
                    Point3d[] Ponts = new Point3d[Div + 1];
                    // The true argument keeps both ends, so each piece yields Div+1 points spaced
                    // by equal length along it.
                    CrvDvdd[i, j].DivideByCount(Div, true, out Ponts);
                    for (int k = 0; k <= Div; k++)
                    {
                        Pnt[i, j, k] = Ponts[k];
                    }
                }
            }
            //**********************CreateCommonPivotIndexesfrommin-0-to-max-1*************************//
            List<double> Piv = new List<double>();
            // Piv gives the list position of each curve on the 0..1 scale. For example, three
            // curves sit at 0, 0.5 and 1.
            double N = InputCurves.Count - 1;
            for (int i = 0; i <= N; i++)
            {
                Piv.Add(i / N);
            }
            //**********************GetAllPointsForEveryInputCrv*************************//
            List<Point3d> arr = new List<Point3d>();
            List<Curve> Cn = new List<Curve>();
            for (int k = 0; k <= Lp.Length; k++)
            {
                for (int h = 0; h <= Div; h++)
                {
                    for (int i = 0; i < InputCurves.Count; i++)
                    {
                        // The loop finds the first bracket that holds t. For example, with three
                        // curves and t = 0.75, the bracket is i = 1 with nu = (0.75 - 0.5) / 0.5 =
                        // 0.5, which is halfway between curve 1 and curve 2. A t at a pivot value
                        // matches the lower bracket first.
                        if (t >= Piv[i] &&
                            t <= Piv[i + 1])
                        {
                            var nu = (t - Piv[i]) /
                                (Piv[i + 1] - Piv[i]);
                            arr.Add(Av(Pnt[i, k, h], Pnt[i + 1, k, h], nu));
                            break;
                        }
                    }
                }
                // One degree-Deg curve is passed through the blended points of each piece, and the
                // pieces are joined after the loop.
                Cn.Add(Curve.CreateInterpolatedCurve(arr, Deg));
                arr.Clear();
            }
            Curve[] Cnj = Curve.JoinCurves(Cn);
            // At exactly 0 or 1 the end curve of the list is returned itself, not a copy and not
            // the interpolated one. Every other t returns the first joined result.
            if (t == 0.0)
            {
                return InputCurves[0];
            }
            else if (t == 1.0)
            {
                return InputCurves[AlCrv.Count - 1];
            }
            else
            {
                return Cnj[0];
            }
        }


        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.DEF_ESH02;
            }
        }

        /// <summary>
        /// Places the component in the secondary section of its panel.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary; }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            // Grasshopper matches saved component instances to this class by this value, so a new
            // Guid would make it a different component.
            get { return new Guid("456a5f63-7a3d-4939-962e-83406d1d71a5"); }
        }
    }
}
