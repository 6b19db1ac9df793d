/*
 * Builds a Grasshopper component that draws a ring of scissor elements around a plane origin and
 * folds them by a deployment factor. SolveInstance makes one pair of bent three-point polylines,
 * rotates each about their shared middle point by an angle scaled by the factor, and slides the
 * pair along X by the distance from the origin to where the line between their loose ends crosses
 * the X axis. The pair is then copied N times around the origin. Offs turns each polyline into a
 * closed outline of the given width, and outlines and bare polylines go to two trees with one
 * branch per copy.
 */
using System;
using System.Collections.Generic;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using static Parakeet.ArabesquePattern;


// In order to load the result of this wizard, you will also need to
// add the output bin/ folder of this project to the list of loaded
// folder in Grasshopper.
// You can use the _GrasshopperDeveloperSettings Rhino command for that.

namespace Parakeet
{
    public class scissors : GH_Component
    {
        public scissors()
          : base("Scissors", "Scissor",
              "Simulates Deployable Circular Scissor Structure",
              "Parakeet", "Util")
        {

        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // Its Z axis is the axis of every rotation and its X axis sets the direction of the
            // first segment.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // Values of 3 or less are raised to 3 in SolveInstance.
            pManager.AddIntegerParameter("Number of Elements", "E", "Number of Scissor Elements", GH_ParamAccess.item, 5);
            // Passed to Offs as the offset distance on each side, so an outline spans twice this
            // value across.
            pManager.AddNumberParameter("Width", "W", "Width of Scissor Elements", GH_ParamAccess.item, 1);
            // Length of each of the two straight segments in every member polyline.
            pManager.AddNumberParameter("Size", "S", "Size of Scissor Elements", GH_ParamAccess.item, 10);
            // Scales the deployment angle linearly; 0 leaves the members unturned and 1 turns each
            // by twice (90 minus 180/N) degrees. The value is not clamped.
            pManager.AddNumberParameter("Deployment Factor", "Df", "a Normalized Number [Between 0~1] to " +
                "determine current status of the Scissor Structure", GH_ParamAccess.item, 0.25);

        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // Both trees hold one branch per copy, each with the left member followed by the right
            // member.
            pManager.AddCurveParameter("Scissors", "SS", "Scissor Structure ", GH_ParamAccess.tree);
            pManager.AddCurveParameter("Scissors Lines", "SSl", "Lines of Scissor Structure", GH_ParamAccess.tree);
            // Hides the line output's preview so only the outlines are drawn.
            pManager.HideParameter(1);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {

            Time t = new Time();
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
                return;
            }


            #region Inputs
            Plane P = new Plane();
            int N_Pattern_El=3;
            double S_Elements = 10;
            double W_Elements = 1;
            double D_Factor = 0.5;

            if (!DA.GetData(0, ref P)) { return; }

            if (!DA.GetData(1, ref N_Pattern_El)) { return; }
            if (!DA.GetData(2, ref W_Elements)) { return; }
            if (!DA.GetData(3, ref S_Elements)) { return; }
            if (!DA.GetData(4, ref D_Factor)) { return; }

            // Zero or negative counts would make the angles below infinite or negative, so
            // anything under 3 becomes 3.
            if(N_Pattern_El <= 3)
            {
                N_Pattern_El = 3;
            }

            #endregion

            //Calculate The Elements
            double angle_pattern = (2 * Math.PI) / N_Pattern_El;
            // For N = 5: angle_pattern is 72 degrees between copies and angle_element is 36
            // degrees.
            double angle_element = Math.PI / N_Pattern_El;

            Point3d A = P.Origin;
            Vector3d v_1 = S_Elements * P.XAxis;
            Point3d B = P.Origin + v_1;
            Vector3d v_1R = v_1;
            v_1R.Rotate(angle_pattern, P.ZAxis);
            Vector3d v_1L = v_1;
            v_1L.Rotate(-1 * angle_pattern, P.ZAxis);

            // C bends by +angle_pattern at B and D by -angle_pattern, so the two members share
            // segment A-B and mirror each other across the X axis.
            Point3d C = B + v_1R;
            Point3d D = B + v_1L;

            Point3d[] ptnsL = new Point3d[3] { A, B, C };
            Point3d[] ptnsR = new Point3d[3] { A, B, D };

            Polyline plL = new Polyline(ptnsL);
            Polyline plR = new Polyline(ptnsR);
            //Deploy The Elements
            Polyline plL_dp = plL.Duplicate();
            // For N = 5 and factor 0.25: (90 - 36) * 2 * 0.25 = 27 degrees; the left member turns
            // by this about B and the right member by its negative.
            double angle_Deploy = (((Math.PI/2) - angle_element) * 2)*D_Factor;
            // At exactly 0.5 the turn equals 90 - 180/N degrees, which makes the line from the
            // left member's end to the right member's start parallel to the X axis, so the
            // intersection below would have no single point; the small nudge keeps them apart.
            if(D_Factor == 0.5)
            {
                angle_Deploy -= 0.00001;
            }
            Transform transformLA = Transform.Rotation(angle_Deploy, P.ZAxis, B);        
            plL_dp.Transform(transformLA);
            Polyline plR_dp = plR.Duplicate();
            Transform transformRA = Transform.Rotation(-1 * angle_Deploy, P.ZAxis, B);
            plR_dp.Transform(transformRA);

            //Fit Deployed Element to Scissor module
            Line l = new Line(plL_dp.ToPolylineCurve().PointAtEnd , plR_dp.PointAt(0));
            Vector3d DLremend = plL_dp.ToPolylineCurve().PointAtEnd - plR_dp.PointAt(0);
            Line lx = new Line(P.Origin, P.XAxis);
            double t1, t2;
            // The last argument false treats both lines as infinite, so the crossing may lie
            // beyond either segment.
            Intersection.LineLine(l, lx, out t1, out t2, 0.01, false);
            Point3d newEnd = l.PointAt(t1);
            // The distance is unsigned, so the pair always moves along +X.
            double distance = newEnd.DistanceTo(P.Origin);
            Transform transformLT = Transform.Translation(P.XAxis * distance);
            plL_dp.Transform(transformLT);
            plR_dp.Transform(transformLT);

            Vector3d v2 = DLremend;
            v2.Rotate(Math.PI / 2, P.ZAxis);
            Plane deployPlane = new Plane(P.Origin, DLremend, v2);
            
            DataTree<Curve> S = new DataTree<Curve>();
            DataTree<Polyline> L = new DataTree<Polyline>();
            // Copy i is rotated i * angle_pattern about the origin; for N = 5 the copies sit at 0,
            // 72, 144, 216 and 288 degrees.
            for (int i = 0; i < N_Pattern_El; i++)
            {
                Transform transform_I = Transform.Rotation(i * angle_pattern, P.ZAxis, P.Origin);

                // Duplicates keep plL_dp and plR_dp unchanged for the next copy, since Transform
                // alters a polyline in place.
                Polyline plLL = plL_dp.Duplicate();
                Polyline plRR = plR_dp.Duplicate();

                // The outline is built from the unrotated polyline and then given the same
                // rotation, so outline and polyline stay aligned.
                Curve co = Offs(plLL, W_Elements, P);
                co.Transform(transform_I);
                Curve co2 = Offs(plRR, W_Elements, P);
                co2.Transform(transform_I);
                plLL.Transform(transform_I);
                plRR.Transform(transform_I);
                S.Add(co, new GH_Path(i));
                S.Add(co2, new GH_Path(i));
                L.Add(plLL, new GH_Path(i));
                L.Add(plRR, new GH_Path(i));
            }

            DA.SetDataTree(0, S);
            DA.SetDataTree(1, L);
            
        }
        /// <param name="pl">input polyline a 3 points polyline</param>
        /// <param name="d">distance value</param>
        public Curve Offs(Polyline pl, double d, Plane x)
        {
            // Builds a closed band around the polyline: offsets at +d and -d in plane x with round
            // corners, caps the open ends with straight lines, joins these four curves, then
            // unions the band with two circles of radius d. Each offset and the union are read at
            // index 0, so each must return at least one curve.
            List<Curve> crvs = new List<Curve>();
            List<Curve> crvs2 = new List<Curve>();
            List<Curve> crvss = new List<Curve>();

            Curve c1 = pl.ToNurbsCurve().Offset(x, d, 0.01, CurveOffsetCornerStyle.Round)[0];
            Curve c2 = pl.ToNurbsCurve().Offset(x, -1 * d, 0.01, CurveOffsetCornerStyle.Round)[0];
            Line l1 = new Line(c1.PointAtEnd, c2.PointAtEnd);
            Curve cc1 = l1.ToNurbsCurve();
            Line l2 = new Line(c1.PointAtStart, c2.PointAtStart);
            Curve cc2 = l2.ToNurbsCurve();

            crvs.Add(c1); crvs.Add(c2); crvs.Add(cc1); crvs.Add(cc2);
            crvs2.AddRange(Curve.JoinCurves(crvs));
            // Each circle lies in a plane through its centre point with x's Z axis as normal, and
            // its radius d matches the band's half-width.
            Circle cr1 = new Circle(new Plane(pl.PointAt(0), x.ZAxis), d);
            Circle cr2 = new Circle(new Plane(pl.PointAt(4), x.ZAxis), d);
            NurbsCurve ncr1 = cr1.ToNurbsCurve();
            NurbsCurve ncr2 = cr2.ToNurbsCurve();
            crvs2.Add(ncr1);
            crvs2.Add(ncr2);
            // Uses the same 0.01 tolerance as the offsets; only the first resulting region is
            // returned.
            crvss.AddRange(Curve.CreateBooleanUnion(crvs2, 0.01));
            return crvss[0];


        }

        /// <summary>
        /// The Exposure property controls where in the panel a component icon 
        /// will appear. There are seven possible locations (primary to septenary), 
        /// each of which can be combined with the GH_Exposure.obscure flag, which 
        /// ensures the component will only be visible on panel dropdowns.
        /// </summary>
        public override GH_Exposure Exposure
        {
            // Places the component in the fourth section of its panel.
            get { return GH_Exposure.quarternary; }
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.sic_sharp;
            }
        }

        /// <summary>
        /// Each component must have a unique Guid to identify it. 
        /// It is vital this Guid doesn't change otherwise old ghx files 
        /// that use the old ID will partially fail during loading.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("e50248e2-3aeb-45fd-a228-9283c5264667"); }
        }
    }
}
