/*
 * Builds a periodic tiling of one fixed pentagon on a chosen plane and outputs the tiles as closed
 * polylines, twelve per grid cell. The pentagon is scaled and placed on the base plane. More
 * copies are then laid edge to edge by frame-to-frame mappings that read corners from earlier
 * copies, so the placement steps must run in their written order. Six placed tiles are given a
 * half turn about the midpoint of one edge to make the other six. The twelve-tile block is then
 * translated along two lattice vectors taken from those tiles.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class Pentagonal_Tiling_T15 : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Pentagonal_Tiling_T15 class.
        /// </summary>
        public Pentagonal_Tiling_T15()
          : base("Pentagonal Tiling 15", "PTiling 15",
              "Creates a Euclidean Iregular Pentagonal tiling",
              "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // The default is the world XY plane; the placed tile's middle-left corner lands on
            // this plane's origin and its local axes follow the plane's axes.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // The fixed pentagon is scaled by Size/4 about its middle-left corner, so Size 0
            // collapses every tile to a single point.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1.0);
            // Each grid cell holds twelve tiles, so the defaults of 5 by 1 give 60 polylines, and
            // zero or negative counts give an empty list.
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 5);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 1);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When the time check fails, the component shows the check's message as a warning and
            // sets no output.
            Time T = new Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }

            Plane Base = new Plane();
            double size = 1.0;
            int extendX = 5;
            int extendY = 5;

            if (!DA.GetData(0, ref Base)) return;
            if (!DA.GetData(1, ref size)) return;
            if (!DA.GetData(2, ref extendX)) return;
            if (!DA.GetData(3, ref extendY)) return;

            List<Point3d> insidePtsA = new List<Point3d>();
            List<Point3d> outsidePtsB = new List<Point3d>();
            List<Point3d> outsidePtsC = new List<Point3d>();
            List<Point3d> outsidePtsD = new List<Point3d>();
            List<Point3d> outsidePtsE = new List<Point3d>();
            List<Polyline> TilePolylines = new List<Polyline>();
            List<Polyline> Tiling = new List<Polyline>();

            double SQRT3 = System.Math.Sqrt(3);
            //Pentagon corner points
            Point3d O = new Point3d(5 - 5 * SQRT3, 1 + SQRT3, 0); //Top Left
            Point3d A = new Point3d(5 - 5 * SQRT3, 5 - 3 * SQRT3, 0); //Middle Left
            Point3d fB = new Point3d(1 - SQRT3, -7 + SQRT3, 0); //Bottom
            Point3d fC = new Point3d(-1 + SQRT3, -1 - SQRT3, 0); //Right
            Point3d fD = new Point3d(1 - SQRT3, 1 + SQRT3, 0); //Top Right

            // The start point is added again at the end so the polyline closes; indices 0 to 4 are
            // the five corners and index 5 repeats index 0.
            List<Point3d> TilePts = new List<Point3d>();
            TilePts.Add(O);
            TilePts.Add(A);
            TilePts.Add(fB);
            TilePts.Add(fC);
            TilePts.Add(fD);
            TilePts.Add(O);


            Polyline Tile = new Polyline(TilePts);
            // Scaling about A keeps A fixed: with Size 1 the factor is 0.25, so O, which sits 4√3
            // − 4 ≈ 2.928 above A, ends up about 0.732 above it.
            var ContTransA = Transform.Scale(A, size / 4);
            Tile.Transform(ContTransA);
            // Maps the world frame at A onto Base, putting A on the plane origin; with Size 1 the
            // bottom corner then lies near (0.732, −1.268) in plane coordinates.
            Transform TSA = Transform.PlaneToPlane(new Plane(A, new Vector3d(1, 0, 0), new Vector3d(0, 1, 0)), Base);
            Tile.Transform(TSA);
            // For the degree-1 curve of a polyline the Greville points are its vertices in order,
            // so insidePtsA[k] is corner k of the placed tile.
            insidePtsA.AddRange(Tile.ToNurbsCurve().GrevillePoints());
            TilePolylines.Add(Tile);

            Polyline TileA1 = Tile.Duplicate();
            // Source frame at corner 2 with x along edge 3→2, target at corner 4 with x along edge
            // 0→4; the target y is turned the other way about the normal, which flips handedness,
            // so this copy is mirrored as it moves.
            Vector3d TileRefA = insidePtsA[2] - insidePtsA[3];
            Vector3d TileRefA2 = TileRefA;
            TileRefA2.Rotate(Math.PI / 2, Base.ZAxis);
            Vector3d TileRefB = insidePtsA[4] - insidePtsA[0];
            Vector3d TileRefB2 = TileRefB;
            TileRefB2.Rotate((Math.PI / 2), -Base.ZAxis);
            Transform MapTileRef1 = Transform.PlaneToPlane(new Plane(insidePtsA[2], TileRefA, TileRefA2), new Plane(insidePtsA[4], TileRefB, TileRefB2));
            TileA1.Transform(MapTileRef1);
            TilePolylines.Add(TileA1);
            outsidePtsD.AddRange(TileA1.ToNurbsCurve().GrevillePoints());

            Polyline TileA2 = Tile.Duplicate();
            // Both frames turn y the same way, so this copy is only moved and rotated: corner 2
            // lands on corner 1 and edge 3→2 lies along edge 0→1.
            Vector3d TileRefC = insidePtsA[2] - insidePtsA[3];
            Vector3d TileRefC2 = TileRefC;
            TileRefC2.Rotate((Math.PI / 2), Base.ZAxis);
            Vector3d TileRefD = insidePtsA[1] - insidePtsA[0];
            Vector3d TileRefD2 = TileRefD;
            TileRefD2.Rotate((Math.PI / 2), Base.ZAxis);
            Transform MapTileRefA = Transform.PlaneToPlane(new Plane(insidePtsA[2], TileRefC, TileRefC2), new Plane(insidePtsA[1], TileRefD, TileRefD2));
            TileA2.Transform(MapTileRefA);
            TilePolylines.Add(TileA2);

            Polyline TileA3 = Tile.Duplicate();
            // The copy's corner 1 goes to corner 4 of TileA1, with edge 0→1 along that tile's edge
            // 0→4; the opposite y turn mirrors it, and outsidePtsD must already be filled.
            Vector3d TileRefB11 = insidePtsA[1] - insidePtsA[0];
            Vector3d TileRefB12 = TileRefB11;
            TileRefB12.Rotate((Math.PI / 2), Base.ZAxis);
            Vector3d TileRefE1 = outsidePtsD[4] - outsidePtsD[0];
            Vector3d TileRefE12 = TileRefE1;
            TileRefE12.Rotate((Math.PI / 2), -Base.ZAxis);
            Transform MapTileRef2 = Transform.PlaneToPlane(new Plane(insidePtsA[1], TileRefB11, TileRefB12), new Plane(outsidePtsD[4], TileRefE1, TileRefE12));
            TileA3.Transform(MapTileRef2);
            TilePolylines.Add(TileA3);
            outsidePtsB.AddRange(TileA3.ToNurbsCurve().GrevillePoints());

            Polyline TileA4 = TileA3.Duplicate();
            // Both frames share origin outsidePtsB[4] and the direction of edge 3→4, so this
            // mapping keeps that edge fixed and at most mirrors the copy across it, depending on
            // which side the two y vectors fall.
            Vector3d TileRefC11 = outsidePtsB[4] - outsidePtsB[3];
            Vector3d TileRefC12 = TileRefB11;
            TileRefC12.Rotate((Math.PI / 2), Base.ZAxis);
            Vector3d TileRefF1 = outsidePtsB[4] - outsidePtsB[3];
            Vector3d TileRefF12 = TileRefE1;
            TileRefF12.Rotate((Math.PI / 2), -Base.ZAxis);
            Transform MapTileRef3 = Transform.PlaneToPlane(new Plane(outsidePtsB[4], TileRefC11, TileRefC12), new Plane(outsidePtsB[4], TileRefF1, TileRefF12));
            TileA4.Transform(MapTileRef3);
            TilePolylines.Add(TileA4);

            Polyline TileA5 = TileA3.Duplicate();
            // Corner 0 of the TileA3 copy is sent to that tile's corner 3, with edge 1→0 along
            // edge 2→3; the y directions come from the earlier vectors TileRefB11 and TileRefE1
            // and set each frame's handedness.
            Vector3d TileRefC41 = outsidePtsB[0] - outsidePtsB[1];
            Vector3d TileRefC42 = TileRefB11;
            TileRefC42.Rotate((Math.PI / 2), Base.ZAxis);
            Vector3d TileRefF41 = outsidePtsB[3] - outsidePtsB[2];
            Vector3d TileRefF42 = TileRefE1;
            TileRefF42.Rotate((Math.PI / 2), Base.ZAxis);
            Transform MapTileRef4 = Transform.PlaneToPlane(new Plane(outsidePtsB[0], TileRefC41, TileRefC42), new Plane(outsidePtsB[3], TileRefF41, TileRefF42));
            TileA5.Transform(MapTileRef4);
            TilePolylines.Add(TileA5);
            outsidePtsC.AddRange(TileA5.ToNurbsCurve().GrevillePoints());

            // A half turn about the midpoint of Tile's edge 2–3 swaps those two corners, so TileB1
            // shares that edge with Tile and each B tile is the matching earlier tile turned 180°.
            Point3d TileMid = (insidePtsA[2] + insidePtsA[3]) / 2;
            Transform RotTile = Transform.Rotation(Math.PI, Base.ZAxis, TileMid);
            Polyline TileB1 = Tile.Duplicate();
            TileB1.Transform(RotTile);
            TilePolylines.Add(TileB1);

            Polyline TileB2 = TileA1.Duplicate();
            TileB2.Transform(RotTile);
            TilePolylines.Add(TileB2);

            Polyline TileB3 = TileA2.Duplicate();
            TileB3.Transform(RotTile);
            TilePolylines.Add(TileB3);

            Polyline TileB4 = TileA3.Duplicate();
            TileB4.Transform(RotTile);
            TilePolylines.Add(TileB4);


            Polyline TileB5 = TileA4.Duplicate();
            TileB5.Transform(RotTile);
            TilePolylines.Add(TileB5);

            Polyline TileB6 = TileA5.Duplicate();
            TileB6.Transform(RotTile);
            TilePolylines.Add(TileB6);
            outsidePtsE.AddRange(TileB6.ToNurbsCurve().GrevillePoints());

            // The first lattice vector runs from corner 2 to corner 4 of the placed tile; the
            // second runs from corner 4 of TileA5 to corner 3 of TileB6.
            Vector3d latticeVectorA = insidePtsA[4] - insidePtsA[2];
            Vector3d latticeVectorB = outsidePtsE[3] - outsidePtsC[4];
            for (int i = 0; i < extendY; i++)
            {
                for (int j = 0; j < extendX; j++)
                {
                    Polyline CP0 = Tile.Duplicate();
                    Polyline CP1 = TileA1.Duplicate();
                    Polyline CP2 = TileA2.Duplicate();
                    Polyline CP3 = TileA3.Duplicate();
                    Polyline CP4 = TileA4.Duplicate();
                    Polyline CP5 = TileA5.Duplicate();
                    Polyline CP6 = TileB1.Duplicate();
                    Polyline CP7 = TileB2.Duplicate();
                    Polyline CP8 = TileB3.Duplicate();
                    Polyline CP9 = TileB4.Duplicate();
                    Polyline CP10 = TileB5.Duplicate();
                    Polyline CP11 = TileB6.Duplicate();

                    // Cell (i, j) is shifted j steps along the first lattice vector and i steps
                    // along the second, so cell (0, 0) leaves the block where it was built.
                    Vector3d Translation = j * latticeVectorA + i * latticeVectorB;
                    Transform TR5 = Transform.Translation(Translation);
                    CP0.Transform(TR5);
                    CP1.Transform(TR5);
                    CP2.Transform(TR5);
                    CP3.Transform(TR5);
                    CP4.Transform(TR5);
                    CP5.Transform(TR5);
                    CP6.Transform(TR5);
                    CP7.Transform(TR5);
                    CP8.Transform(TR5);
                    CP9.Transform(TR5);
                    CP10.Transform(TR5);
                    CP11.Transform(TR5);
                    Tiling.Add(CP0);
                    Tiling.Add(CP1);
                    Tiling.Add(CP2);
                    Tiling.Add(CP3);
                    Tiling.Add(CP4);
                    Tiling.Add(CP5);
                    Tiling.Add(CP6);
                    Tiling.Add(CP7);
                    Tiling.Add(CP8);
                    Tiling.Add(CP9);
                    Tiling.Add(CP10);
                    Tiling.Add(CP11);
                }
            }
            // Tiles are output cell by cell with j varying fastest, twelve per cell in the block's
            // order.
            DA.SetDataList(0, Tiling);
        }

        /// <summary>
        /// Provides an Icon for every component that will be visible in the User Interface.
        /// Icons need to be 24x24 pixels.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.T15;
            }
        }
        /// <summary>
        /// Quinary exposure places the component in the fifth group of its panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quinary;

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("16871f3c-401b-416e-a3a1-e7e18a72078f"); }
        }
    }
}
