/*
 * Maps a curve from a source line onto a target line. A duplicate of the curve is first scaled
 * about the source start point by the ratio of the line lengths. It is then moved by a
 * plane-to-plane transform from a frame on the source line to a matching frame on the target line.
 * Each frame takes its X axis from its line's direction and its Y axis from that direction turned
 * 90 degrees about world Z, so the source start lands on the target start and the source direction
 * lines up with the target direction.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class MapToLine : GH_Component
    {
        public MapToLine()
            : base("MapToLine", "MapToLn",
                "map a Curve onto a Line",
                "Parakeet", "Curve")
        {
        }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Curves to map", GH_ParamAccess.item);
            pManager.AddLineParameter("Source Line", "SL", "Line to map curves from", GH_ParamAccess.item);
            pManager.AddLineParameter("Target Line", "T", "Line to map curves onto", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Mapped Curves", "C", "Mapped Curves", GH_ParamAccess.item);

        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            Curve crv = new Line ().ToNurbsCurve();
            Line Sline = default, Tline = default;
            if (!DA.GetData(0, ref crv)) return;
            if (!DA.GetData(1, ref Sline)) return;
            if (!DA.GetData(2, ref Tline)) return;
            // The transforms act on this duplicate, so the incoming curve object is left
            // untouched.
            crv = crv.DuplicateCurve();
            var sl = Sline.Length;
            var tl = Tline.Length;
            // Example: a source length of 2 and a target length of 6 give sr = 3, so the curve
            // grows threefold about the source start point.
            var sr = tl / sl;
            var tForm1 = Transform.Scale(Sline.PointAt(0), sr);
            crv.Transform(tForm1);
            // Line is a struct, so Siline is a separate value and transforming it leaves Sline
            // unchanged.
            var Siline = Sline;
            Siline.Transform(tForm1);
            var v1 = Siline.PointAt(1) - Siline.PointAt(0);
            var v2 = Siline.PointAt(1) - Siline.PointAt(0);
            v2.Rotate(Math.PI / 2, Vector3d.ZAxis);
            // The frame origin is the unscaled source start, which the scale leaves in place.
            // Plane unitizes its axes, so the scaled length of v1 does not change the frame.
            var pl1 = new Plane(Sline.PointAt(0), v1, v2);
            var p1 = Tline.PointAt(1) - Tline.PointAt(0);
            var p2 = Tline.PointAt(1) - Tline.PointAt(0);
            p2.Rotate(Math.PI / 2, Vector3d.ZAxis);
            var pl2 = new Plane(Tline.PointAt(0), p1, p2);
            // PlaneToPlane maps the source frame onto the target frame, so only position and
            // orientation change here; the size was already fixed by the scale.
            var xf = Transform.PlaneToPlane(pl1, pl2);
            crv.Transform(xf);
            DA.SetData(0, crv);
        }

        /// <summary>
        /// Blends two points with weight pr on p1 and weight 1 − pr on p2. For example, pr = 0.25
        /// gives the point a quarter of the way from p2 toward p1.
        /// </summary>
        public Point3d Av(Point3d p1, Point3d p2, double pr)
        {

            Point3d p = p1 * pr + (1 - pr) * p2;
            return p;
        }
        protected override System.Drawing.Bitmap Icon => Properties.Resources.MapToLn;

        public override GH_Exposure Exposure => GH_Exposure.primary;

        /// <summary>
        /// This GUID identifies the component in saved files and must stay fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("fd6252bc-f70a-47db-b084-be778323552c");
    }
}
