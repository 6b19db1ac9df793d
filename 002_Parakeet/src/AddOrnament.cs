/*
 * Copies a list of ornament curves from a reference frame, given by a direction line, to a frame
 * that sits on a base curve at a chosen parameter. Each frame takes its x-axis from a direction,
 * either the curve tangent or the line, and its y-axis from that direction turned 90° about world
 * Z. A single rigid plane-to-plane transform maps the line's frame onto the curve's frame and is
 * applied to every ornament copy. If Time.TimeChecking fails, only a warning is raised.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Geometry;
using System;
using System.Collections.Generic;

namespace Parakeet
{
    public class AddOrnament : GH_Component
    {
        public AddOrnament()
          : base("AddOrnament", "AddOrn", "map a Curve onto a Line", "Parakeet", "Curve")
        {
        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources.AddOrn;
        public override GH_Exposure Exposure => GH_Exposure.primary;

        public override Guid ComponentGuid => new Guid("c04aacd1-64db-4d18-9a55-94ea3ef28455");

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base Curves", "BC", "Base Curve", GH_ParamAccess.item);
            pManager.AddCurveParameter("Ornament Curves", "OCr", "Ornament Curves", GH_ParamAccess.list);
            pManager.AddLineParameter("Direction", "Dir", "The Direction of ornament", GH_ParamAccess.item);
            pManager.AddNumberParameter("parameter", "Pr", "The location of ornament on the Base Curve", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Relacate Ornaments", "PO", "Relacate Ornaments", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time TM = new Time();
            if (!TM.TimeChecking()) {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TM.GetMessage());
            }
            else
            {

                Curve Cv = new Line().ToNurbsCurve();
                List<Curve> Ornaments = new List<Curve>();
                Line Dir = new Line();
                double Prmt = 1.0;

                if (!DA.GetData(0, ref Cv)) return;
                if (!DA.GetDataList(1, Ornaments)) return;
                if (!DA.GetData(2, ref Dir)) return;
                if (!DA.GetData(3, ref Prmt)) return;

                // Setting the domain to 0..1 makes the parameter input a fraction of the domain.
                // For example, 0.5 is the parameter midpoint, which need not be the midpoint by
                // length.
                Cv.Domain = new Interval(0, 1);
                Vector3d V1 = Cv.TangentAt(Prmt);
                Vector3d Vtemp = V1;
                Vtemp.Rotate(Math.PI / 2, Vector3d.ZAxis);
                Plane P1 = new Plane(Cv.PointAt(Prmt), V1,Vtemp);

                // Only the line's start point and direction are used. Its length has no effect, so
                // the ornaments are never scaled.
                Vector3d V2 = Dir.PointAt(1) - Dir.PointAt(0);
                Vector3d Vtemp2 = V2;
                Vtemp2.Rotate(Math.PI / 2, Vector3d.ZAxis);
                Plane P2 = new Plane(Dir.PointAt(0), V2, Vtemp2);

                // Example: a line from (0,0,0) to (1,0,0) and a curve point at (5,0,0) with
                // tangent +Y give a 90° turn about Z plus a move to (5,0,0). An ornament point at
                // (1,0,0) therefore lands at (5,1,0).
                Transform Tr = Transform.PlaneToPlane(P2,P1);
                List<Curve> D = new List<Curve>();
                foreach (Curve crv in Ornaments) {
                    // Each input curve is copied, and the copy is transformed and returned.
                    Curve dup = crv.DuplicateCurve();
                    dup.Transform(Tr);
                    D.Add(dup);
                }

                DA.SetDataList(0, D);
            }
        }
    }
}
