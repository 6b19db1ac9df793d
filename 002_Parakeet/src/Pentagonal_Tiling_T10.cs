/*
 * Builds a Grasshopper component that outputs a grid of closed pentagon outlines. SolveInstance
 * maps the Rotation input to an angle and computes one pentagon from that angle. It scales the
 * pentagon by Size and moves it onto the base plane, then derives five more pentagons from it: one
 * by a mirror and the rest by turns about its vertex 4. These six form a block that is copied
 * ExtendX by ExtendY times along two vectors taken from the placed tiles' vertices, and every copy
 * is then turned by a fixed angle about the base plane origin.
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
  public class Pentagonal_Tiling_T10 : GH_Component
  {
    /// <summary>
    /// Each implementation of GH_Component must provide a public 
    /// constructor without any arguments.
    /// Category represents the Tab in which the component will appear, 
    /// Subcategory the panel. If you use non-existing tab or panel names, 
    /// new tabs/panels will automatically be created.
    /// </summary>
    public Pentagonal_Tiling_T10()
      : base("Pentagonal Tiling 10", "PTiling 10",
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
      // Plane, Size, Rotation and both extents are read by the indices 0 to 4 in SolveInstance, so
      // the order here must stay the same.
      pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, Plane.WorldXY);
      pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
      pManager.AddNumberParameter("Rotation", "R", "Rotation", GH_ParamAccess.item, 0.5);
      pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
      pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 4);

    }

    /// <summary>
    /// Registers all the output parameters for this component.
    /// </summary>
    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
      // Receives every placed pentagon, six per grid cell; the default extents of 3 and 4 give 72
      // polylines.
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

      // Maps the Rotation input linearly onto the angle in radians used by the vertex formulas: 0
      // gives about 0.9277, the default 0.5 gives about 1.5706 and 1 gives about 2.2136.
      Rotation = 1.2858538731143023 * Rotation + 0.927712310605066;

      // P0, P3 and P4 are fixed at (1,0), (0,1) and the origin, while P1 and P2 move with the
      // angle, so the angle changes the pentagon's shape.
      Point3d P0 = new Point3d(1, 0, 0);
      Point3d P1 = new Point3d(0.5 * (-1 + Math.Cos(Rotation) + 3 * Math.Sin(Rotation)), (2 - 2 * Math.Cos(Rotation) - Math.Sin(Rotation)) / (1 + Math.Tan(Rotation / 2)), 0);
      Point3d P2 = new Point3d(Math.Sin(Rotation) * (-1 + 3 / (1 + Math.Tan(Rotation / 2))), 0.5 * (-1 - Math.Cos(Rotation) + 3 * Math.Sin(Rotation)), 0);
      Point3d P3 = new Point3d(0, 1, 0);
      Point3d P4 = new Point3d(0, 0, 0);

      Points1.Add(P0);
      Points1.Add(P1);
      Points1.Add(P2);
      Points1.Add(P3);
      Points1.Add(P4);
      // Repeating P0 closes the polyline, so it has six vertices and index 5 equals index 0.
      Points1.Add(P0);

      Polyline Pent = new Polyline(Points1);
      // Scaling about P4, which is the origin, and then mapping the world XY frame at P4 onto
      // BasePlane puts vertex 4 at the base plane origin, the pivot of every rotation below.
      Transform scale1 = Transform.Scale(P4, Size);
      Pent.Transform(scale1);
      Transform orientToSrf = Transform.PlaneToPlane(new Plane(P4, new Vector3d(1, 0, 0), new Vector3d(0, 1, 0)), BasePlane);
      Pent.Transform(orientToSrf);
      // A polyline converted to a degree-one curve has Greville points equal to its vertices, so
      // Points2[k] is placed vertex k; Points3 to Points5 are read the same way.
      Points2.AddRange(Pent.ToNurbsCurve().GrevillePoints());
      Tiles.Add(Pent);

      Polyline Pent2 = Pent.Duplicate();
      // The mirror plane holds edge 1-2 and the base normal, so the reflection flips Pent across
      // that edge within the base plane and Pent2 shares the edge.
      Plane plane1 = new Plane(Points2[2], Points2[1] - Points2[2], BasePlane.ZAxis);
      Transform mirror1 = Transform.Mirror(plane1);
      Pent2.Transform(mirror1);
      Tiles.Add(Pent2);

      // Half, quarter and three-quarter turns about vertex 4 around the base normal.
      Transform rot1 = Transform.Rotation(Math.PI, BasePlane.ZAxis, Points2[4]);
      Transform rot2 = Transform.Rotation(0.5 * Math.PI, BasePlane.ZAxis, Points2[4]);
      Transform rot3 = Transform.Rotation(1.5 * Math.PI, BasePlane.ZAxis, Points2[4]);

      Polyline Pent3 = Pent.Duplicate();
      Pent3.Transform(rot1);
      Tiles.Add(Pent3);
      // Pent4 is Pent2 turned by the half turn, not Pent.
      Polyline Pent4 = Pent2.Duplicate();
      Pent4.Transform(rot1);
      Tiles.Add(Pent4);
      Points3.AddRange(Pent4.ToNurbsCurve().GrevillePoints());

      Polyline Pent5 = Pent.Duplicate();
      Pent5.Transform(rot2);
      Tiles.Add(Pent5);
      Points4.AddRange(Pent5.ToNurbsCurve().GrevillePoints());

      Polyline Pent6 = Pent.Duplicate();
      Pent6.Transform(rot3);
      Tiles.Add(Pent6);
      Points5.AddRange(Pent6.ToNurbsCurve().GrevillePoints());

      // The negated normal makes this a clockwise turn about the base plane origin; it is applied
      // after each translation, so the whole grid turns as one rigid piece.
      Transform rot_2_ = Transform.Rotation(0.3804302075066352, -1 * BasePlane.ZAxis, Points2[4]);

      // copy
      Vector3d xVector1 = Points2[1] - Points3[0];
      // The grid steps come from placed vertices: xVector1 runs from vertex 0 of Pent4 to vertex 1
      // of Pent, and yVector1 from vertex 1 of Pent6 to vertex 2 of Pent5, so both follow Size and
      // the base plane.
      Vector3d yVector1 = Points4[2] - Points5[1];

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
          Vector3d move = (1.0 * i) * xVector1 + (1.0 * j) * yVector1;
          Transform transa = Transform.Translation(move);
          Pent_1.Transform(transa);
          Pent_2.Transform(transa);
          Pent_3.Transform(transa);
          Pent_4.Transform(transa);
          Pent_5.Transform(transa);
          Pent_6.Transform(transa);

          // Turning after translating keeps the copies aligned; turning first and then moving by
          // the unturned vectors would shift copies off the turned grid.
          Pent_1.Transform(rot_2_);
          Pent_2.Transform(rot_2_);
          Pent_3.Transform(rot_2_);
          Pent_4.Transform(rot_2_);
          Pent_5.Transform(rot_2_);
          Pent_6.Transform(rot_2_);

          AllEdges.Add(Pent_1);
          AllEdges.Add(Pent_2);
          AllEdges.Add(Pent_3);
          AllEdges.Add(Pent_4);
          AllEdges.Add(Pent_5);
          AllEdges.Add(Pent_6);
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
        return Properties.Resources.T10;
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
      get { return new Guid("061d698b-9878-496b-be3e-683237b133b1"); }
    }
  }
}
