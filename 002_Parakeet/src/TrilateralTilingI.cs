/*
 * Tiles the plane with a triangle and its half-turn copy. The triangle's edges are sorted by
 * length, and the copy is turned 180° about the midpoint of the longest edge, so the pair forms a
 * parallelogram. Both are then translated over a U by V grid whose steps come from the two shorter
 * edges. Any curve that is not a three-edge polyline gives a warning and an empty list.
 */
using System;
using System.Collections.Generic;

using Rhino;
using Rhino.Geometry;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Data;


namespace Parakeet
{
    public class TrilateralTilingI : GH_Component
    {
        public TrilateralTilingI() : base("Trilateral Tiling I", "TriTiling I", "Generates a Tiling (Grid) based on any irregular/regular Trilateral Curve (any Closed Polyline with 3 points and 3 edges)", "Parakeet", "Tiling") { }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Based Curve", "C", "Trilateral Base Curve (any Closed Polyline with 3 points and 3 edges)",GH_ParamAccess.item);
            pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in  U direction", GH_ParamAccess.item, 5);
            pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in  V direction", GH_ParamAccess.item, 5);
        }
      
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Trilateral Tiling I", "TT", "Trilateral Tiling", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, T.GetMessage());
                return;
            }

            Curve[] crv = new Curve[1];
            int U = 5;
            int V = 5;
            if (!DA.GetData("Based Curve", ref crv[0])) { return; }
            if (!DA.GetData("U Count", ref U)) { return; }
            if (!DA.GetData("V Count", ref V)) { return; }

            Polyline Plg;
            // Plg stays null when the curve is not a polyline; the check below catches that case
            // along with wrong edge counts.
            crv[0].TryGetPolyline(out Plg);


            // construct outputs

            List<Curve> T1 = new List<Curve>();

            if (Plg != null && Plg.GetSegments().Length == 3)
            {
                Line[] Lins = new Line[3]; double[] MG = new double[3];
                Lins = Plg.GetSegments();
                for (int i = 0; i < 3; i++)
                {
                    MG[i] = Lins[i].Length;
                }
                // Array.Sort reorders the lines by their lengths, shortest first, so Lins[2] is
                // the longest edge; lines of equal length may end up in either order.
                Array.Sort(MG, Lins);

                Plane P;
                crv[0].TryGetPlane(out P);
                Curve CB = crv[0].DuplicateCurve();
                // Half-turning about the longest edge's midpoint swaps that edge's ends, so the
                // copy shares the edge and the pair forms a parallelogram. For a 3-4-5 right
                // triangle with its legs on the axes, the pair is a 3 by 4 rectangle.
                CB.Rotate(RhinoMath.ToRadians(180), P.Normal, Lins[2].PointAt(0.5));

                // The grid steps are the shortest edge taken from start to end and the middle edge
                // taken from end to start; in the 3-4-5 case, the copies step 3 and 4 units along
                // the legs.
                Vector3d Bpt = Lins[0].To - Lins[0].From;
                Vector3d Dpt = Lins[1].From - Lins[1].To;

                // Each cell adds the triangle and then its copy, giving 2·U·V curves; zero or
                // negative counts give none.
                for (int i = 0; i < U; i++)
                {
                    for (int j = 0; j < V; j++)
                    {
                        Vector3d BA = new Vector3d(0, 0, 0);
                        BA = new Vector3d((Bpt * i) + (Dpt * j));

                        Curve C1 = crv[0].DuplicateCurve();
                        Curve C2 = CB.DuplicateCurve();

                        C1.Translate(BA);
                        C2.Translate(BA);

                        T1.Add(C1);
                        T1.Add(C2);
                    }
                }

            }
            else
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Base Polygon Should Exactly Have 3 Points and 3 Edges");
            }
            // output parameters
            DA.SetDataList("Trilateral Tiling I", T1);
        }

        protected override System.Drawing.Bitmap Icon { get { return Properties.Resources.tri_I; } }

        public override GH_Exposure Exposure { get { return GH_Exposure.quarternary; } }

        public override Guid ComponentGuid { get { return new Guid("60824321-a4d0-4543-a5a7-1a49f4212b99"); } }
    }
}
