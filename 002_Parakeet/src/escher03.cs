/*
 * Grasshopper component that lays out rows of equilateral triangles on a base plane and replaces
 * every triangle side with user curves, giving an Escher-style trilateral tiling. SolveInstance
 * builds two seed triangles and translates copies of them into rows. For each triangle it then
 * splits the three sides at their midpoints, rescales the curves to half a side, and maps curve k
 * onto both halves of side k. The six pieces of each triangle are joined, and all results go to
 * one flat list output.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper;

namespace Parakeet
{
    public class escher03 : GH_Component
    {
        public escher03()
          : base("Escher Trilateral A", "EscherTriA", "Generates a Tiling of Custom Curves Based on a Square Grid [Best Known from Drawings of M. C. Escher (1898-1972)]", "Parakeet", "M.C.Escher Tilings")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {

            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0,0,0),new Point3d(1,0,0),new Point3d(0,1,0)));

            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 5);

            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 5);

            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1.0);

            pManager.AddCurveParameter("Curves", "C", "1, 2 or 3 Custom Curves (of any Degree)[Curves Will Be Aligned / Mapped Respectively on Grid Edges]", GH_ParamAccess.list);


        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Escherized! Network of Curves", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {

            ArabesquePattern.Time TCheck = new ArabesquePattern.Time();
            if (!TCheck.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TCheck.GetMessage()); return; }

            //-------------------------------------- lines

            Plane PL = new Plane(); double S = 0.0; int exX = 5, exY = 5;
            List<Curve> cr = new List<Curve>();

            // If any GetData call fails, the solve ends here with no output.
            if (!DA.GetData(0, ref PL)) { return; }
            if (!DA.GetData(1, ref exX)) { return; }
            if (!DA.GetData(2, ref exY)) { return; }
            if (!DA.GetData(3, ref S)) { return; }
            if (!DA.GetDataList(4, cr)) { return; }
            // Working on duplicates keeps the in-place Scale calls below from changing the curve
            // objects held by the input parameter. A wrong curve count only posts a Blank-level
            // message, and solving continues.
            for (int k = 0; k < cr.Count; k++) { cr[k] = cr[k].DuplicateCurve(); }

            // input test

            if (cr.Count < 1 || cr.Count > 3) { AddRuntimeMessage(GH_RuntimeMessageLevel.Blank, "Number of Curves must be 1,2 or 3 Custom Curves "); }

            //------------------------------------ calculation

            List<Curve> Edges = new List<Curve>();

            // primary "tri" with 120 degree angle

            Polyline[,,] tri = new Polyline[exY, exX, 2];
            // Every placed triangle is appended here in creation order. This list, not the tri
            // array, drives the curve mapping below.
            List<Polyline> allTri = new List<Polyline>();

            Polyline[] triEdges = new Polyline[2];
            Point3d[] rawPtsA = new Point3d[4];
            Point3d[] rawPtsB = new Point3d[4];

            const double toRadians = Math.PI / 180;

            // Seed A is an equilateral triangle of side S: the origin, a point S along X, then S
            // more at 120 degrees, closed back to the origin. With S = 1 on a world XY plane its
            // corners are (0,0), (1,0) and (0.5, 0.866).
            rawPtsA[0] = PL.Origin;
            rawPtsA[1] = PL.XAxis * S + rawPtsA[0];
            Vector3d AtoB = PL.XAxis; AtoB.Rotate(120 * toRadians, PL.ZAxis);
            rawPtsA[2] = rawPtsA[1] + AtoB * S;
            rawPtsA[3] = rawPtsA[0];

            // Seed B starts at A's second corner plus S at 60 degrees, which is (1.5, 0.866) for S
            // = 1. It then runs to A's apex and back to A's second corner. So it is the inverted
            // triangle sharing that edge, and A and B together form a rhombus.
            Vector3d BtoC = PL.XAxis; BtoC.Rotate(60 * toRadians, PL.ZAxis);
            rawPtsB[0] = rawPtsA[1] + BtoC * S;
            rawPtsB[1] = rawPtsA[2];
            rawPtsB[2] = rawPtsA[1];
            rawPtsB[3] = rawPtsA[1] + BtoC * S;

            // creates a mini envelope grid (seed)  

            Polyline rawA = new Polyline(rawPtsA); Polyline rawB = new Polyline(rawPtsB);
            triEdges[0] = rawA; triEdges[1] = rawB;


            // loop iteration for producing the grid

            for (int i = 0; i < exY; i++)
            {
                for (int j = 0; j < exX; j++)
                {



                    // Rows are S times sin 60 apart, which is the triangle height. Even rows place
                    // an A and B pair per column, starting at the plane origin. The last column
                    // adds one more A a further S along X, so a row of exX columns holds 2 * exX +
                    // 1 triangles, 11 for exX = 5.
                    if (i % 2 == 0)
                    {
                        Vector3d offsetVectorA = PL.XAxis * 1 * j * S + PL.YAxis * Math.Sin(60 * toRadians) * i * S;

                        tri[i, j, 0] = rawA.Duplicate();
                        Transform M = Transform.Translation(offsetVectorA);
                        tri[i, j, 0].Transform(M);
                        allTri.Add(tri[i, j, 0]);

                        tri[i, j, 1] = rawB.Duplicate();
                        Transform N = Transform.Translation(offsetVectorA);
                        tri[i, j, 1].Transform(N);
                        allTri.Add(tri[i, j, 1]);

                        // The extra A is stored in tri[i, j, 0] in place of the column's first A.
                        // Both of them stay in allTri.
                        if (j == exX - 1)
                        {
                            Vector3d offsetVectorB = offsetVectorA + PL.XAxis * S;
                            tri[i, j, 0] = rawA.Duplicate();
                            Transform MM = Transform.Translation(offsetVectorB);
                            tri[i, j, 0].Transform(MM);
                            allTri.Add(tri[i, j, 0]);
                        }



                    }

                    // Odd rows are shifted half a cell along X so their triangles nest against the
                    // row below.
                    if (i % 2 == 1)
                    {

                        Vector3d offsetVectorA = PL.XAxis * 1 * j * S + PL.XAxis * .5 * S + PL.YAxis * Math.Sin(60 * toRadians) * i * S;

                        // Column 0 of an odd row first adds a B one S to the left of the shifted
                        // start, which again gives 2 * exX + 1 triangles per row.
                        if (j == 0)
                        {
                            Vector3d MacroA = offsetVectorA + PL.XAxis * -S;

                            tri[i, j, 0] = rawB.Duplicate();
                            Transform M = Transform.Translation(MacroA);
                            tri[i, j, 0].Transform(M);
                            allTri.Add(tri[i, j, 0]);

                        }

                        tri[i, j, 0] = rawA.Duplicate();
                        Transform N = Transform.Translation(offsetVectorA);
                        tri[i, j, 0].Transform(N);


                        allTri.Add(tri[i, j, 0]);


                        tri[i, j, 1] = rawB.Duplicate();
                        Transform NN = Transform.Translation(offsetVectorA);
                        tri[i, j, 1].Transform(NN);
                        allTri.Add(tri[i, j, 1]);


                    }



                }
            }

            // iterative transformation

            List<Curve> Emm = new List<Curve>();

            // Each triangle is handled on its own. Its segments follow the seed point order, and
            // each side k yields two half-lines, cutLines 2k and 2k + 1.
            foreach (Polyline p in allTri)
            {
                List<Line> sideLines = new List<Line>();
                List<Line> cutLines = new List<Line>();
                List<Curve> convertedLines = new List<Curve>();

                sideLines.AddRange(p.GetSegments());

                foreach (Line l in sideLines)
                {
                    cutLines.Add(new Line(l.From, l.PointAt(0.5)));
                    cutLines.Add(new Line(l.PointAt(0.5), l.To));
                }

                // copy input curves if there are fewer than 3

                if (cr.Count == 1)
                {
                    // Missing curves are padded with references to curve 0, so a single input
                    // curve decorates all three sides. Once the list has three entries these
                    // checks no longer fire on later passes, and curves beyond the third are never
                    // read.
                    cr.Add(cr[0]);
                    cr.Add(cr[0]);
                }

                if (cr.Count == 2)
                {
                    cr.Add(cr[0]);
                }

                // scale each curve so that its end points span half an edge

                double lenSeed = cr[0].PointAtStart.DistanceTo(cr[0].PointAtEnd);
                // The target chord is half a side, because each curve covers one half-edge.
                double lenEdge = S / 2;
                // This is the ratio of the target chord to the curve's end-to-end distance. For S
                // = 1 and a curve whose ends are 4 apart, it is 0.125. The list entry itself is
                // scaled, so on later passes the chord already equals S / 2 and the ratio is 1.
                double lenSeedRatio = lenEdge / lenSeed;
                cr[0].Scale(lenSeedRatio);


                double lenSeedB = cr[1].PointAtStart.DistanceTo(cr[1].PointAtEnd);
                double lenSeedRatioB = lenEdge / lenSeedB;
                cr[1].Scale(lenSeedRatioB);


                double lenSeedC = cr[2].PointAtStart.DistanceTo(cr[2].PointAtEnd);
                double lenSeedRatioC = lenEdge / lenSeedC;
                cr[2].Scale(lenSeedRatioC);

                // [0] curve

                Vector3d aeVecA = new Vector3d(cr[0].PointAtEnd - cr[0].PointAtStart);
                // The source frame sits at the curve start, with X along the chord and Y being the
                // chord turned 90 degrees about the normal of the curve's own plane. The curve's
                // bend is therefore read relative to its chord.
                Vector3d aeVecNormA = aeVecA;
                cr[0].TryGetPlane(out Plane seedPlaneA);
                aeVecNormA.Rotate(Math.PI / 2, seedPlaneA.ZAxis);
                Plane aePlaneA = new Plane(cr[0].PointAtStart, aeVecA, aeVecNormA);

                // The target frame for the first half has its origin at the side start, X toward
                // the midpoint, and Y turned 90 degrees about the base plane normal. Because the
                // chord and the half-edge have equal length, PlaneToPlane places the curve's ends
                // exactly on the half-edge ends.
                Vector3d cutVecA = new Vector3d(cutLines[0].To - cutLines[0].From);
                Vector3d cutVecNormA = cutVecA;
                cutVecNormA.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneA = new Plane(cutLines[0].From, cutVecA, cutVecNormA);

                Curve transformCrvA = cr[0].DuplicateCurve();
                Transform transfCrvA = Transform.PlaneToPlane(aePlaneA, cutPlaneA);
                transformCrvA.Transform(transfCrvA);
                convertedLines.Add(transformCrvA);

                // The second half uses the side end as origin and points X back toward the
                // midpoint. Its X and Y axes are both the reverse of the first frame's, so this
                // copy is the first copy turned 180 degrees about the midpoint. The replaced side
                // is therefore point-symmetric and reads the same from either end.
                Vector3d cutVecHA = new Vector3d(cutLines[1].From - cutLines[1].To);
                Vector3d cutVecNormHA = cutVecHA;
                cutVecNormHA.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneHA = new Plane(cutLines[1].To, cutVecHA, cutVecNormHA);

                Curve transformCrvHA = cr[0].DuplicateCurve();
                Transform transfCrvHA = Transform.PlaneToPlane(aePlaneA, cutPlaneHA);
                transformCrvHA.Transform(transfCrvHA);
                convertedLines.Add(transformCrvHA);

                // [1] curve

                Vector3d aeVecB = new Vector3d(cr[1].PointAtEnd - cr[1].PointAtStart);
                Vector3d aeVecNormB = aeVecB;
                cr[1].TryGetPlane(out Plane seedPlaneB);
                aeVecNormB.Rotate(Math.PI / 2, seedPlaneB.ZAxis);
                Plane aePlaneB = new Plane(cr[1].PointAtStart, aeVecB, aeVecNormB);

                Vector3d cutVecB = new Vector3d(cutLines[2].To - cutLines[2].From);
                Vector3d cutVecNormB = cutVecB;
                cutVecNormB.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneB = new Plane(cutLines[2].From, cutVecB, cutVecNormB);

                Curve transformCrvB = cr[1].DuplicateCurve();
                Transform transfCrvB = Transform.PlaneToPlane(aePlaneB, cutPlaneB);
                transformCrvB.Transform(transfCrvB);
                convertedLines.Add(transformCrvB);

                Vector3d cutVecHB = new Vector3d(cutLines[3].From - cutLines[3].To);
                Vector3d cutVecNormHB = cutVecHB;
                cutVecNormHB.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneHB = new Plane(cutLines[3].To, cutVecHB, cutVecNormHB);

                Curve transformCrvHB = cr[1].DuplicateCurve();
                Transform transfCrvHB = Transform.PlaneToPlane(aePlaneB, cutPlaneHB);
                transformCrvHB.Transform(transfCrvHB);
                convertedLines.Add(transformCrvHB);

                // [2] curve

                Vector3d aeVecC = new Vector3d(cr[2].PointAtEnd - cr[2].PointAtStart);
                Vector3d aeVecNormC = aeVecC;
                cr[2].TryGetPlane(out Plane seedPlaneC);
                aeVecNormC.Rotate(Math.PI / 2, seedPlaneC.ZAxis);
                Plane aePlaneC = new Plane(cr[2].PointAtStart, aeVecC, aeVecNormC);

                Vector3d cutVecC = new Vector3d(cutLines[4].To - cutLines[4].From);
                Vector3d cutVecNormC = cutVecC;
                cutVecNormC.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneC = new Plane(cutLines[4].From, cutVecC, cutVecNormC);

                Curve transformCrvC = cr[2].DuplicateCurve();
                Transform transfCrvC = Transform.PlaneToPlane(aePlaneC, cutPlaneC);
                transformCrvC.Transform(transfCrvC);
                convertedLines.Add(transformCrvC);

                Vector3d cutVecHC = new Vector3d(cutLines[5].From - cutLines[5].To);
                Vector3d cutVecNormHC = cutVecHC;
                cutVecNormHC.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneHC = new Plane(cutLines[5].To, cutVecHC, cutVecNormHC);

                Curve transformCrvHC = cr[2].DuplicateCurve();
                Transform transfCrvHC = Transform.PlaneToPlane(aePlaneC, cutPlaneHC);
                transformCrvHC.Transform(transfCrvHC);
                convertedLines.Add(transformCrvHC);

                // JOIN CURVES

                Emm.AddRange(Curve.JoinCurves(convertedLines));

                convertedLines.Clear();
                cutLines.Clear();
                sideLines.Clear();

            }

            // JoinCurves links each triangle's six pieces end to end and can return more than one
            // curve per triangle. Everything is sent out as one flat list with no grouping per
            // triangle.
            DA.SetDataList(0, Emm);
        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.ESH03;
            }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("ed4ee104-6405-4139-bc83-9a32a05d7fd4"); }
        }
    }
}
