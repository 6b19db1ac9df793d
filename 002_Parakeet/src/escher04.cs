/*
 * Grasshopper component that tiles a base plane with regular hexagons of side S and replaces their
 * sides with user curves, giving an Escher-style hexagonal tiling. SolveInstance builds one seed
 * hexagon and translates copies of it into offset rows. For each hexagon it rescales the curves to
 * a full side and maps curve 0 onto sides 0 and 3, curve 1 onto sides 2 and 5, and curve 2 onto
 * sides 1 and 4. Each hexagon's six pieces are joined and collected in one flat output list.
 */
using System;
using System.Collections.Generic;
using System.Linq;


using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper;

namespace Parakeet
{
    public class escher04 : GH_Component
    {
        public escher04()
          : base("Escher Hexagonal B", "EscherHexB", "Generates a Tiling of Custom Curves Based on a Square Grid [Best Known from Drawings of M. C. Escher (1898-1972)]", "Parakeet", "M.C.Escher Tilings")
        {
        }
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));

            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 2);

            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 5);

            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1.0);

            pManager.AddCurveParameter("Curves", "C", "1, 2 or 3 Custom Curves(of any Degree)[Curves Will Be Aligned / Mapped Respectively on Grid Edges]", GH_ParamAccess.list);


        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {

            ArabesquePattern.Time TCheck = new ArabesquePattern.Time();
            if (!TCheck.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TCheck.GetMessage()); return; }

            //-------------------------------------- lines

            Plane PL = new Plane(); double S = 0.0; int exX = 5, exY = 5;
            List<Curve> cr = new List<Curve>();

            if (!DA.GetData(0, ref PL)) { return; }
            if (!DA.GetData(1, ref exX)) { return; }
            if (!DA.GetData(2, ref exY)) { return; }
            if (!DA.GetData(3, ref S)) { return; }
            if (!DA.GetDataList(4, cr)) { return; }
            // Copies keep the in-place Scale calls below off the curves held by the input
            // parameter. A wrong curve count only posts a Blank-level message, and solving
            // continues.
            for (int k = 0; k < cr.Count; k++) { cr[k] = cr[k].DuplicateCurve(); }

            // input test

            if (cr.Count < 1 || cr.Count > 3) { AddRuntimeMessage(GH_RuntimeMessageLevel.Blank, "Number of Curves must be 1,2 or 3 Custom Curves "); }

            //------------------------------------ calculation

            List<Curve> Edges = new List<Curve>();

            // Every hexagon is appended to allenvelopes, which drives the curve mapping. The array
            // slot 0 holds the same polylines by grid position.
            Polyline[,,] envelopes = new Polyline[exY, exX, 3];
            List<Polyline> allenvelopes = new List<Polyline>();

            Polyline[] envelopeEdges = new Polyline[3];

            const double toRadians = Math.PI / 180;

            Point3d[] rawPts = new Point3d[7];
            Point3d[] rawPtsOut = new Point3d[7];
            Point3d[] rawPtsIn = new Point3d[7];

            // The seed walks six sides of length S, turning 60 degrees each time. With S = 1 on a
            // world XY plane the corners are (0,0), (1,0), (1.5, 0.866), (1, 1.732), (0, 1.732)
            // and (-0.5, 0.866), closing back at the origin. Segment k runs from corner k to
            // corner k + 1.
            rawPts[0] = PL.Origin;

            rawPts[1] = PL.XAxis * S + rawPts[0];

            Vector3d ptFromBC = PL.XAxis; ptFromBC.Rotate(60 * toRadians, PL.ZAxis);
            rawPts[2] = rawPts[1] + ptFromBC * S;


            Vector3d ptFromCD = PL.XAxis; ptFromCD.Rotate(120 * toRadians, PL.ZAxis);
            rawPts[3] = rawPts[2] + ptFromCD * S;


            Vector3d ptFromDE = PL.XAxis; ptFromDE = ptFromDE* -1;
            rawPts[4] = rawPts[3] + ptFromDE * S;

            Vector3d ptFromEF = ptFromDE; ptFromEF.Rotate(60 * toRadians, PL.ZAxis);
            rawPts[5] = rawPts[4] + ptFromEF * S;


            rawPts[6] = rawPts[0];

            // creates the mini envelope (seed)  

            Polyline rawA = new Polyline(rawPts); 
            envelopeEdges[0] = rawA; 


            // iteration for producing the grid

            for (int i = 0; i < exY; i++)
            {
                for (int j = 0; j < exX; j++)
                {

                    // Columns are 3S apart and rows are S times sin 60 apart, which is half a
                    // hexagon height. This gives exX * exY hexagons, 10 for the defaults of 2 and
                    // 5.
                    if (i % 2 == 0)
                    {
                        Vector3d offsetVectorA = PL.XAxis * 3 * j * S + PL.YAxis * Math.Sin(60 * toRadians) * i * S;

                        envelopes[i, j, 0] = rawA.Duplicate();
                        Transform M = Transform.Translation(offsetVectorA);
                        envelopes[i, j, 0].Transform(M);
                        allenvelopes.Add(envelopes[i, j, 0]);

                    }

                    if (i % 2 == 1)
                    {


                        // Odd rows shift 1.5S back along X so each hexagon nests between two
                        // hexagons of the row below. For S = 1, row 1 column 0 moves by (-1.5,
                        // 0.866) and shares the edge from (-0.5, 0.866) to (0, 1.732) with the row
                        // 0 hexagon.
                        Vector3d offsetVectorA = PL.XAxis * 3 * j * S + PL.YAxis * Math.Sin(60 * toRadians) * i * S  - PL.XAxis * 1.5 * S;

                        envelopes[i, j, 0] = rawA.Duplicate();
                        Transform M = Transform.Translation(offsetVectorA);
                        envelopes[i, j, 0].Transform(M);
                        allenvelopes.Add(envelopes[i, j, 0]);


                    }



                }
            }

            // iterative transformation

            List<Curve> seedCurves = new List<Curve>();

            foreach (Polyline p in allenvelopes)
            {
                List<Line> sideLines = new List<Line>();
                List<Curve> convertedLines = new List<Curve>();

                sideLines.AddRange(p.GetSegments());

                // Padding with references to curve 0 lets a single curve decorate all six sides.
                // Curves beyond the third are never read.
                if (cr.Count == 1)
                {
                    cr.Add(cr[0]);
                    cr.Add(cr[0]);
                }

                if (cr.Count == 2)
                {
                    cr.Add(cr[0]);
                }

                // scale each curve so that its end points span a full edge

                double lenSeed = cr[0].PointAtStart.DistanceTo(cr[0].PointAtEnd);
                // Each curve spans a whole side here, so its chord is scaled to S. A curve with
                // ends 0.5 apart and S = 2 is scaled by 4. Because the list entry itself is
                // scaled, later passes get a ratio of 1.
                double lenEdge = S;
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
                // The source frame sits at the curve start, with X along the chord and Y the chord
                // turned 90 degrees about the normal of the curve's own plane.
                Vector3d aeVecNormA = aeVecA;
                cr[0].TryGetPlane(out Plane seedPlaneA);
                aeVecNormA.Rotate(Math.PI / 2, seedPlaneA.ZAxis);
                Plane aePlaneA = new Plane(cr[0].PointAtStart, aeVecA, aeVecNormA);


                // The side 0 target frame sits at the side start, with X along the side and Y
                // turned about the base plane normal. Because chord and side have equal length,
                // the curve's ends land on the side's ends.
                Vector3d cutVecA = new Vector3d(sideLines[0].To - sideLines[0].From);
                Vector3d cutVecNormA = cutVecA;
                cutVecNormA.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneA = new Plane(sideLines[0].From, cutVecA, cutVecNormA);

                Curve transformCrvA = cr[0].DuplicateCurve();
                Transform transfCrvA = Transform.PlaneToPlane(aePlaneA, cutPlaneA);
                transformCrvA.Transform(transfCrvA);
                convertedLines.Add(transformCrvA);



                // Side 3 is read from its end back to its start. This gives a frame with the same
                // X and Y directions as side 0's, so this copy is a pure translation of the side 0
                // copy, by (0, 1.732) for S = 1. Opposite sides therefore carry matching shapes,
                // and neighbouring hexagons fit together.
                Vector3d cutVecHA = new Vector3d(sideLines[3].From - sideLines[3].To);
                Vector3d cutVecNormHA = cutVecHA;
                cutVecNormHA.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneHA = new Plane(sideLines[3].To, cutVecHA, cutVecNormHA);

                Curve transformCrvHA = cr[0].DuplicateCurve();
                Transform transfCrvHA = Transform.PlaneToPlane(aePlaneA, cutPlaneHA);
                transformCrvHA.Transform(transfCrvHA);
                convertedLines.Add(transformCrvHA);


                // [1] curve

                Vector3d aeVecB = new Vector3d(cr[1].PointAtEnd - cr[1].PointAtStart);
                // Curve 1 is applied the same way to side 2 and, as a translated copy, to the
                // opposite side 5.
                Vector3d aeVecNormB = aeVecB;
                cr[1].TryGetPlane(out Plane seedPlaneB);
                aeVecNormB.Rotate(Math.PI / 2, seedPlaneB.ZAxis);
                Plane aePlaneB = new Plane(cr[1].PointAtStart, aeVecB, aeVecNormB);


                Vector3d cutVecB = new Vector3d(sideLines[2].To - sideLines[2].From);
                Vector3d cutVecNormB = cutVecB;
                cutVecNormB.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneB = new Plane(sideLines[2].From, cutVecB, cutVecNormB);

                Curve transformCrvB = cr[1].DuplicateCurve();
                Transform transfCrvB = Transform.PlaneToPlane(aePlaneB, cutPlaneB);
                transformCrvB.Transform(transfCrvB);
                convertedLines.Add(transformCrvB);


                Vector3d cutVecHB = new Vector3d(sideLines[5].From - sideLines[5].To);
                Vector3d cutVecNormHB = cutVecHB;
                cutVecNormHB.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneHB = new Plane(sideLines[5].To, cutVecHB, cutVecNormHB);

                Curve transformCrvHB = cr[1].DuplicateCurve();
                Transform transfCrvHB = Transform.PlaneToPlane(aePlaneB, cutPlaneHB);
                transformCrvHB.Transform(transfCrvHB);
                convertedLines.Add(transformCrvHB);

                // [2] curve

                Vector3d aeVecC = new Vector3d(cr[2].PointAtEnd - cr[2].PointAtStart);
                // Curve 2 pairs side 1 with the opposite side 4 in the same way.
                Vector3d aeVecNormC = aeVecC;
                cr[2].TryGetPlane(out Plane seedPlaneC);
                aeVecNormC.Rotate(Math.PI / 2, seedPlaneC.ZAxis);
                Plane aePlaneC = new Plane(cr[2].PointAtStart, aeVecC, aeVecNormC);


                Vector3d cutVecC = new Vector3d(sideLines[1].To - sideLines[1].From);
                Vector3d cutVecNormC = cutVecC;
                cutVecNormC.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneC = new Plane(sideLines[1].From, cutVecC, cutVecNormC);

                Curve transformCrvC = cr[2].DuplicateCurve();
                Transform transfCrvC = Transform.PlaneToPlane(aePlaneC, cutPlaneC);
                transformCrvC.Transform(transfCrvC);
                convertedLines.Add(transformCrvC);



                Vector3d cutVecHC = new Vector3d(sideLines[4].From - sideLines[4].To);
                Vector3d cutVecNormHC = cutVecHC;
                cutVecNormHC.Rotate(Math.PI / 2, PL.ZAxis);
                Plane cutPlaneHC = new Plane(sideLines[4].To, cutVecHC, cutVecNormHC);

                Curve transformCrvHC = cr[2].DuplicateCurve();
                Transform transfCrvHC = Transform.PlaneToPlane(aePlaneC, cutPlaneHC);
                transformCrvHC.Transform(transfCrvHC);
                convertedLines.Add(transformCrvHC);

                // JOIN CURVES

                seedCurves.AddRange(Curve.JoinCurves(convertedLines));

                convertedLines.Clear();

                sideLines.Clear();
            }

            // The output is one flat list of the joined curves of all hexagons, and JoinCurves may
            // return more than one curve per hexagon.
            DA.SetDataList(0, seedCurves);

        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.ESH04;
            }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("282c509d-c440-4d74-a19b-2847e535a21d"); }
        }
    }
}
