/*
 * Draws a pinwheel of curves in one polyline cell, one curve per edge from the edge's start vertex
 * to the cell centre. SolveInstance reads the cell, the rotation factor Ra, the bulge factor Bf
 * (clamped to 0..1) and the degree. For every segment it sets a middle control point Bf of the way
 * from the vertex to the centre, pushed sideways by Ra. A non-polyline cell or a failed time check
 * gives only a warning and no output.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class GeometricPattern16 : GH_Component
    {
        public GeometricPattern16()
          : base("Pattern Genotype P", "PatternGenP",
              @"a Method of Generating Patterns on Custom Cells (Hint: Works Best with Cells from Parakeet’s “Tiling” Category)", "Parakeet", "Pattern Generation")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter(
                "Base Polylines", "B", "Base Polylines (Cells)",
                GH_ParamAccess.item);
            pManager.AddNumberParameter(
                "Rotatio Factor", " Fr", " Genotype's Rotation factor",
                GH_ParamAccess.item, .5);
            pManager.AddNumberParameter(
                "Bulge Factor", "Fb", "Genotype's Bulge factor",
                GH_ParamAccess.item, .5);
            pManager.AddIntegerParameter(
                "Degree", "D", "Curve's Degree",
                GH_ParamAccess.item, 2);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter(
                "Pattern", "P", "Geometric Pattern",
                GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time Time = new Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
            }
            else
            {
                Curve[] B = new Curve[1];
                double Ra = .5;
                int Deg = 2;
                double Bf = .5;

                if (!DA.GetData(0, ref B[0])) return;
                if (!DA.GetData(1, ref Ra)) return;
                if (!DA.GetData(2, ref Bf)) return;
                if (!DA.GetData(3, ref Deg)) return;
                // Clamping keeps the base of the middle control point on the segment from vertex
                // to centre; Ra is used as given.
                if (Bf < 0) { Bf = 0; }
                if (Bf > 1) { Bf = 1; }

                if (!B[0].TryGetPolyline(out Polyline BP))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Curve Should be a Polyline");
                    return;
                }
                Point3d BC = BP.CenterPoint();
                // The cell plane's normal is the axis for the sideways turn below.
                B[0].TryGetPlane(out Plane BPln);

                List<Curve> Crvs = new List<Curve>();
                List<Curve> RC = new List<Curve>();
                Crvs.AddRange(B[0].DuplicateSegments());

                foreach (Curve Crv in Crvs)
                {
                    Point3d[] Pts = new Point3d[3];
                    Pts[0] = Crv.PointAtStart;
                    // vector is the unit direction from vertex to centre scaled to length Ra, then
                    // turned a quarter turn about the plane normal so it runs across that
                    // direction; a negative Ra bends the curve the other way.
                    Vector3d vector = BC - Crv.PointAtStart;
                    vector.Unitize();
                    vector *= Ra;
                    vector.Rotate(Math.PI / 2, BPln.ZAxis);
                    // Example: vertex (0,0,0), centre (2,0,0), Bf .5, Ra .5 and normal +Z give
                    // vector (0,.5,0), so Pts[1] = (1,.5,0).
                    Pts[1] = Crv.PointAtStart * (1 - Bf) + BC * Bf + vector;
                    Pts[2] = BC;
                    // Each clamped curve starts on its vertex and ends on the centre, and every
                    // offset uses the same plane normal, so all curves turn the same way.
                    RC.Add(Curve.CreateControlPointCurve(Pts, Deg));
                }

                DA.SetDataList(0, RC);
            }

        }

        protected override Bitmap Icon
        {
            get
            {
                return Properties.Resources.rsz_103;
            }
        }

        public override GH_Exposure Exposure => GH_Exposure.tertiary;

        public override Guid ComponentGuid
        {
            get { return new Guid("83609d6e-79e0-4fa1-aa27-85853c9090b7"); }
        }
    }
}
