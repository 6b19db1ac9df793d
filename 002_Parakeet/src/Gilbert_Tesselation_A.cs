/*
 * Grasshopper component that draws straight-line Gilbert-style segments. From every input point,
 * lines at evenly spread, optionally jittered angles grow across a plane fitted to the points, and
 * each stops where it meets a segment that reached the crossing first; the results are clipped to
 * an offset rectangle around the points. SolveInstance does all the work in order: it builds the
 * boundary, creates the lines, cuts them against each other, counts which cut ends touch another
 * segment, re-grows those that do not, and finally cuts each segment at the boundary. All lines
 * share one length, so a line parameter stands for distance grown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Remoting.Metadata.W3cXsd2001;
using System.Security;
using System.Security.Permissions;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Drawing;
using static Parakeet.ArabesquePattern;
using Rhino.Geometry.Intersect;

namespace Parakeet
{

    /*
     * References: 
     * 1. Gilbert, E.N., 1966. Random subdivisions of space into crystals. Ann. Math. Stat, 37(1), pp.213-223.
     */
    public class Gilbert_Tesselation_A : GH_Component
    {
        public Gilbert_Tesselation_A()
          : base("Gilbert Tesselation A", "GilbertA",
              "Generates a Pattern Based on a re-envision of Gilbert Tessellation.\n \nShared under Attribution-NonCommercial license (CC BY-NC), Contact Support Email for Commercial use", "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The default input is a 6 by 6 grid of 36 points from (0,0,0) to (5,5,0).
            List<Point3d> pt = new List<Point3d>();
            for (int i = 0; i <= 5; i++)
            {
                for (int j = 0; j <= 5; j++)
                {
                    pt.Add(new Point3d(i, j, 0));
                }
            }
             
            pManager.AddPointParameter("Points", "P", "Point for Gilbert Tesselation", GH_ParamAccess.list, pt);
            pManager.AddIntegerParameter("Curve Count", "Cc", "Number of Curve(s) on each Point", GH_ParamAccess.item, 10);
            pManager.AddIntervalParameter("Bounds", "B", "a Domain defining the interval that curves distribute in", GH_ParamAccess.item, new Interval(0.6,2.6));          
            pManager.AddNumberParameter("Randomness", "R", "A Normalized Value [between 0 to 1] defining the Randomness of Curves", GH_ParamAccess.item, 0);
            pManager.AddIntegerParameter("Seed", "S", "Seed", GH_ParamAccess.item, 0);
            pManager.AddNumberParameter("Offset", "RO", "Bounding Rectangle Offset", GH_ParamAccess.item,0.5);

            pManager.HideParameter(0);

        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddLineParameter("Pattern", "GP", "Gilbert Tesselation Pattern", GH_ParamAccess.list);
            pManager.AddCurveParameter("Boundary", "B", "Bounding Rectangle",GH_ParamAccess.item);
            
        }
     
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            // Stops with Time's message whenever TimeChecking returns false, before any input is
            // read.
            if (!time.TimeChecking())
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }

            List<Point3d> pts = new List<Point3d>();

            double ra = 1;
            double ro = 1;
            int cc = 20;
            int sd = 20;
            Interval domain = new Interval(0, 1);

            if (!DA.GetDataList(0, pts)) return; 
            if (!DA.GetData(1, ref cc)) return;
            if (!DA.GetData(2, ref domain)) return; 
            if (!DA.GetData(3, ref ra)) return;
            if (!DA.GetData(4, ref sd)) return;
            if (!DA.GetData(5, ref ro)) return;

            if (ro < 0.01)
            {
                // Offsets below 0.01, including zero and negatives, are replaced by 0.1.
                ro = 0.1;
            }
         
            Polyline offsetPolyline = new Polyline(pts);
            Plane plane;
            // Fewer than two points give no NURBS curve, and the solve stops with an error.
            Curve seedCrv = offsetPolyline.ToNurbsCurve();
            if (seedCrv == null)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "At least two points are needed.");
                return;
            }
            seedCrv.TryGetPlane(out plane);


            List<Point3d> itp = new List<Point3d>();
            foreach (var s in pts) { itp.Add(plane.ClosestPoint(s)); }


            //Curve Bounding Rectangle 
            BoundingBox bb = offsetPolyline.BoundingBox;
            List<Point3d> csAll = new List<Point3d>();
            List<Point3d> cs = new List<Point3d>();
            List<Point3d> csfll = new List<Point3d>();
            HashSet<Point3d> csall = new HashSet<Point3d>();

            csAll.AddRange(bb.GetCorners());
            // Projecting the eight box corners onto the plane into a HashSet drops exact
            // duplicates; for the default flat grid, four corners remain.
            foreach (var ti in csAll) { csall.Add(plane.ClosestPoint(ti)); }

            cs.AddRange(csall);

            //Resorting Points in ClockWise Direction 
            var v = (cs[0] - bb.Center);
            // The corners are sorted by their signed in-plane angle about the box centre, measured
            // from the first corner, so the closed polyline runs around the centre instead of
            // crossing itself.
            List<double> angs = new List<double>();
            foreach (var v1 in cs)
            {
                angs.Add(Vector3d.VectorAngle(v, v1 - bb.Center, plane));
            }

            double[] angles = angs.ToArray();
            Point3d[] pt2 = cs.ToArray();
            Array.Sort(angles, pt2);
            csfll.AddRange(pt2);
            csfll.Add(csfll[0]);
            
            // The offset loop in the fitted plane becomes the boundary. If the offset yields
            // nothing, the solve ends with a warning.
            Curve[] bndOffsets = new PolylineCurve(csfll).Offset(new Plane(plane.Origin, plane.ZAxis), ro, 0.01, CurveOffsetCornerStyle.Sharp);
            if (bndOffsets == null || bndOffsets.Length == 0)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Points do not span an area, so no bounding rectangle can be built.");
                return;
            }
            Curve Boundary = bndOffsets[0];

            Random rd = new Random(sd);
            List<Line> chords = new List<Line>();
            List<double> chs = new List<double>();
            // With the default 0.6..2.6 and a count of 10, diff is 2/9, so the angles are 0.6,
            // about 0.822, and so on up to 2.6. A count of 1 gives only 0.6.
            double diff = cc > 1 ? domain.Length / (cc - 1) : 0;
       
            for (int i = 0; i < cc; i++)
            {
                chs.Add(domain.Min + i * diff);
            }

            for (int i = 0; i < itp.Count; i++)
            {
                for (int j = 0; j < cc; j++)
                {
                    Vector3d v5 = plane.XAxis;
                    // Jitter is a whole percent of a full turn below R times 100, drawn once per
                    // line in point-then-angle order; R of 0 gives no jitter.
                    double rn = (double) rd.Next(0, Convert.ToInt32(ra * 100)) * 0.01 * 2 * Math.PI;
                    v5.Rotate(chs[j] + rn, plane.ZAxis);
                    // Every line starts at its projected seed and is as long as the box diagonal
                    // (about 7.07 for the default grid), so parameter t on any line means t times
                    // that common length.
                    chords.Add(new Line(itp[i], v5, bb.Diagonal.Length));
                }
            }


            List<Line> lns1 = new List<Line>(); 

            foreach (var l in chords)
            {
                lns1.Add(new Line(plane.ClosestPoint(l.PointAt(0)), plane.ClosestPoint(l.PointAt(1))));
            }

    
            List<Line> overlaps = new List<Line>();
            List<Line> finalcuts = new List<Line>();
            List<double> itr = new List<double>();
            double[] szs;

            // For line c, every other line it crosses within 0.01 where c's parameter is larger
            // becomes a stop candidate, a line it misses adds 1, and c is cut at the smallest
            // candidate. A crossing at 0.4 on c and 0.2 on d means c had grown about 2.83 against
            // d's 1.41 on the default grid, so c stops there and d continues.
            for (int c = 0; c < lns1.Count; c++)
            {

                for (int d = 0; d < lns1.Count; d++)
                {
                    double tpA = 0;
                    double tpB = 0;
                    if (c != d)
                    {
                        if (Rhino.Geometry.Intersect.Intersection.LineLine(lns1[c], lns1[d], out tpA, out tpB, 0.01, true))
                        {
                            Rhino.Geometry.Intersect.Intersection.LineLine(lns1[c], lns1[d], out tpA, out tpB, 0.01, true);
                            if (tpA > tpB) { itr.Add(tpA); }
                        }
                        else { itr.Add(1); }                     
                    }
                }
                if (itr.Count == 0) { itr.Add(1); }
                szs = itr.ToArray(); 
                Array.Sort(szs);
                Line sorLn = new Line(lns1[c].PointAt(0), lns1[c].PointAt(szs[0]));
                overlaps.Add(sorLn);
                itr.Clear();
            }

            double[] trimD;
            List<Line>  cutIntsOver = new List<Line>();
            int[] szsA = new int [overlaps.Count];
            List<double> lstDbl = new List<double>();
            for (int a = 0; a < overlaps.Count; a++)
            {
                int count = 0;
                // Segments shortened by less than one unit from the common length are treated as
                // uncut and marked 2. For a shortened segment, the code counts the other segments
                // it meets within 0.01 right at its end, where the parameter is above 0.999.
                if (overlaps[a].Length <( (lns1[0].Length) - 1) )
                {
                    for (int b = 0; b < (overlaps.Count); b++)
                    {
                        double tpA = 0;
                        double tpB = 0;
                        if (a != b)
                        {
                            if (Rhino.Geometry.Intersect.Intersection.LineLine(overlaps[a], overlaps[b], out tpA, out tpB, 0.01, true))
                            {
                                Rhino.Geometry.Intersect.Intersection.LineLine(overlaps[a], overlaps[b], out tpA, out tpB, 0.01, true);
                                if(tpA>0.999) { count++;}
                            }
                        }
                    }
                    szsA[a] = count;
                }
                else { szsA[a] = 2; }
            }

            for (int a = 0; a < overlaps.Count; a++)
            {
                // A count of 0 means the segment's end touches nothing, because the segment that
                // stopped it was itself cut shorter. Such a segment is re-grown along its own
                // direction.
                if (szsA[a] < 1)
                {
                    Point3d st = overlaps[a].PointAt(0);
                    Point3d stp = overlaps[a].PointAt(1);
                    Vector3d vc = stp - overlaps[a].PointAt(0);
                    // The probe starts at the segment's start and runs 100 times its current
                    // length.
                    Line bl = new Line(st, vc, overlaps[a].Length*100);

                    for (int c = 0; c < overlaps.Count; c++)
                    {
                        if (a != c)
                        {
                            double tpA = 0;
                            double tpB = 0;
                            // Each other segment is shortened by 0.01 at both ends so the probe
                            // ignores endpoint contacts, such as sibling lines that share its seed
                            // point.
                            Point3d st1 = overlaps[c].PointAtLength(0.01);
                            Point3d stp1 = overlaps[c].PointAtLength(overlaps[c].Length - 0.01);

                            Line blc = new Line(st1, stp1);
                            if (Rhino.Geometry.Intersect.Intersection.LineLine(bl, blc, out tpA, out tpB, 0.001, true))
                            {
                                Rhino.Geometry.Intersect.Intersection.LineLine(bl, blc, out tpA, out tpB, 0.001, true);
                                lstDbl.Add(tpA);
                            }
                        }
                    }
                    trimD = lstDbl.ToArray();
                    Array.Sort(trimD);
                    // The nearest hit along the probe becomes the new end. overlaps is updated in
                    // place, so later segments in this loop are tested against the re-grown
                    // version. A segment whose probe hits nothing is left out of the output.
                    if (lstDbl.Count > 0) { cutIntsOver.Add(new Line(bl.PointAt(0), bl.PointAt(trimD[0]))); overlaps[a] = new Line(bl.PointAt(0), bl.PointAt(trimD[0])); }
                    lstDbl.Clear();
                }
                else { cutIntsOver.Add(overlaps[a]); }
            }

           

            foreach (var f in cutIntsOver)
            {
                Curve uncu = f.ToNurbsCurve(); 
                // Each segment ends at the first reported boundary intersection. Segments that
                // never meet the boundary are kept unchanged.
                CurveIntersections ton = Rhino.Geometry.Intersect.Intersection.CurveCurve(Boundary, uncu, 0.01, 0.01);
                if (ton!=null && ton.Count > 0)
                {
                    finalcuts.Add(new Line(uncu.PointAt(0),ton[0].PointB));
                }
                else { finalcuts.Add(f); }
            }
            
            DA.SetDataList(0, finalcuts);
            DA.SetData(1, Boundary);
   

        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.Gill_A_2;
            }
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quarternary; }
        }

        public override Guid ComponentGuid
        {
            // This fixed GUID identifies the component type in saved Grasshopper definitions, so
            // changing it breaks existing files.
            get { return new Guid("f466f1e5-96bb-46ed-a0c5-508c0b6154c9"); }
        }
    }
}
