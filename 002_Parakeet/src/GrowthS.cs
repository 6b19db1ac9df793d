/*
 * Runs a differential-growth relaxation on a Brep, one step per solve. A reset seeds the Lpt field
 * with points sampled along a start curve chosen by Mode. Lpt persists between solves, so each
 * later run (for example, from a connected timer) pushes the current points apart, projects them
 * back onto the Brep and fills wide gaps when there are too few points. The points are then output
 * as a polyline. Until a reset has run once, Lpt is empty.
 */
using System; 
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino;
using Grasshopper;
using System.Windows.Forms;
using Parakeet.Properties;
using System.Drawing;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class GrowthS : GH_Component
    {
        private Curve Cr;
        /// <summary>
        /// Growing point list kept across solves; every solve rewrites it in place, and only a
        /// reset clears it.
        /// </summary>
        private List<Point3d> Lpt = new List<Point3d>();

        public GrowthS() : base("Growth On Brep", "GrowthB", "Generates a Single-Polyline Pattern, resembling Natural Growth of Cells and Organs [also Known by name of ‘Differential Growth’] \n" +
            "Connect a Grasshopper Timer to refresh the Component. \n\n" +
            "Inspired by Alex Sample ", "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddBrepParameter("Brep", "B", "A Surface (or Brep) for the Pattern to Generated onto", GH_ParamAccess.item);
            pManager.AddNumberParameter("Distance", "D", "Maximum (possible) distance between Pattern’s Vertices", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("Mode", "M", "An Integer number defining Initial Polyline (0, 1 or 2)", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("MinP", "MinP", "Minimum Point Count that Generates the Pattern from", GH_ParamAccess.item, 20);
            pManager.AddIntegerParameter("MaxP", "MaxP", "Maximum Point Count that Resulting Pattern can have", GH_ParamAccess.item, 4000);
            pManager.AddBooleanParameter("Reset", "R", "Set to True to Reset the Growth Simulation (Use a Boolean ‘Button’)", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Pattern", "P", "Differential Growth Pattern", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var TC = new Time();
            // If the time check fails, its message is shown as an error and nothing is solved.
            if (!TC.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TC.GetMessage()); return; }

            Brep br = new Brep();
            bool reset = false;
            double dist = 1.0;
            int mode = 1, minp = 20, maxp = 20;

            if (!DA.GetData(0, ref br)) return;
            if (!DA.GetData(1, ref dist)) return;
            if (!DA.GetData(2, ref mode)) return;
            // Input 3 is stored in maxp and input 4 in minp. maxp sets how many segments the start
            // curve is divided into, and minp is the point count below which gaps get filled.
            if (!DA.GetData(3, ref maxp)) return;
            if (!DA.GetData(4, ref minp)) return;
            if (!DA.GetData(5, ref reset)) return;

            Surface sr = NurbsSurface.CreateFromCorners(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 0), new Point3d(0, 1, 0));
            sr = br.Faces[0].DuplicateSurface();
            // c is the point on the first face's surface nearest the Brep's bounding-box center;
            // it is the center for the 0.99 scaling and the mode 1 circle.
            Point3d center = br.GetBoundingBox(true).Center;
            sr.ClosestPoint(center, out double u, out double v);
            Point3d c = sr.PointAt(u, v);

            // Mode is clamped to 0..2, so 5 behaves as 2 and -1 as 0.
            if (mode > 2) mode = 2;
            if (mode < 0) mode = 0;

            if (reset)
            {
                Lpt.Clear();
                if (mode == 0)
                {
                    // Mode 0 starts from the Brep's joined edges shrunk 1% toward c, which keeps
                    // the start just inside the boundary.
                    var scale = Transform.Scale(c, 0.99);
                    if (br.IsSolid == false) { Cr = Curve.JoinCurves(br.DuplicateEdgeCurves()).First(); Cr.Transform(scale); }
                    else
                    {
                        if (br.Faces.Count > 1)
                        {
                            Cr = Curve.JoinCurves(br.DuplicateEdgeCurves(), 0.01).First();
                            Cr.Transform(scale);
                        }
                        else
                        {
                            // A single-face solid instead uses its joined edge curve moved one
                            // unit sideways: the unit tangent at parameter 0.5, turned 90° about
                            // the face normal there.
                            Cr = Curve.JoinCurves(br.DuplicateEdgeCurves()).First();
                            Curve helpline = Cr.DuplicateCurve();
                            helpline.Domain = new Interval(0, 1);
                            var vector = Cr.TangentAt(0.5);
                            br.Faces[0].DuplicateSurface().ClosestPoint(Cr.PointAt(0.5), out double u1, out double v1);
                            vector.Rotate(Math.PI / 2, br.Faces[0].DuplicateSurface().NormalAt(u1, v1));
                            helpline.Translate(vector);
                            Cr = helpline;
                        }
                    }
                }
                if (mode == 1)
                {
                    // With domains of 0..1, the 0.01 offsets below are 1% of each direction, and
                    // mode 2 can address side midpoints as 0 and 0.5.
                    sr.SetDomain(0, new Interval(0, 1));
                    sr.SetDomain(1, new Interval(0, 1));
                    sr.ClosestPoint(center, out double u1, out double v1);

                    // Mode 1 starts from a small circle at c. Its radius is 1% of the first naked
                    // edge's length on open Breps, or 1% of the bounding box's X extent on solids;
                    // a solid 200 units wide gives radius 2.
                    if (br.IsSolid == false) { Cr = new Circle(new Plane(c, sr.NormalAt(u1 + 0.01, v1 + 0.01)), br.DuplicateEdgeCurves(true)[0].GetLength(0.01) * 0.01).ToNurbsCurve(); }
                    else Cr = new Circle(new Plane(c, sr.NormalAt(u1 + 0.01, v1 + 0.01)), br.GetBoundingBox(true).GetCorners()[0].DistanceTo(br.GetBoundingBox(true).GetCorners()[1]) * 0.01).ToNurbsCurve();
                }
                if (mode == 2)
                {
                    var scale = Transform.Scale(c, 0.99);
                    sr.SetDomain(0, new Interval(0, 1));
                    sr.SetDomain(1, new Interval(0, 1));
                    List<Point3d> pts = new List<Point3d>();
                    // Mode 2 draws a closed diamond through the midpoints of the parameter
                    // square's four sides, repeating the first point to close it.
                    pts.Add(sr.PointAt(0.5, 0));
                    pts.Add(sr.PointAt(1.0, 0.5));
                    pts.Add(sr.PointAt(0.5, 1.0));
                    pts.Add(sr.PointAt(0, 0.5));
                    pts.Add(sr.PointAt(0.5, 0));
                    // The diamond is used only when the trimmed face's area is within 0.1 of its
                    // full surface's area. Otherwise the face's naked edges, joined and shrunk 1%,
                    // are used.
                    if (Math.Abs(br.Faces[0].DuplicateFace(false).GetArea(0.01, 0.01) - sr.ToBrep().GetArea(0.01, 0.01)) < 0.1) Cr = sr.InterpolatedCurveOnSurface(pts, 0.01);
                    else
                    {
                        Cr = Curve.JoinCurves(br.Faces[0].DuplicateFace(false).DuplicateEdgeCurves(true))[0];
                        Cr.Transform(scale);
                    }
                }
                Cr.Domain = new Interval(0, 1);
                // Samples maxp + 1 evenly spaced points. With maxp = 4 the parameters are 0, 0.25,
                // 0.5, 0.75 and 1, so on a closed start curve the first and last points coincide.
                for (int i = 0; i <= maxp; i++)
                {
                    Lpt.Add(Cr.PointAt((1.0 / maxp) * i));
                }
            }

            List<Vector3d> lvec = new List<Vector3d>();
            List<double> lcount = new List<double>();

            for (int i = 0; i < Lpt.Count; i++)
            {
                for (int j = 0; j < Lpt.Count; j++)
                {
                    lvec.Add(new Vector3d(0, 0, 0));
                    lcount.Add(0);
                }
            }

            // Every ordered pair is visited, so each close pair adds twice. With dist 1 and two
            // points 0.6 apart, each pass adds half the 0.4 overlap (0.2) away from the other
            // point. Each point then holds 0.4 over count 2, moves 0.2, and the two end 1.0 apart.
            for (int i = 0; i < Lpt.Count; i++)
            {
                for (int j = 0; j < Lpt.Count; j++)
                {
                    if (i != j)
                    {
                        if (Lpt[i].DistanceTo(Lpt[j]) < dist)
                        {
                            Vector3d vec = Lpt[i] - Lpt[j];
                            // Pairs nearer than 0.05 are skipped, such as the coincident ends of a
                            // closed start curve, so Unitize is never given a near-zero vector.
                            if (vec.Length > 0.05)
                            {
                                vec.Unitize();
                                vec = vec * (0.5 * (dist - Lpt[i].DistanceTo(Lpt[j])));
                                lvec[i] += vec;
                                lvec[j] -= vec;
                                lcount[i] += 1;
                                lcount[j] += 1;
                            }
                        }
                    }
                }
            }

            for (int i = 0; i < Lpt.Count; i++)
            {
                // A nonzero push implies at least one counted neighbor, so the division is never
                // by zero. The averaged move is then pulled back onto the Brep.
                if (lvec[i].Length > 0)
                {
                    Point3d pt = Lpt[i] + lvec[i] / lcount[i];
                    Lpt[i] = br.ClosestPoint(pt);
                }

            }

            // Gap filling runs only while the list is shorter than minp. Consecutive points more
            // than 0.95 × dist apart get their midpoint, projected onto the Brep.
            if (Lpt.Count < minp)
            {
                List<int> remind = new List<int>();
                // Each stored index is shifted by the number of earlier insertions, because every
                // insert moves later points up by one. Gaps after points 2 and 5 give indices 3
                // and 7.
                for (int i = 0; i < Lpt.Count - 1; i++) if (Lpt[i].DistanceTo(Lpt[i + 1]) > 0.95 * dist) { remind.Add(i + 1 + remind.Count); }

                foreach (int j in remind)
                {
                    Point3d nev1 = 0.50 * (Lpt[j - 1] + Lpt[j]);
                    Lpt.Insert(j, br.ClosestPoint(nev1));
                }
            }
            Curve crv = new Polyline(Lpt).ToNurbsCurve();
            DA.SetData(0, crv);
        }
        public override GH_Exposure Exposure { get { return GH_Exposure.quarternary; } }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.Growth_2;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("d136b2f1-ca5e-4626-9505-bf9962702120"); }
        }
    }
}
