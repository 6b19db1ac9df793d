/*
 * Builds a pentagon from three lengths and two angles on a chosen plane, then repeats a four-tile
 * block of it over a grid and outputs the tiles as closed polylines. The block is the tile, a
 * mirrored copy laid along its first edge, and half-turn copies of both. Vertex lists of the
 * turned copies give the two lattice vectors. Each grid cell duplicates the four tiles, shifts
 * them along those vectors and then rotates them about the plane origin by a fixed angle.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;


namespace Parakeet
{
    public class Pentagonal_Tiling_T2 : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Pentagonal_Tiling_T2 class.
        /// </summary>
        public Pentagonal_Tiling_T2()
          : base("Pentagonal Tiling 02_A", "PTiling 02A",
              "Creates a Euclidean Iregular Pentagonal tiling ",
              "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // Size A plus Size B gives edge A→B and Size A alone gives edge D→C; the fourth input
            // is read into a and sets edges B→E and A→D.
            pManager.AddNumberParameter("Size A", "a", "Size A", GH_ParamAccess.item, 0.8);
            pManager.AddNumberParameter("Size B", "b", "Size B", GH_ParamAccess.item, 0.5);
            pManager.AddNumberParameter("Size C", "c", "Size C", GH_ParamAccess.item, 1.4);
            // Angles are in radians: B→E is B→A turned by π − Rotation1, D→C is D→A turned back by
            // Rotation1, and A→D is the X axis turned back by Rotation2, so the corners at B and D
            // add to π.
            pManager.AddNumberParameter("Rotation1", "R1", "Rotation1", GH_ParamAccess.item, 1.6);
            pManager.AddNumberParameter("Rotation2", "R2", "Rotation2", GH_ParamAccess.item, 2.0);

            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 3);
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
            Time T = new Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }

            Plane Base = new Plane();
            double sizeA = 1.0;
            double sizeB = 1.0;
            double theta1 = 1.0;
            double theta2 = 1.0;
            double a = 1.0;
            int extendX = 5;
            int extendY = 5;

            if (!DA.GetData(0, ref Base)) return;
            if (!DA.GetData(1, ref sizeA)) return;
            if (!DA.GetData(2, ref sizeB)) return;
            if (!DA.GetData(3, ref a)) return;
            if (!DA.GetData(4, ref theta1)) return;
            if (!DA.GetData(5, ref theta2)) return;
            if (!DA.GetData(6, ref extendX)) return;
            if (!DA.GetData(7, ref extendY)) return;

            // A zero Size A would put C on D and leave the frame built on D→C undefined, so it is
            // swapped for a tiny length; only an exact zero is caught.
            if (sizeA == 0)
            {
                sizeA = 0.0001;
            }

            List<Polyline> TilePolylines = new List<Polyline>();
            List<Point3d> TilePts = new List<Point3d>();
            List<Polyline> Tiling = new List<Polyline>();
            List<Point3d> insidePtsA = new List<Point3d>();
            List<Point3d> insidePtsBMid = new List<Point3d>();

            // create the polyline
            Point3d A = Base.Origin;
            // With the defaults, B = A + 1.3·X, E ≈ A + (1.259, −1.399), D ≈ A + (−0.583, −1.273)
            // and C ≈ A + (0.135, −1.627) in plane coordinates.
            Point3d B = A + Base.XAxis * (sizeA + sizeB);
            Vector3d eVector = A - B;
            eVector.Rotate(Math.PI - theta1, Base.ZAxis);
            eVector.Unitize();
            eVector *= a;
            Point3d E = B + eVector;
            Vector3d DVector = Base.XAxis;
            DVector.Rotate(theta2, -Base.ZAxis);
            Point3d D = A + DVector * a;
            Vector3d CVector = A - D;
            CVector.Rotate(theta1, -Base.ZAxis);
            CVector.Unitize();
            CVector *= sizeA;
            Point3d C = D + CVector;
            // Copies keep this vertex order, so in each of them index 2 is the E slot, 3 the C
            // slot and 4 the D slot.
            TilePts.Add(A);
            TilePts.Add(B);
            TilePts.Add(E);
            TilePts.Add(C);
            TilePts.Add(D);
            TilePts.Add(A);

            Polyline Tile = new Polyline(TilePts);

            // The tile is moved so D sits on A with D→C along X, then mirrored across the plane
            // normal to X at A + Size A/2·X, which swaps those corners: C lands on A and D lands
            // at A + Size A·X.
            Vector3d DC = C - D;
            Vector3d DC2 = DC;
            DC2.Rotate((Math.PI / 2), Base.ZAxis);
            Plane TilePlaneE = new Plane(D, DC, DC2);
            Transform TrPE = Transform.PlaneToPlane(TilePlaneE, Base);
            Point3d MirrorPlaneA = A + sizeA / 2 * Base.XAxis;
            Transform MPA = Transform.Mirror(MirrorPlaneA, Base.XAxis);
            Polyline TilePA = Tile.Duplicate();
            TilePA.Transform(TrPE);
            TilePA.Transform(MPA);

            // A half turn about A + (Size A + Size B/2)·X sends the tile's B slot to A + Size A·X
            // and the mirrored copy's D slot to B; with the defaults it maps 1.3 to 0.8.
            Point3d RefPA = A + (sizeA + sizeB / 2) * Base.XAxis;
            Transform RotationPolylineA = Transform.Rotation(Math.PI, Base.ZAxis, RefPA);
            Polyline TilePB = Tile.Duplicate();
            TilePB.Transform(RotationPolylineA);
            Polyline TilePD = TilePA.Duplicate();
            TilePD.Transform(RotationPolylineA);


            TilePolylines.Add(Tile);
            TilePolylines.Add(TilePA);
            TilePolylines.Add(TilePB);
            TilePolylines.Add(TilePD);

            // The first lattice vector runs from A to the E slot of the turned mirrored copy; the
            // second runs from that copy's A slot to the C slot of the turned tile.
            insidePtsA.AddRange(TilePD.ToNurbsCurve().GrevillePoints());
            insidePtsBMid.AddRange(TilePB.ToNurbsCurve().GrevillePoints());

            // Each copy is rotated about A by this fixed angle after its translation, so the whole
            // grid, lattice vectors included, turns as one block.
            Transform TrP11 = Transform.Rotation(0.22931333237881701, Base.ZAxis, A);

            Vector3d latticeVectorA = insidePtsA[2] - A;
            Vector3d latticeVectorB = insidePtsBMid[3] - insidePtsA[0];


            for (int i = 0; i < extendY; i++)
            {
                for (int j = 0; j < extendX; j++)
                {
                    Polyline FP0 = Tile.Duplicate();
                    Polyline FP1 = TilePA.Duplicate();
                    Polyline FP2 = TilePB.Duplicate();
                    Polyline FP3 = TilePD.Duplicate();

                    Vector3d Translation = j * latticeVectorA + i * latticeVectorB;
                    Transform TR5 = Transform.Translation(Translation);
                    FP0.Transform(TR5);
                    FP1.Transform(TR5);
                    FP2.Transform(TR5);
                    FP3.Transform(TR5);
                    FP0.Transform(TrP11);
                    FP1.Transform(TrP11);
                    FP2.Transform(TrP11);
                    FP3.Transform(TrP11);
                    Tiling.Add(FP0);
                    Tiling.Add(FP1);
                    Tiling.Add(FP2);
                    Tiling.Add(FP3);
                }
            }
            // Output holds four tiles per cell, so the default 3 by 3 grid gives 36 polylines.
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
                return Properties.Resources.T2_A;
            }
        }
        public override GH_Exposure Exposure => GH_Exposure.quinary;
        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("233387ec-70e0-4c54-9b63-7485879cbee7"); }
        }
    }
}
