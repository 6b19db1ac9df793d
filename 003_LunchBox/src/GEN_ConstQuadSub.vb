' Builds a pinwheel-style quad subdivision from one input surface. SolveInstance alternates two
' steps N times: ConstQuad turns each triangle-like surface into three quads, each spanning an
' edge midpoint, that edge's end point, the next edge's midpoint and the area centroid, and
' TriConvert splits each quad back into two triangles along a chosen diagonal. The quads from the
' last ConstQuad pass are returned as surfaces or as closed corner polylines. Every helper
' reparameterizes the surfaces it reads to a 0 to 1 domain in place, so PointAt(0 or 1, 0 or 1)
' returns the four corners.
Imports Grasshopper.Kernel
Imports System
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Parameters = Grasshopper.Kernel.Parameters

Public Class GEN_ConstQuadSub
  Inherits GH_Component
#Region "GH_COMPONENT"
  Sub New()
    MyBase.New("Constant Quad Subdivide", "ConstQuad", _
               "Subdivides a triangular panel into quadrangular cells", _
               "LunchBox", _
               "Generate")
  End Sub
  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{f118f3f8-1164-4248-9189-149d9699694c}")
    End Get
  End Property
  Protected Overrides ReadOnly Property Internal_Icon_24x24() As _
      System.Drawing.Bitmap
    Get
      Return My.Resources.GEN_ConstQuadSub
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
    pManager.AddBooleanParameter("Recursion Toggle", "R", _
                                 "Toggles between two recursive subdivision " + _
                                 "options", GH_ParamAccess.item, True)
    pManager.AddBooleanParameter("Wires", "Wires", _
                                 "When set to true, the component will return polylines (faster), " + _
                                 "when set to false, the component will return surfaces (slower)", _
                                 GH_ParamAccess.item, True)

  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As _
  GH_Component.GH_OutputParamManager)
    pManager.Register_GenericParam("Quad Cells", _
                                   "Quad", _
                                   "List of quad cells.")

  End Sub
  Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

    Dim s As Surface = Nothing
    Dim N As Integer = 0
    Dim R As Boolean = False
    Dim W As Boolean = False

    ' Inputs use the registered defaults when left unset (N = 2, R and Wires = True). A missing
    ' surface leaves s as Nothing.
    DA.GetData(0, s)
    DA.GetData(1, N)
    DA.GetData(2, R)
    DA.GetData(3, W)

    Dim orderedQuads As New List(Of NurbsSurface)
    Dim currTriList As New List(Of NurbsSurface)


    ' The input surface seeds the first ConstQuad pass. It is treated as a triangle, so only its
    ' first three Brep edges are used.
    currTriList.Add(s.ToNurbsSurface)
    ' Counts grow by 3 in ConstQuad and by 2 in TriConvert. With N = 2: 1 surface gives 3 quads,
    ' then 6 triangles, then 18 quads, and the final TriConvert output is not used. In general
    ' there are 3·6^(N-1) quads. With N of zero or less the loop never runs and orderedQuads stays
    ' empty.
    For n2 As Integer = 0 To N - 1
      orderedQuads = ConstQuad(currTriList)
      currTriList = TriConvert(orderedQuads, R)

    Next

    ' Only the quads from the final ConstQuad pass are output, in whichever form the Wires input
    ' chooses.
    If W = True Then
      DA.SetDataList(0, WiresConvert(orderedQuads))

    Else
      DA.SetDataList(0, orderedQuads)
    End If
  End Sub

#End Region

#Region "METHODS"

  ''' <summary>
  ''' Adds one bilinear surface with corners in the order A, B, C, D to the caller's list. The list
  ''' is extended in place, not replaced.
  ''' </summary>
  Sub QuadSubDiv(ByRef ptA As Point3d,
                 ByRef ptB As Point3d,
                 ByRef ptC As Point3d,
                 ByRef ptD As Point3d,
                 ByRef QuadList As List(Of NurbsSurface))

    Dim quad As NurbsSurface = NurbsSurface.CreateFromCorners(ptA,
                                                             ptB,
                                                             ptC,
                                                             ptD)
    QuadList.Add(quad)

  End Sub

  ''' <summary>
  ''' Appends a closed five-point polyline tracing the quad's corners to wiresList. The surface's
  ''' domains are changed as a side effect.
  ''' </summary>
  Sub wireConvert(ByRef Quad As NurbsSurface,
                  ByRef wiresList As List(Of PolylineCurve))

    Dim wire As PolylineCurve
    Dim cornerPts As List(Of Point3d)
    Dim unitX As Interval
    Dim unitY As Interval

    unitX = New Interval(0, 1)
    unitY = New Interval(0, 1)

    ' Both domains are set to 0..1 so the corner parameters below hold whatever the surface's
    ' original parameterization was.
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
    ' Repeating the first corner closes the loop.
    cornerPts.Add(A)

    wire = New PolylineCurve(cornerPts)
    wiresList.Add(wire)

  End Sub

  ''' <summary>
  ''' Builds a closed corner polyline for each quad, in input order. Each surface is reparameterized
  ''' to 0..1 in place first, so the caller's surfaces keep the new domains.
  ''' </summary>
  Public Function WiresConvert(ByVal quad As List(Of NurbsSurface)) As List(Of PolylineCurve)

    Dim outputWireList As New List(Of PolylineCurve)
    Dim wire As PolylineCurve
    Dim cornerPts As List(Of Point3d)


    For Each q As NurbsSurface In quad

      Dim unitX As Interval
      Dim unitY As Interval
      unitX = New Interval(0, 1)
      unitY = New Interval(0, 1)

      q.SetDomain(0, unitX)
      q.SetDomain(1, unitY)


      Dim AA As Point3d = q.PointAt(0, 0)
      Dim BB As Point3d = q.PointAt(1, 0)
      Dim CC As Point3d = q.PointAt(1, 1)
      Dim DD As Point3d = q.PointAt(0, 1)

      cornerPts = New List(Of Point3d)
      cornerPts.Add(AA)
      cornerPts.Add(BB)
      cornerPts.Add(CC)
      cornerPts.Add(DD)
      cornerPts.Add(AA)

      wire = New PolylineCurve(cornerPts)
      outputWireList.Add(wire)

    Next

    Return outputWireList

  End Function

  ''' <summary>
  ''' Splits each quad into two triangles, stored as degenerate four-corner surfaces whose fourth
  ''' corner repeats the first. The output therefore has twice as many items as the input, in pairs.
  ''' </summary>
  Public Function TriConvert(ByVal quad As List(Of NurbsSurface), typ As Boolean) As List(Of NurbsSurface)

    Dim outputQuadList As New List(Of NurbsSurface)
    Dim quadTri As NurbsSurface

    For Each q As NurbsSurface In quad


      Dim unitX As Interval
      Dim unitY As Interval

      unitX = New Interval(0, 1)
      unitY = New Interval(0, 1)

      q.SetDomain(0, unitX)
      q.SetDomain(1, unitY)


      Dim A As Point3d = q.PointAt(0, 0)
      Dim B As Point3d = q.PointAt(0, 1)
      Dim C As Point3d = q.PointAt(1, 1)
      Dim D As Point3d = q.PointAt(1, 0)

      ' Here A=(0,0), B=(0,1), C=(1,1), D=(1,0) in parameter space. True cuts along the A–C
      ' diagonal, giving ABC and CDA. False cuts along B–D, giving BCD and DAB.
      If typ = True Then
        quadTri = NurbsSurface.CreateFromCorners(A, B, C, A)
        Dim quadTri2 As NurbsSurface = NurbsSurface.CreateFromCorners(C, D, A, C)
        outputQuadList.Add(quadTri)
        outputQuadList.Add(quadTri2)

      Else
        quadTri = NurbsSurface.CreateFromCorners(B, C, D, B)
        Dim quadTri2 As NurbsSurface = NurbsSurface.CreateFromCorners(D, A, B, D)
        outputQuadList.Add(quadTri)
        outputQuadList.Add(quadTri2)

      End If


    Next

    Return outputQuadList

  End Function
  ' Creates a pinwheel style line subdivision
  Public Function ConstQuad(ByVal tri As List(Of NurbsSurface)) As List(Of NurbsSurface)
    ' Each input surface yields exactly three quads, appended in edge order, so the output is
    ' three times as long as the input.
    Dim outputQuadList As New List(Of NurbsSurface)
    Dim quad As NurbsSurface
    Dim totCentroid As Point3d
    Dim cornersEdges As List(Of NurbsCurve)

    For Each q As NurbsSurface In tri

      Dim aBrep As Brep = Brep.CreateFromSurface(q)
      Dim aBrepEdges As BrepEdgeList = aBrep.Edges
      cornersEdges = New List(Of NurbsCurve)

      For Each edge As BrepEdge In aBrepEdges
        cornersEdges.Add(edge.ToNurbsCurve)
      Next

      ' The centroid comes from area mass properties of the surface's Brep. Every quad from this
      ' surface shares it as its fourth corner.
      Dim aMassProps As AreaMassProperties = AreaMassProperties.Compute(aBrep)
      totCentroid = aMassProps.Centroid

      ' Edges 0 and 1 pair with the following edge. Edge 2 pairs with edge 0 to close the ring,
      ' which is the only difference between the two branches.
      For i As Integer = 0 To 2
        If i <> 2 Then
          Dim edgeLine As NurbsCurve = cornersEdges(i)
          Dim edgeLine2 As NurbsCurve = cornersEdges(i + 1)

          'Creates the surfaces.
          Dim One As Point3d = edgeLine.PointAtLength(edgeLine.GetLength() / 2)
          Dim Two As Point3d = edgeLine.PointAtEnd()
          Dim Three As Point3d = edgeLine2.PointAtLength(edgeLine2.GetLength() / 2)
          Dim Four As Point3d = totCentroid

          quad = NurbsSurface.CreateFromCorners(One, Two, Three, Four)
          outputQuadList.Add(quad)

        Else
          Dim edgeLine As NurbsCurve = cornersEdges(i)
          Dim edgeLine2 As NurbsCurve = cornersEdges(0)

          'Creates the surfaces.
          Dim One As Point3d = edgeLine.PointAtLength(edgeLine.GetLength() / 2)
          Dim Two As Point3d = edgeLine.PointAtEnd()
          Dim Three As Point3d = edgeLine2.PointAtLength(edgeLine2.GetLength() / 2)
          Dim Four As Point3d = totCentroid

          quad = NurbsSurface.CreateFromCorners(One, Two, Three, Four)
          outputQuadList.Add(quad)
        End If

      Next
    Next
    Return outputQuadList
  End Function
#End Region


End Class
