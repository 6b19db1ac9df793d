using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Data;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Square grid component that places user curves on the cell edges, with opposite edges getting
    /// the same curve shifted across, so neighbouring cells interlock.
    /// </summary>
    public class escher01 : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the escher01 class.
        /// </summary>
        public escher01()
          : base("Escher Quadriladeral A", "EscherQuadA",
              "Generates a Tiling of Custom Curves Based on a Square Grid [Best Known from Drawings of M. C. Escher (1898-1972)]",
              "Parakeet", "M.C.Escher Tilings")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 5);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 5);
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddCurveParameter("Curve(s)", "C", "1 or 2 Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges]", GH_ParamAccess.list);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Escherized! Network of Curves", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time instant = new ArabesquePattern.Time();

            if (!instant.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, instant.GetMessage());
                return;
            }

            Plane Pl = new Plane();
            double L1 = 0;
            int xv = new int();
            int yv = new int();
            List<Curve> C1 = new List<Curve>();

            if (!DA.GetData(0, ref Pl)) return;
            if (!DA.GetData(1, ref xv)) return;
            if (!DA.GetData(2, ref yv)) return;
            if (!DA.GetData(3, ref L1)) return;
            if (!DA.GetDataList(4, C1)) return;
            for (int k = 0; k < C1.Count; k++) { C1[k] = C1[k].DuplicateCurve(); }

            // Corners go counter-clockwise in the base plane: origin, +X, +X+Y, +Y, then back to
            // origin to close the square.
            Point3d[] seed = new Point3d[5];                                                                //Creates the Seed Polyline, Base Module for the Square Module
            seed[0] = Pl.Origin;
            seed[1] = seed[0] + Pl.XAxis * (L1);
            seed[3] = seed[0] + Pl.YAxis * (L1);
            seed[2] = seed[0] + Pl.XAxis * (L1) + Pl.YAxis * (L1);
            seed[4] = Pl.Origin;
            Polyline pline = new Polyline(seed);

            List < Polyline > pl = new List<Polyline>();
            for (int j = 0; j < yv; j++)
            {
                for (int i = 0; i < xv; i++)
                {
                    // Cell (i, j) is shifted by i cells along X and j cells along Y; with Size 2,
                    // cell (3, 1) starts at origin + 6X + 2Y.
                    Transform m = Transform.Translation(Pl.XAxis * (L1) * i + Pl.YAxis * (L1) * j);          //Creates a grid of polylines based in the original singular square polyline
                    Polyline pt = pline.Duplicate();
                    pt.Transform(m);
                    pl.Add(pt);
                }
            }
            

            List < Curve> curves = new List<Curve>();
            // A wrong curve count only adds a remark and the solve carries on.
            if (C1.Count < 1 || !(C1.Count < 3)) { AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Number of Curves must be 1 or 2 Custom Curves "); }

            foreach (Polyline pli in pl)
            {
                List<Line> lines = new List<Line>();
                List<Curve> tilings = new List<Curve>();
                lines.AddRange(pli.GetSegments());
                // Segments 0/2 and 1/3 are opposite edges; only cells whose opposite edges match
                // in length (within rounding) get curves.
                if (Math.Abs(lines[0].Length - lines[2].Length) < Rhino.RhinoMath.ZeroTolerance && Math.Abs(lines[1].Length - lines[3].Length) < Rhino.RhinoMath.ZeroTolerance && lines.Count == 4)
                {
                    // One input curve is reused on both edge pairs; the list stays at two items on
                    // later cells, so this only adds once.
                    if (C1.Count == 1) { C1.Add(C1[0]); } //If only 1 curve given for tiling, duplicate and use again (Rotated)

                    double L2 = C1[0].PointAtStart.DistanceTo(C1[0].PointAtEnd);
                    double L3 = lines[0].From.DistanceTo(lines[0].To);
                    // Scale is edge length divided by the curve's start-to-end chord; for a chord
                    // of 4 and a cell size of 1 the curve is scaled by 0.25.
                    double scale = L3 / L2;
                    // Scaling changes the local copy in C1, and later cells scale it again using
                    // the updated chord.
                    C1[0].Scale(scale);

                    double L4 = C1[1].PointAtStart.DistanceTo(C1[1].PointAtEnd);
                    double L5 = lines[1].From.DistanceTo(lines[1].To);
                    double scale_1 = L5 / L4;
                    C1[1].Scale(scale_1);

                    Vector3d tempV1 = new Vector3d(C1[0].PointAtEnd - C1[0].PointAtStart);                    //Orients/Positions Escher curve on top of the square edge of each polyline
                    Vector3d tempV2 = tempV1;
                    C1[0].TryGetPlane(out Plane P1);
                    tempV2.Rotate(Math.PI / 2, P1.ZAxis);
                    // Frame at the curve start with X along its chord, so PlaneToPlane lays the
                    // chord exactly on the cell edge.
                    Plane Pa = new Plane(C1[0].PointAtStart, tempV1, tempV2);
                    
                    Vector3d tempV3 = new Vector3d(lines[0].To - lines[0].From);
                    Vector3d tempV4 = tempV3;
                    pli.ToNurbsCurve().TryGetPlane(out Plane P2);
                    tempV4.Rotate(Math.PI / 2, P2.ZAxis);
                    Plane Pb = new Plane(lines[0].From, tempV3, tempV4);

                    Curve Ca = C1[0].DuplicateCurve();
                    Transform ta = Rhino.Geometry.Transform.PlaneToPlane(Pa, Pb);
                    Ca.Transform(ta);
                    tilings.Add(Ca);

                    Curve Cb = Ca.DuplicateCurve();
                    // The copy is moved from edge 0's start to edge 2's end, the corner opposite
                    // along Y, so the matching edge carries the same shape and neighbouring cells
                    // fit together.
                    Cb.Translate(new Vector3d(lines[2].To - lines[0].From));
                    tilings.Add(Cb);
                    //--------------------------------------------------
                    Vector3d tempV5 = new Vector3d(C1[1].PointAtEnd - C1[1].PointAtStart);                    //Curve 2 placement along edge 1/3
                    Vector3d tempV6 = tempV5;
                    C1[1].TryGetPlane(out Plane P3);
                    tempV6.Rotate(Math.PI / 2, P3.ZAxis);
                    Plane Pc = new Plane(C1[1].PointAtStart, tempV5, tempV6);

                    Vector3d tempV7 = new Vector3d(lines[1].To - lines[1].From);
                    Vector3d tempV8 = tempV7;
                    tempV8.Rotate(Math.PI / 2, P2.ZAxis);
                    Plane Pd = new Plane(lines[1].From, tempV7, tempV8);

                    Curve Cc = C1[1].DuplicateCurve();
                    Transform tc = Rhino.Geometry.Transform.PlaneToPlane(Pc, Pd);
                    Cc.Transform(tc);
                    tilings.Add(Cc);

                    Curve Cd = Cc.DuplicateCurve();
                    // In the same way, curve 2 is moved from edge 1's start to edge 3's end, its
                    // opposite corner along X.
                    Cd.Translate(new Vector3d(lines[3].To - lines[1].From));
                    tilings.Add(Cd);

                    // Joining the four edge curves gives one closed outline per cell when their
                    // ends meet.
                    curves.AddRange(Curve.JoinCurves(tilings));
                    tilings.Clear();
                    lines.Clear();
                }
            }
            DA.SetDataList(0, curves);
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.ESH01;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            // Grasshopper identifies the component in saved files by this GUID.
            get { return new Guid("57a434b2-6477-4fe3-8817-f78dae92466f"); }
        }
    }
}
