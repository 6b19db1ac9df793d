' Recursively splits a quad surface into four parameter-space quadrants around its midpoints and
' centre. Four booleans choose, per quadrant position, whether a cell is split again in the next
' round or is set aside for good. Each round reads outerList and builds a fresh QuadList of cells
' to keep splitting, while set-aside cells accumulate in innerList across all rounds. After N
' rounds both lists are converted to corner polylines, and either the wires or the surfaces are
' output.
Imports Grasshopper.Kernel
Imports System
Imports Rhino
Imports Rhino.Geometry
Imports Parameters = Grasshopper.Kernel.Parameters

Public Class GEN_QuadSub
  Inherits GH_Component
#Region "GH_COMPONENT"
  Sub New()
    MyBase.New("Subdivide Quad", "QuadSub", _
               "Subdivides a quad into self-similar cells.", _
               "LunchBox", _
               "Generate")
  End Sub

  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{dcbff0dc-0149-4dfb-974a-3c7547a6e848}")
    End Get
  End Property

  Protected Overrides ReadOnly Property Internal_Icon_24x24() As _
      System.Drawing.Bitmap
    Get
      Return My.Resources.GEN_QuadSub
    End Get
  End Property

  Protected Overrides Sub RegisterInputParams(ByVal pManager As _
  GH_Component.GH_InputParamManager)
    pManager.AddSurfaceParameter("Quad Surface", _
                                 "Quad", _
                                 "An untrimmed quad surface to subdivide", _
                                  GH_ParamAccess.item)
    pManager.AddIntegerParameter("Subdivide", "N", _
                                 "Number of subdivisions.", _
                                 GH_ParamAccess.item, 2)
    pManager.AddBooleanParameter("Boolean 1", "B1", "The first boolean.", _
                                 GH_ParamAccess.item, _
                                  True)
    pManager.AddBooleanParameter("Boolean 2", "B2", "The second boolean.", _
                                 GH_ParamAccess.item, _
                                  True)
    pManager.AddBooleanParameter("Boolean 3", "B3", "The third boolean.", _
                                 GH_ParamAccess.item, _
                                  True)
    pManager.AddBooleanParameter("Boolean 4", "B4", "The fourth boolean.", _
                                 GH_ParamAccess.item, _
                                  True)
    pManager.AddBooleanParameter("Wires", "Wires", _
                                 "When set to true, the component will return polylines (faster), " + _
                                 "when set to false, the component will return surfaces (slower)", _
                                 GH_ParamAccess.item, True)

  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As _
  GH_Component.GH_OutputParamManager)
    pManager.Register_GenericParam("Quad Cells A", _
                                   "QuadA", _
                                   "List of quad cells.")
    pManager.Register_GenericParam("Quad Cells B", _
                                   "QuadB", _
                                   "List of quad cells.")

  End Sub
  Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

    Dim s As Surface = Nothing
    Dim N As Integer = 0

    Dim B1 As Boolean = False
    Dim B2 As Boolean = False
    Dim B3 As Boolean = False
    Dim B4 As Boolean = False

    Dim W As Boolean = False

    DA.GetData(0, s)
    DA.GetData(1, N)
    DA.GetData(2, B1)
    DA.GetData(3, B2)
    DA.GetData(4, B3)
    DA.GetData(5, B4)
    DA.GetData(6, W)


    Dim outerList As New List(Of NurbsSurface)
    Dim innerList As New List(Of NurbsSurface)

    Dim outerListWires As New List(Of PolylineCurve)
    Dim innerListWires As New List(Of PolylineCurve)

    ' The converted input surface is the single cell that starts the first round.
    Dim mainSurface As NurbsSurface = s.ToNurbsSurface
    outerList.Add(mainSurface)

    ' Worked example with N = 2. With all four booleans True, the outer cells go 1 → 4 → 16 and
    ' innerList stays empty. With only B1 False, round one gives 3 outer cells and 1 inner, and
    ' round two gives 9 outer cells and 1 + 3 = 4 inner. With N of zero or less, the input surface
    ' is returned alone in the first output.
    For n2 As Integer = 0 To N - 1

      Dim QuadList As New List(Of NurbsSurface)
      For i As Integer = 0 To outerList.Count - 1

        Dim currentSrf As NurbsSurface = outerList(i)
        Dim unitX As Interval
        Dim unitY As Interval
        unitX = New Interval(0, 1)
        unitY = New Interval(0, 1)

        ' Reparameterizing to 0..1 in place lets fixed parameters such as 0.5 address the edge
        ' midpoints and centre of any cell.
        currentSrf.SetDomain(0, unitX)
        currentSrf.SetDomain(1, unitY)

        ' aa, bb, cc, dd are the corners. ee is the centre at (0.5, 0.5). ff, gg, hh, ii are the
        ' edge midpoints at v=0, u=1, v=1 and u=0.
        Dim aa As Point3d = currentSrf.PointAt(0, 0)
        Dim bb As Point3d = currentSrf.PointAt(1, 0)
        Dim cc As Point3d = currentSrf.PointAt(1, 1)
        Dim dd As Point3d = currentSrf.PointAt(0, 1)

        Dim ee As Point3d = currentSrf.PointAt(0.5, 0.5)

        Dim ff As Point3d = currentSrf.PointAt(0.5, 0)
        Dim gg As Point3d = currentSrf.PointAt(1, 0.5)
        Dim hh As Point3d = currentSrf.PointAt(0.5, 1)
        Dim ii As Point3d = currentSrf.PointAt(0, 0.5)

        ' Each boolean controls one quadrant: B1 the quadrant at u=0,v=0, B2 at u=1,v=0, B3 at
        ' u=1,v=1, B4 at u=0,v=1. True sends the cell on for further splitting. False fixes it in
        ' innerList.
        If B1 = True Then
          QuadSubDiv(aa, ff, ee, ii, QuadList)

        Else
          QuadSubDiv(aa, ff, ee, ii, innerList)
        End If



        If B2 Then
          QuadSubDiv(ff, bb, gg, ee, QuadList)

        Else
          QuadSubDiv(ff, bb, gg, ee, innerList)
        End If

        If B3 Then
          QuadSubDiv(ee, gg, cc, hh, QuadList)

        Else
          QuadSubDiv(ee, gg, cc, hh, innerList)
        End If


        If B4 Then
          QuadSubDiv(ii, ee, hh, dd, QuadList)

        Else
          QuadSubDiv(ii, ee, hh, dd, innerList)
        End If


      Next

      ' Only cells chosen by the booleans carry into the next round. If all four are False, the
      ' next round has nothing to split.
      outerList = QuadList

    Next

    ' Converts Surfaces to polylines (wire frames) for
    ' display purposes

    For q1 As Integer = 0 To outerList.Count - 1
      wireConvert(outerList(q1), outerListWires)
    Next


    For q0 As Integer = 0 To innerList.Count - 1
      wireConvert(innerList(q0), innerListWires)
    Next

    ' The wire lists are built either way, and that conversion has already reparameterized every
    ' surface. The surface output therefore also carries 0..1 domains.
    If W = True Then

      DA.SetDataList(0, outerListWires)
      DA.SetDataList(1, innerListWires)

    Else

      DA.SetDataList(0, outerList)
      DA.SetDataList(1, innerList)

    End If

  End Sub

#End Region

#Region "METHODS"


  ''' <summary>
  ''' Appends one bilinear surface with corners in the given order to the list passed in.
  ''' SolveInstance relies on this to route each quadrant to QuadList or innerList.
  ''' </summary>
  Sub QuadSubDiv(ByRef ptA As Point3d, _
                 ByRef ptB As Point3d, _
                 ByRef ptC As Point3d, _
                 ByRef ptD As Point3d, _
                 ByRef QuadList As List(Of NurbsSurface))

    Dim quad As NurbsSurface = NurbsSurface.CreateFromCorners(ptA, _
                                                              ptB, _
                                                              ptC, _
                                                              ptD)
    QuadList.Add(quad)

  End Sub
  ''' <summary>
  ''' Traces the surface's four corners counterclockwise in parameter space and repeats the first
  ''' point, so the polyline is closed. The surface's domains are reset to 0..1 as a side effect.
  ''' </summary>
  Sub wireConvert(ByRef Quad As NurbsSurface, _
                  ByRef wiresList As List(Of PolylineCurve))

    Dim wire As PolylineCurve
    Dim cornerPts As List(Of Point3d)
    Dim unitX As Interval
    Dim unitY As Interval

    unitX = New Interval(0, 1)
    unitY = New Interval(0, 1)

    Quad.SetDomain(0, unitX)
    Quad.SetDomain(1, unitY)

    Dim A As Point3d = Quad.PointAt(0, 0)
    Dim B As Point3d = Quad.PointAt(1, 0)
    Dim C As Point3d = Quad.PointAt(1, 1)
    Dim D As Point3d = Quad.PointAt(0, 1)

    cornerPts = New List(Of Point3d)
    cornerPts.Add(A)
    cornerPts.Add(B)
    cornerPts.Add(C)
    cornerPts.Add(D)
    cornerPts.Add(A)

    wire = New PolylineCurve(cornerPts)
    wiresList.Add(wire)

  End Sub


#End Region


End Class
