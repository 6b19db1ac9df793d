/*
 * Builds a Grasshopper component that outputs a grid of closed pentagon outlines in blocks of
 * eight. SolveInstance maps Rotation to an angle and computes five vertices from it. It scales the
 * pentagon about P2 by Size and puts P2 at the base plane origin. Three more pentagons are made by
 * frame-to-frame moves, each carrying one vertex and edge direction of the first onto another. The
 * four are then each mirrored across their own edge from vertex 3 to vertex 4. The eight tiles are
 * copied ExtendX by ExtendY times along two vectors read from the placed tiles' vertices.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
  /// <summary>
  /// This class will be instantiated on demand by the Script component.
  /// </summary>
  public class Pentagonal_Tiling__T7 : GH_Component
  {
    /// <summary>
    /// Each implementation of GH_Component must provide a public 
    /// constructor without any arguments.
    /// Category represents the Tab in which the component will appear, 
    /// Subcategory the panel. If you use non-existing tab or panel names, 
    /// new tabs/panels will automatically be created.
    /// </summary>
    public Pentagonal_Tiling__T7()
      : base("Pentagonal Tiling 07", "PTiling 07",
          "Creates a Euclidean Iregular Pentagonal tiling",
          "Parakeet", "Tiling")
    {
    }
    #region Input and Output

    /// <summary>
    /// Registers all the input parameters for this component.
    /// </summary>
    protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
    {
      // Read by indices 0 to 4 in SolveInstance, so this order fixes which value is which.
      pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, Plane.WorldXY);
      pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
      pManager.AddNumberParameter("Rotation", "R", "Rotation", GH_ParamAccess.item, 0.25);
      pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 2);
      pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 2);

    }

    /// <summary>
    /// Registers all the output parameters for this component.
    /// </summary>
    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
      // Receives eight pentagons per grid cell; the default extents of 2 and 2 give 32 polylines.
      pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
    }
    #endregion
    /// <summary>
    /// This is the method that actually does the work.
    /// </summary>
    /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>  
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // When the Time check fails, its message becomes a warning and nothing is computed or
      // output.
      Time t = new Time();
      if (!t.TimeChecking())
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, t.GetMessage());
        return;
      }

      // These starting values are overwritten by GetData; if any input cannot be read the method
      // returns with no output.
      Plane BasePlane = new Plane();
      double Size = 1;
      double Rotation = 1;
      int ExtendX = 5;
      int ExtendY = 5;
      // 1 Input
      if (!DA.GetData(0, ref BasePlane)) return;
      if (!DA.GetData(1, ref Size)) return;
      if (!DA.GetData(2, ref Rotation)) return;
      if (!DA.GetData(3, ref ExtendX)) return;
      if (!DA.GetData(4, ref ExtendY)) return;


      //3 Logic
      List<Point3d> Points1 = new List<Point3d>();
      List<Point3d> Points2 = new List<Point3d>();
      List<Point3d> Points3 = new List<Point3d>();
      List<Point3d> Points4 = new List<Point3d>();
      List<Point3d> Points5 = new List<Point3d>();
      List<Point3d> Points6 = new List<Point3d>();
      List<Point3d> Points7 = new List<Point3d>();
      List<Polyline> AllEdges = new List<Polyline>();
      List<Polyline> Tiles = new List<Polyline>();


      // Maps Rotation linearly so that 0 to 1 becomes 2π/3 to π radians; the default 0.25 gives
      // 3π/4, about 2.356, and values outside 0 to 1 go past that range.
      Rotation = Math.PI / 3 * Rotation + 2 * Math.PI / 3;

      // All five vertices depend on the angle; P4's two coordinates share the denominator 4(2 +
      // cos a − cos 3a).
      Point3d P0 = new Point3d(1 - Math.Cos(Rotation) / 2, Math.Sin(Rotation) / 2, 0);
      Point3d P1 = new Point3d(-1 * Math.Cos(Rotation) / 2, Math.Sin(Rotation) / 2, 0);
      Point3d P2 = new Point3d(Math.Cos(Rotation) / 2, -1 * Math.Sin(Rotation) / 2, 0);
      Point3d P3 = new Point3d(-1 * Math.Cos(Rotation) / 2, -3 * Math.Sin(Rotation) / 2, 0);
      Point3d P4 = new Point3d(-1 * (-1 + 4 * Math.Cos(Rotation) + Math.Cos(4 * Rotation)) / (4 * (2 + Math.Cos(Rotation) - Math.Cos(3 * Rotation))), (-2 * Math.Sin(2 * Rotation) - 4 * Math.Sin(3 * Rotation) + Math.Sin(4 * Rotation)) / (4 * (2 + Math.Cos(Rotation) - Math.Cos(3 * Rotation))), 0);

      Points1.Add(P0);
      Points1.Add(P1);
      Points1.Add(P2);
      Points1.Add(P3);
      Points1.Add(P4);
      // Repeating P0 closes the polyline, so it has six vertices and index 5 equals index 0.
      Points1.Add(P0);

      Polyline Pent = new Polyline(Points1);
      // Scaling about P2 and mapping the world XY frame at P2 onto BasePlane put vertex 2 at the
      // base plane origin.
      Transform scale1 = Transform.Scale(P2, Size);
      Pent.Transform(scale1);
      Transform orientToSrf = Transform.PlaneToPlane(new Plane(P2, new Vector3d(1, 0, 0), new Vector3d(0, 1, 0)), BasePlane);
      Pent.Transform(orientToSrf);
      // Greville points of the degree-one curve equal the polyline vertices, so Points2[k] is
      // placed vertex k; Points3 to Points7 are read the same way.
      Points2.AddRange(Pent.ToNurbsCurve().GrevillePoints());
      Tiles.Add(Pent);

      Polyline Pent2 = Pent.Duplicate();
      Vector3d p0 = Points2[1] - Points2[2];
      // Vector3d is a value type, so p1 starts as a copy of p0, and turning it a quarter turn
      // about the normal leaves p0 unchanged; each frame below gets its Y axis this way.
      Vector3d p1 = p0;
      p1.Rotate((0.5 * Math.PI), BasePlane.ZAxis);
      Vector3d p2 = Points2[2] - Points2[1];
      Vector3d p3 = p2;
      p3.Rotate((0.5 * Math.PI), BasePlane.ZAxis);
      // Both frames are right-handed with opposite X axes, so the move is a half turn about the
      // midpoint of edge 1-2: vertex 1 goes to vertex 2 and vertex 2 to vertex 1, and Pent2 shares
      // that edge.
      Transform orientToPent2 = Transform.PlaneToPlane(new Plane(Points2[1], p0, p1), new Plane(Points2[2], p2, p3));
      Pent2.Transform(orientToPent2);
      Tiles.Add(Pent2);
      Points3.AddRange(Pent2.ToNurbsCurve().GrevillePoints());


      Polyline Pent3 = Pent.Duplicate();
      Vector3d p4 = Points2[1] - Points2[2];
      Vector3d p5 = p4;
      p5.Rotate((0.5 * Math.PI), BasePlane.ZAxis);
      Vector3d p6 = Points2[1] - Points2[0];
      Vector3d p7 = p6;
      p7.Rotate((0.5 * Math.PI), BasePlane.ZAxis);
      // Carries vertex 2 of Pent to vertex 0 and the direction from vertex 2 toward vertex 1 onto
      // the direction from vertex 0 toward vertex 1; both frames are right-handed, so this moves
      // Pent without reflecting it.
      Transform orientToPent3 = Transform.PlaneToPlane(new Plane(Points2[2], p4, p5), new Plane(Points2[0], p6, p7));
      Pent3.Transform(orientToPent3);
      Tiles.Add(Pent3);
      Points4.AddRange(Pent3.ToNurbsCurve().GrevillePoints());


      Polyline Pent4 = Pent.Duplicate();
      Vector3d p8 = Points2[1] - Points2[0];
      Vector3d p9 = p8;
      p9.Rotate((0.5 * Math.PI), BasePlane.ZAxis);
      Vector3d p10 = Points2[2] - Points2[3];
      Vector3d p11 = p10;
      p11.Rotate((0.5 * Math.PI), BasePlane.ZAxis);
      // Carries vertex 1 to vertex 2 and the direction from vertex 0 toward vertex 1 onto the
      // direction from vertex 3 toward vertex 2.
      Transform orientToPent4 = Transform.PlaneToPlane(new Plane(Points2[1], p8, p9), new Plane(Points2[2], p10, p11));
      Pent4.Transform(orientToPent4);
      Tiles.Add(Pent4);
      Points5.AddRange(Pent4.ToNurbsCurve().GrevillePoints());

      Polyline Pent5 = Pent.Duplicate();
      // A plane through edge 3-4 and the base normal reflects Pent across that edge within the
      // base plane; Pent6 to Pent8 do the same to Pent2 to Pent4 using their own vertices 3 and 4.
      Plane plane1 = new Plane(Points2[3], Points2[4] - Points2[3], BasePlane.ZAxis);
      Transform mirror1 = Transform.Mirror(plane1);
      Pent5.Transform(mirror1);
      Tiles.Add(Pent5);
      Points6.AddRange(Pent5.ToNurbsCurve().GrevillePoints());

      Polyline Pent6 = Pent2.Duplicate();
      Plane plane2 = new Plane(Points3[3], Points3[4] - Points3[3], BasePlane.ZAxis);
      Transform mirror2 = Transform.Mirror(plane2);
      Pent6.Transform(mirror2);
      Tiles.Add(Pent6);

      Polyline Pent7 = Pent3.Duplicate();
      Plane plane3 = new Plane(Points4[3], Points4[4] - Points4[3], BasePlane.ZAxis);
      Transform mirror3 = Transform.Mirror(plane3);
      Pent7.Transform(mirror3);
      Tiles.Add(Pent7);
      Points7.AddRange(Pent7.ToNurbsCurve().GrevillePoints());

      Polyline Pent8 = Pent4.Duplicate();
      Plane plane4 = new Plane(Points5[3], Points5[4] - Points5[3], BasePlane.ZAxis);
      Transform mirror4 = Transform.Mirror(plane4);
      Pent8.Transform(mirror4);
      Tiles.Add(Pent8);


      // xVector1 runs from vertex 4 of Pent2 to vertex 0 of Pent, and yVector1 from vertex 1 of
      // Pent5 to vertex 1 of Pent7; both come from placed tiles, so they follow Size and the base
      // plane.
      Vector3d xVector1 = Points2[0] - Points3[4];
      Vector3d yVector1 = Points7[1] - Points6[1];

      // Zero or negative extents skip the loops, and an empty list is output.
      for (int j = 0; j < ExtendY; j++)
      {

        for (int i = 0; i < ExtendX; i++)
        {
          Polyline Pent_1 = Pent.Duplicate();
          Polyline Pent_2 = Pent2.Duplicate();
          Polyline Pent_3 = Pent3.Duplicate();
          Polyline Pent_4 = Pent4.Duplicate();
          Polyline Pent_5 = Pent5.Duplicate();
          Polyline Pent_6 = Pent6.Duplicate();
          Polyline Pent_7 = Pent7.Duplicate();
          Polyline Pent_8 = Pent8.Duplicate();

          // Cell (i, j) moves all eight tiles by i steps of xVector1 plus j steps of yVector1;
          // cell (0, 0) stays where the tiles were built, and no rotation follows.
          Vector3d move = (1.0 * i) * xVector1 + (1.0 * j) * yVector1;
          Transform transa = Transform.Translation(move);
          Pent_1.Transform(transa);
          Pent_2.Transform(transa);
          Pent_3.Transform(transa);
          Pent_4.Transform(transa);
          Pent_5.Transform(transa);
          Pent_6.Transform(transa);
          Pent_7.Transform(transa);
          Pent_8.Transform(transa);

          AllEdges.Add(Pent_1);
          AllEdges.Add(Pent_2);
          AllEdges.Add(Pent_3);
          AllEdges.Add(Pent_4);
          AllEdges.Add(Pent_5);
          AllEdges.Add(Pent_6);
          AllEdges.Add(Pent_7);
          AllEdges.Add(Pent_8);
        }

      }
      // 4. Output
      DA.SetDataList(0, AllEdges);
    }

    protected override System.Drawing.Bitmap Icon
    {
      get
      {
        // Icon shown on the component, read from the project resources.
        return Properties.Resources.T7;
      }
    }
    /// <summary>
    /// Places the component in the fifth exposure section of its panel.
    /// </summary>
    public override GH_Exposure Exposure => GH_Exposure.quinary;

    /// <summary>
    /// Gets the unique ID for this component. Do not change this ID after release.
    /// </summary>
    public override Guid ComponentGuid
    {
      // Grasshopper identifies the component by this value, so it must stay fixed.
      get { return new Guid("007f22fd-b76a-4969-8175-25626b0add00"); }
    }
  }
}
