/*
 * Grasshopper component that grows copies of an input curve outward from each input point at
 * evenly spread, optionally jittered angles. Each copy stops where it meets another copy that
 * reached the crossing first, and the results are clipped to an offset rectangle around the
 * points. SolveInstance reads the inputs, fits a plane, builds the boundary and the rotated
 * copies, then passes them to CurveTriming, which cuts each curve and hands the cut and uncut
 * versions to UnExtendedCurves to re-grow dangling ends. TrimWithBndry then keeps only the pieces
 * inside the boundary. Every curve is reparameterised to 0..1 first, because these helpers compare
 * raw parameters with each other and with fixed values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Drawing;
using static Parakeet.ArabesquePattern;
using System.Runtime.Remoting.Metadata.W3cXsd2001;
using System.Security;
using System.Security.Permissions;
using Rhino.Geometry.Intersect;
using static Parakeet.Gilbert_Tesselation_A;
using static System.Net.Mime.MediaTypeNames;
using Rhino;

namespace Parakeet
{
    /*
     * References: 
     * 1. Gilbert, E.N., 1966. Random subdivisions of space into crystals. Ann. Math. Stat, 37(1), pp.213-223.
     */
     
    public class GilbertTesselationB : GH_Component
    {
       
        public GilbertTesselationB()
          : base("Gilbert Tesselation B", "GilbertB",
              "Generates a Pattern Based on a re-envision of Gilbert Tessellation.\n \nShared under Attribution-NonCommercial license (CC BY-NC), Contact Support Email for Commercial use", "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The default input is a 5 by 5 grid of points from (0,0,0) to (4,4,0) in the world XY
            // plane.
            List<Point3d> pt = new List<Point3d>();
            for (int i = 0; i <= 4; i++)
            {
                for (int j = 0; j <= 4; j++)
                {
                    pt.Add(new Point3d(i, j, 0));
                }
            }
          
            pManager.AddPointParameter("Points", "P", "Point for Gilbert Tesselation", GH_ParamAccess.list, pt);
            pManager.AddCurveParameter("Curve", "Crv", "Base Curve", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Curve Count", "Cc", "Number of Curve(s) on each Point", GH_ParamAccess.item, 4);
            pManager.AddIntervalParameter("Bounds", "B", "a Domain defining the interval that curves distribute in", GH_ParamAccess.item, new Interval(0.6, 2.6));
            pManager.AddNumberParameter("Randomness", "R", "A Normalized Value [between 0 to 1] defining the Randomness of Curves", GH_ParamAccess.item, 0);
            pManager.AddIntegerParameter("Seed", "S", "Seed", GH_ParamAccess.item, 0);
            pManager.AddNumberParameter("Offset", "RO", "Bounding Rectangle Offset", GH_ParamAccess.item, 0.5);

            // Hides the viewport preview of the Points input so the default grid is not drawn.
            pManager.HideParameter(0);

        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            
            pManager.AddCurveParameter("Pattern", "GP", "Gilbert Tesselation Pattern", GH_ParamAccess.list);
            pManager.AddCurveParameter("Boundary", "B", "Bounding Rectangle", GH_ParamAccess.item);

        }
        
   
        protected override void SolveInstance(IGH_DataAccess DA)
        {

            Time time = new Time();
            // Stops with a warning carrying Time's message whenever TimeChecking returns false,
            // before any input is read.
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
            Curve crv = (new Line(new Point3d(0,0,0), new Point3d(1,0,0)).ToNurbsCurve());

            // Any input that cannot be read ends the solve with no output. The Curve input has no
            // default, so nothing is produced until a curve is connected.
            if (!DA.GetDataList(0, pts)) return;
            if (!DA.GetData(1, ref crv)) return;
            if (!DA.GetData(2, ref cc)) return;
            if (!DA.GetData(3, ref domain)) return;
            if (!DA.GetData(4, ref ra)) return;
            if (!DA.GetData(5, ref sd)) return;
            if (!DA.GetData(6, ref ro)) return;

            if (pts.Count > 0)
            {
               

                // A circle is closed, so it would skip the extension step below. It is rebuilt as
                // a four-point degree-2 curve, trimmed just short of its full 0..1 domain to open
                // it, and re-interpolated as a degree-3 curve through its Greville points, giving
                // an open curve that can be extended.
                if (crv.IsCircle())
                {
                    Curve crd = crv.DuplicateCurve();
                    crd.Rebuild(4, 2, true);
                    crd.Domain = new Interval(0, 1);
                    Curve crf = crd.Trim(0, 0.999);
                    Curve intp = Curve.CreateInterpolatedCurve(crf.ToNurbsCurve().GrevillePoints(), 3);
                    crv = intp;
                }


                //Offset Value for Bounding Rectangle 
                     
                if (ro < 0.01)
                {
                    // Offsets below 0.01, including zero and negatives, become 0.1, so an input of
                    // 0.005 gives a wider gap than an input of 0.01.
                    ro = 0.1;
                }

                Polyline offsetPolyline = new Polyline(pts);
                Plane plane;
                // The points are joined in input order only to fit a plane and take a bounding
                // box. Fewer than two points give no NURBS curve and stop the solve with a
                // warning.
                Curve seedCrv = offsetPolyline.ToNurbsCurve();
                if (seedCrv == null)
                {
                    this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "At least two points are needed.");
                    return;
                }
                // The fitted plane is the one that every projection, rotation axis and offset
                // below uses.
                seedCrv.TryGetPlane(out plane);

                List<Point3d> itp = new List<Point3d>();
                // Seed points are projected onto the plane so that all growth starts in it.
                foreach(var s in pts) { itp.Add(plane.ClosestPoint(s));}
             

                //Curve Bounding Rectangle 
                BoundingBox bb = offsetPolyline.BoundingBox;
                
                List<Point3d> csAll = new List<Point3d>();
                List<Point3d> cs = new List<Point3d>();
                List<Point3d> csfll = new List<Point3d>();
                HashSet<Point3d> csall = new HashSet<Point3d>();

                csAll.AddRange(bb.GetCorners());
                // The world-aligned box has eight corners. Projecting them onto the plane and
                // collecting them in a HashSet drops exact duplicates, so for the default flat
                // grid the top and bottom corners coincide and only (0,0), (4,0), (4,4) and (0,4)
                // remain.
                foreach (var ti in csAll) { csall.Add(plane.ClosestPoint(ti)); }

                cs.AddRange(csall);

                //Resorting Points in ClockWise Direction 
                var v = (cs[0] - bb.Center);
                // Each corner gets its signed in-plane angle, measured about the box centre from
                // the first corner's direction (0 for the first corner). Sorting by these angles
                // orders the corners around the centre, so the closing polyline does not cross
                // itself.
                List<double> angs = new List<double>();
                 foreach (var v1 in cs)
                 { angs.Add(Vector3d.VectorAngle(v, v1 - bb.Center, plane)); }
                  
 
                 double[] angles = angs.ToArray();
                 Point3d[] pt2 = cs.ToArray();
                 Array.Sort(angles, pt2);
                 csfll.AddRange(pt2);
                 // Repeating the first corner closes the polyline so it can be offset as a loop.
                 csfll.Add(csfll[0]);
                 
                 // The offset is taken in a plane through the fitted origin with the fitted
                 // normal, using sharp corners. If it yields nothing, the solve ends with a
                 // warning.
                 Curve[] bndOffsets = new PolylineCurve(csfll).Offset(new Plane(plane.Origin, plane.ZAxis), ro, 0.01, CurveOffsetCornerStyle.Sharp);
                 if (bndOffsets == null || bndOffsets.Length == 0)
                 {
                    this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Points do not span an area, so no bounding rectangle can be built.");
                    return;
                 }
                 Curve Boundary = bndOffsets[0];
                 // The box diagonal is the extension length for every open copy, so each one can
                 // reach across the whole point spread; for the default grid it is about 5.66.
                 double maxdia = bb.Diagonal.Length;

                 //Internal Patterning 

                Random rd = new Random(sd);
                List<Curve> crvlct = new List<Curve>();
                List<double> chs = new List<double>();
                // Angles are spread evenly over the bound interval, including both ends. With
                // 0.6..2.6 and a count of 4, diff is 2/3 and the angles are 0.6, 1.267, 1.933 and
                // 2.6. A count of 1 gives only the interval minimum, and a count of 0 or less
                // gives no curves.
                double diff = cc > 1 ? domain.Length / (cc - 1) : 0;
                  
                 for (int i = 0; i < cc; i++)
                 {
                    chs.Add(domain.Min + i * diff);
                 }
                 
                 Transform Projc = Transform.PlanarProjection(plane);
                 // The base curve is copied before it is flattened onto the fitted plane, so the
                 // input geometry is not modified.
                 crv = crv.DuplicateCurve();
                 crv.Transform(Projc);

                 for (int i = 0; i < itp.Count; i++)
                 {
                    for (int j = 0; j < cc; j++)
                    {
                        // Jitter is drawn once per copy in point-then-angle order, so the same
                        // seed, inputs and point order reproduce the pattern. R of 0 gives
                        // Next(0,0), which is 0. R of 0.5 gives whole percents from 0 to 49 of a
                        // full turn, up to about 3.08 radians.
                        double rn = (double)rd.Next(0, Convert.ToInt32(ra * 100)) * 0.01 * 2 * Math.PI;

                        Curve cr = crv.DuplicateCurve();
                        // Each copy is moved so its start sits on the seed point. Open copies are
                        // then lengthened at the end by the box diagonal; closed copies keep their
                        // length.
                        cr.Translate(itp[i] - crv.PointAtStart);
                        if (!cr.IsClosed) cr = cr.Extend(CurveEnd.End , maxdia, CurveExtensionStyle.Smooth); 
                        
                        Curve cr1 = cr.DuplicateCurve();
                        // Rotation is about the plane normal through the seed, by the evenly
                        // spread angle plus the jitter.
                        cr1.Rotate(chs[j] + rn, plane.ZAxis, itp[i]);
                        crvlct.Add(cr1);
                    }
                 }
                 
                   
              List<Curve> uncut = new List<Curve>();
              foreach (var c in crvlct)
              {
                // Domains are set to 0..1 because CurveTriming treats the two parameters at a
                // crossing as how far each curve had grown.
                c.Domain = new Interval(0,1);  
                uncut.Add(c);
               }
                
              List<Curve> cuttings = new List<Curve>();
              // Order matters: curves are first cut against each other and re-extended, and only
              // then clipped to the boundary.
              cuttings.AddRange(TrimWithBndry(CurveTriming(uncut, maxdia), Boundary, plane));
              DA.SetDataList(0, cuttings);
              DA.SetData(1, Boundary);
               


            }

        }

      /// <summary>
      /// Clips each curve to the inside of the boundary. Boundary crossings, except those within
      /// 0.01 of either end, split the curve between 0 and 1, and a piece is kept only when its
      /// middle point lies inside the boundary in the given plane. With one crossing at 0.4 the
      /// breaks are 0, 0.4 and 1, and whichever piece has its midpoint inside survives. A curve
      /// that never meets the boundary is kept whole only if its own midpoint is inside.
      /// </summary>
      private List<Curve> TrimWithBndry(List<Curve> LstLn2, Curve Boundry, Plane ple)
        {
            List<Curve> crvs = new List<Curve>();
            List<double> brnks = new List<double>();

            foreach ( var i in LstLn2)
            {
                // The domain is reset to 0..1 so that the fixed break values 0, 0.01, 0.99 and 1
                // match the curve's parameters.
                i.Domain = new Interval(0, 1);
                CurveIntersections cvslf = Rhino.Geometry.Intersect.Intersection.CurveCurve(Boundry, i, 0.1
                    , 0.1);

                if (cvslf != null &&cvslf.Count > 0)
                {
                    brnks.Add(0);
                    foreach (var f in cvslf)
                    {
                        
                        if (f.ParameterB > 0.01 && f.ParameterB < 0.99) brnks.Add(f.ParameterB);

                    }
                    brnks.Add(1);
                    double[] srs = brnks.ToArray();
                    Array.Sort(srs);

                    brnks.Clear();

                    brnks.AddRange(srs);

                    //Trim
                    for (int k = 0; k < brnks.Count - 1; k++)
                    { 
                       Curve trmd = i.Trim(brnks[k], brnks[k + 1]);
                       trmd.Domain = new Interval(0, 1);
                        if (Boundry.Contains(trmd.PointAt(0.5), ple, 0.01) == PointContainment.Inside) crvs.Add(trmd);

                    }

                    // The break list is shared across curves and must be emptied before the next
                    // curve is processed.
                    brnks.Clear();
                }
                else
                {
                    if ( Boundry.Contains(i.PointAt(0.5), ple, 0.01) == PointContainment.Inside) crvs.Add(i);
                }
    

            }

           return crvs;
            
        }

        /// <summary>
        /// Re-grows cut curves whose new end no longer touches any other cut curve, which happens
        /// when the curve that stopped it was itself shortened later. LstLn1 holds the cut curves
        /// and X holds the uncut ones at the same indexes. A curve whose length equals its uncut
        /// version, or whose end lies within 0.01 of another cut curve, is kept as it is.
        /// </summary>
        private List<Curve> UnExtendedCurves(List<Curve> LstLn1, List<Curve> X, double ExtD)
        {
            List<Curve> fnl = new List<Curve>();
            List<double> ncnc1 = new List<double>();
            List<double> ncnc2 = new List<double>();


            for (int i = 0; i < LstLn1.Count; i++)
            {
                if (X[i].GetLength() != LstLn1[i].GetLength())
                {
                    for (int j = 0; j < LstLn1.Count; j++)
                    {
                        if (i != j)
                        {
                            double cpa;
                            // Collects the distance from this curve's end to the nearest point on
                            // each other cut curve; only the smallest distance is used.
                            LstLn1[j].ClosestPoint(LstLn1[i].PointAtEnd, out cpa);
                            double cls1 = LstLn1[j].PointAt(cpa).DistanceTo(LstLn1[i].PointAtEnd);
                            ncnc1.Add(cls1);
                        }
                    }
                    double[] ncnc1Sr = ncnc1.ToArray();
                    Array.Sort(ncnc1Sr);
                    ncnc1.Clear();
                    if (ncnc1Sr[0] > 0.01)
                    {
                        // A dangling end is extended by ExtD, and the old end's parameter tp is
                        // looked up on the extended curve because extension changes the
                        // parameterisation. Only crossings past tp count, so the curve can grow
                        // forward but not back.
                        Curve clea1 = LstLn1[i].Extend(CurveEnd.End, ExtD, CurveExtensionStyle.Smooth);
                        double tp;
                        clea1.ClosestPoint(LstLn1[i].PointAtEnd, out tp);
                        for (int k = 0; k < LstLn1.Count; k++)
                        {
                            if (i != k)
                            {
                                if (Rhino.Geometry.Intersect.Intersection.CurveCurve(clea1, LstLn1[k], 0.01, 0.01).Count > 0)
                                {
                                    CurveIntersections tps = Rhino.Geometry.Intersect.Intersection.CurveCurve(clea1, LstLn1[k], 0.01, 0.01);
                                    for (int l = 0; l < tps.Count; l++)
                                    {
                                        if (tps[l].ParameterA > tp) ncnc2.Add(tps[l].ParameterA);
                                    }
                                }
                            }

                        }
                        // The extension is cut at the nearest crossing ahead of the old end. If
                        // there is no such crossing, the full uncut curve from X is used instead.
                        if (ncnc2.Count > 0)
                        {
                            double[] pr2 = ncnc2.ToArray();
                            Array.Sort(pr2);
                            Curve clr = clea1.Trim(0, pr2[0]);
                            fnl.Add(clr);
                            ncnc2.Clear();

                        }
                        else fnl.Add(X[i]);
                    }
                    else fnl.Add(LstLn1[i]);
                }
                else fnl.Add(LstLn1[i]);

            }
            return fnl;
        }
        /// <summary>
        /// Applies the stopping rule. For each curve, every crossing with another curve where this
        /// curve's parameter is larger than the other's becomes a cut candidate, and the curve is
        /// trimmed from its start to the smallest candidate. With 0..1 domains, a crossing at 0.3
        /// on curve i and 0.5 on curve j lets i run through and cuts j at 0.5. Copies from the same
        /// seed meet at parameter 0 on both, so they never cut each other.
        /// </summary>
        private List<Curve> CurveTriming(List<Curve> X, double ExtD)
        {
            List<Curve> A1 = new List<Curve>();
            List<Curve> X1 = new List<Curve>();
            List<Curve> fnl = new List<Curve>();
            List<double> prm = new List<double>();
            for (int i = 0; i < X.Count; i++)
            {
                for (int j = 0; j < X.Count; j++)
                {
                    if (i != j)
                    {
                        if (Rhino.Geometry.Intersect.Intersection.CurveCurve(X[i], X[j], 0.01, 0.01).Count > 0)
                        {
                            CurveIntersections Bc = Rhino.Geometry.Intersect.Intersection.CurveCurve(X[i], X[j], 0.01, 0.01);
                            for (int k = 0; k < Bc.Count; k++)
                            {
                                if (Bc[k].ParameterA > Bc[k].ParameterB)
                                {
                                    prm.Add(Bc[k].ParameterA);
                                }
                            }
                        }
                        else
                        {
                            // A curve that misses another curve entirely contributes 1, the full
                            // length, as a candidate.
                            prm.Add(1);
                        }
                    }

                }
                // If every other curve crosses this one only where this one arrived first, there
                // is no candidate, and 1 keeps the curve whole.
                if (prm.Count == 0)
                    prm.Add(1);
                double[] prmAry = prm.ToArray();
                Array.Sort(prmAry);

                // A failed trim drops the curve from both lists together, which keeps the cut and
                // uncut versions at matching indexes for UnExtendedCurves.
                Curve crd = X[i].Trim(0, prmAry[0]);
                if (crd != null)
                {
                    A1.Add(crd);
                    X1.Add(X[i]);
                };

                prm.Clear();
            }

            fnl.AddRange( UnExtendedCurves(A1, X1, ExtD));

            return fnl;
        }


        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.Gill_B;
            }
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quarternary; }
        }

        /// <summary>
        /// This fixed GUID identifies the component type in saved Grasshopper definitions, so
        /// changing it breaks existing files.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("dc946d39-01e4-4d5f-9d41-9619a102bfe0"); }
        }
    }
}
