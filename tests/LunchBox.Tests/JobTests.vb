Imports GhRun
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Xunit

' One test a LunchBox job, through the host's path: place, feed, solve, read the outputs.
' Expected values are worked out by hand from the inputs (see the comments).
Public Class JobTests

    Friend Shared Function Rect(w As Double, h As Double, Optional z As Double = 0) As NurbsSurface
        Return NurbsSurface.CreateFromCorners(New Point3d(0, 0, z), New Point3d(w, 0, z), New Point3d(w, h, z), New Point3d(0, h, z))
    End Function

    ' Places a component, feeds nickname/value pairs (an Object() is a list) and solves.
    Friend Shared Function Run(name As String, ParamArray inputs() As Object) As GH_Component
        Dim s As New Session()
        Dim c = s.Place(name)
        For k = 0 To inputs.Length - 1 Step 2
            If TypeOf inputs(k + 1) Is Object() Then s.Feed(c, inputs(k), CType(inputs(k + 1), Object())) Else s.Feed(c, inputs(k), inputs(k + 1))
        Next
        s.Solve()
        Return c
    End Function

    Friend Shared Function Lines(c As GH_Component, nick As String) As List(Of Line)
        Return Session.Values(Of Line)(c, nick)
    End Function

    Friend Shared Function Total(ls As List(Of Line)) As Double
        Return ls.Sum(Function(l) l.Length)
    End Function

    ' A closed polyline's area by the shoelace formula (in XY); a surface's or brep's from its brep.
    Friend Shared Function Area(g As Object) As Double
        Dim pl As Polyline = Nothing
        If TypeOf g Is Curve AndAlso g.TryGetPolyline(pl) Then
            Return Math.Abs(Enumerable.Range(0, pl.Count - 1).Sum(Function(i) pl(i).X * pl(i + 1).Y - pl(i + 1).X * pl(i).Y)) / 2
        End If
        Return AreaMassProperties.Compute(If(TypeOf g Is Surface, Brep.CreateFromSurface(g), CType(g, Brep))).Area
    End Function

    Friend Shared Function Corner(c As Curve, i As Integer) As Point3d
        Dim pl As Polyline = Nothing
        Assert.True(c.TryGetPolyline(pl))
        Return pl(i)
    End Function

    Friend Shared Sub Near(x As Double, y As Double, z As Double, p As Point3d)
        Assert.True(p.DistanceTo(New Point3d(x, y, z)) < 0.000001, $"expected {x},{y},{z} got {p}")
    End Sub

    <Fact>
    Public Sub Truss_DividesChordsAndZigzagsBraces()
        Dim c = Run("2D Truss", "CrvA", New LineCurve(New Point3d(0, 5, 0), New Point3d(10, 5, 0)),
                    "CrvB", New LineCurve(New Point3d(0, 0, 0), New Point3d(10, 0, 0)), "N", 4)
        Dim a = Lines(c, "LinesA"), b = Lines(c, "LinesB"), v = Lines(c, "LinesC")
        Assert.Equal(8, a.Count) : Assert.All(a, Sub(l) Assert.Equal(2.5, l.Length, 9))
        Assert.Equal(5, v.Count) : Assert.Equal(25.0, Total(v), 9)
        Assert.Equal(10, Session.Values(Of Point3d)(c, "Nodes").Count)
        ' A(0)-B(1), A(2)-B(1), A(2)-B(3), A(4)-B(3): each √(2.5² + 5²) long.
        Assert.Equal(4, b.Count) : Assert.Equal(4 * Math.Sqrt(31.25), Total(b), 9)
        Near(0, 5, 0, b(0).From) : Near(2.5, 0, 0, b(0).To)
        Near(5, 5, 0, b(1).From) : Near(2.5, 0, 0, b(1).To)
        ' No divisions: an error and no lines, where stations at NaN parameters came out.
        c = Run("2D Truss", "CrvA", New LineCurve(New Point3d(0, 5, 0), New Point3d(10, 5, 0)),
                "CrvB", New LineCurve(New Point3d(0, 0, 0), New Point3d(10, 0, 0)), "N", 0)
        Assert.Empty(Session.Items(c, "LinesC")) : Assert.Empty(Session.Items(c, "Nodes"))
        Assert.Equal({"Error: Number of divisions must be at least 1."}, Session.Messages(c))
    End Sub

    <Fact>
    Public Sub BracedGrid_AddsFourHalfDiagonalsPerCell()
        ' 20 x 10 in 4 x 5 cells of 5 x 2: 4·6 + 5·5 = 49 grid lines, 80 braces to the cell centres.
        Dim c = Run("Braced Grid 2-D Structure", "Srf", Rect(20, 10), "U", 4, "V", 5)
        Dim a = Lines(c, "LinesA"), b = Lines(c, "LinesB")
        Assert.Equal(49, a.Count) : Assert.Equal(24 * 5 + 25 * 2, Total(a), 9)
        Assert.Equal(80, b.Count) : Assert.All(b, Sub(l) Assert.Equal(Math.Sqrt(7.25), l.Length, 9))
        Dim n = Session.Values(Of Point3d)(c, "Nodes")
        Assert.Equal(30 + 20, n.Count) : Near(2.5, 1, 0, n(1))
        Assert.Equal({"Warning: U and V divisions must not be zero."}, Session.Messages(Run("Braced Grid 2-D Structure", "Srf", Rect(20, 10), "U", 0)))
    End Sub

    <Fact>
    Public Sub Diagrid_JoinsNodesOfOneParity()
        ' Type True keeps the 15 of 30 nodes with odd i + j; each one below the last column sends
        ' one or two diagonals of √(5² + 2²).
        Dim c = Run("Diagrid Structure", "Srf", Rect(20, 10), "U", 4, "V", 5)
        Dim l = Lines(c, "Lines")
        Assert.Equal(20, l.Count) : Assert.All(l, Sub(x) Assert.Equal(Math.Sqrt(29), x.Length, 9))
        Dim n = Session.Values(Of Point3d)(c, "Nodes")
        Assert.Equal(15, n.Count) : Near(0, 2, 0, n(0))
        c = Run("Diagrid Structure", "Srf", Rect(20, 10), "U", 4, "V", 5, "T", False)
        Assert.Equal(20, Lines(c, "Lines").Count)
        Near(0, 0, 0, Session.Values(Of Point3d)(c, "Nodes")(0))
        Assert.Equal({"Warning: U and V divisions must not be zero."}, Session.Messages(Run("Diagrid Structure", "Srf", Rect(20, 10), "U", 0)))
    End Sub

    <Fact>
    Public Sub Grid_DividesSurfaceInUAndV()
        Dim c = Run("Grid Structure", "Srf", Rect(20, 10), "U", 4, "V", 5)
        Dim l = Lines(c, "Lines")
        Assert.Equal(49, l.Count) : Assert.Equal(24 * 5 + 25 * 2, Total(l), 9)
        Dim n = Session.Values(Of Point3d)(c, "Nodes")
        Assert.Equal(30, n.Count) : Near(0, 2, 0, n(1)) : Near(20, 10, 0, n(29))
        ' Zero divisions: a warning and no nodes, where nodes at NaN parameters came out.
        c = Run("Grid Structure", "Srf", Rect(20, 10), "U", 0, "V", 5)
        Assert.Empty(Session.Items(c, "Nodes"))
        Assert.Equal({"Warning: U and V divisions must not be zero."}, Session.Messages(c))
    End Sub

    <Fact>
    Public Sub HexStructure_BuildsSegmentsAndAngles()
        ' 61 segments on even i + j (0.6 long inside, 0.3 on the j = 0 and 10 rows) and 100 angle
        ' lines of √(1² + 0.4²).
        Dim c = Run("Hexagonal Structure", "Srf", Rect(10, 10))
        Dim l = Lines(c, "Lines")
        Assert.Equal(161, l.Count)
        Assert.Equal(100, l.Where(Function(x) Math.Abs(x.Length - Math.Sqrt(1.16)) < 0.000000001).Count)
        Assert.Equal(12 * 0.3 + 49 * 0.6 + 100 * Math.Sqrt(1.16), Total(l), 9)
        Assert.Equal(122, Session.Values(Of Point3d)(c, "Nodes").Count)
        ' Type True: remainder 0 of (i + j) / 3 branches along U and V, remainder 1 runs a diagonal.
        c = Run("Hexagonal Structure", "Srf", Rect(10, 10), "T", True)
        Assert.Equal(107, Lines(c, "Lines").Count)
        Assert.Equal({"Warning: U and V divisions must not be zero."}, Session.Messages(Run("Hexagonal Structure", "Srf", Rect(10, 10), "U", 0)))
    End Sub

    <Fact>
    Public Sub SpaceTruss1_OffsetsCentreGridByDepth()
        Dim c = Run("Space Truss Structure 1", "Srf", Rect(20, 10), "U", 4, "V", 5, "D", 5.0)
        Assert.Equal(49, Lines(c, "LinesA").Count)
        ' Centres (2.5 + 5i, 1 + 2j) lifted to z = 5: 3·5 lines of 5 and 4·4 of 2.
        Dim top = Lines(c, "LinesB")
        Assert.Equal(31, top.Count) : Assert.Equal(15 * 5 + 16 * 2, Total(top), 9)
        Assert.All(top, Sub(x) Assert.Equal(5.0, x.From.Z, 9))
        Dim web = Lines(c, "Web")
        Assert.Equal(80, web.Count) : Assert.All(web, Sub(x) Assert.Equal(Math.Sqrt(32.25), x.Length, 9))
        Assert.Equal(50, Session.Values(Of Point3d)(c, "Nodes").Count)
        Assert.Equal({"Warning: U and V divisions must not be zero."}, Session.Messages(Run("Space Truss Structure 1", "Srf", Rect(20, 10), "U", 0)))
    End Sub

    <Fact>
    Public Sub SpaceTruss2_WebsBetweenTwoSurfaces()
        Dim c = Run("Space Truss Structure 2", "Srf-A", Rect(20, 10), "Srf-B", Rect(20, 10, 3), "U", 4, "V", 5)
        Assert.Equal(49, Lines(c, "LinesA").Count)
        Dim top = Lines(c, "LinesB")
        Assert.Equal(31, top.Count) : Near(2.5, 1, 3, top(0).From)
        Dim web = Lines(c, "Web")
        Assert.Equal(80, web.Count) : Assert.All(web, Sub(x) Assert.Equal(Math.Sqrt(16.25), x.Length, 9))
        Assert.Equal(50, Session.Values(Of Point3d)(c, "Nodes").Count)
        Assert.Equal({"Warning: U and V divisions must not be zero."}, Session.Messages(Run("Space Truss Structure 2", "Srf-A", Rect(20, 10), "Srf-B", Rect(20, 10, 3), "U", 0)))
    End Sub

    <Fact>
    Public Sub QuadGrid_GivesCornersCentresAndNormals()
        Dim c = Run("Quad Grid", "Srf", Rect(20, 10), "U", 4, "V", 5)
        ' Cell 1 is i = 0, j = 1: x 0..5, y 2..4.
        Near(0, 2, 0, Session.Values(Of Point3d)(c, "C1")(1))
        Near(5, 2, 0, Session.Values(Of Point3d)(c, "C2")(1))
        Near(5, 4, 0, Session.Values(Of Point3d)(c, "C3")(1))
        Near(0, 4, 0, Session.Values(Of Point3d)(c, "C4")(1))
        Dim m = Session.Values(Of Point3d)(c, "MPt")
        Assert.Equal(20, m.Count) : Near(2.5, 3, 0, m(1)) : Near(17.5, 9, 0, m(19))
        Dim n = Session.Values(Of Vector3d)(c, "N")
        Assert.Equal(20, n.Count) : Assert.All(n, Sub(v) Near(0, 0, 1, New Point3d(v)))
    End Sub

    <Fact>
    Public Sub QuadPanels_CoverTheSurface()
        Dim c = Run("Quad Panels", "Srf", Rect(20, 10), "U", 4, "V", 5)
        Dim p = Session.Values(Of Surface)(c, "Panels")
        Assert.Equal(20, p.Count) : Assert.All(p, Sub(s) Assert.Equal(10.0, Area(s), 6))
        Near(5, 2, 0, p(1).PointAt(p(1).Domain(0).Max, p(1).Domain(1).Min))
    End Sub

    <Fact>
    Public Sub DiamondPanels_TileSurfaceWithDiamondsAndEdgeTriangles()
        Dim c = Run("Diamond Panels", "Srf", Rect(10, 10))
        Dim d = Session.Values(Of Surface)(c, "Diamonds"), t = Session.Values(Of Surface)(c, "Triangles")
        ' 41 diamonds of 2, 16 edge triangles of 1 and 4 corner triangles of 0.5.
        Assert.Equal(41, d.Count) : Assert.All(d, Sub(s) Assert.Equal(2.0, Area(s), 6))
        Assert.Equal(20, t.Count) : Assert.Equal(18.0, t.Sum(Function(s) Area(s)), 6)
        Assert.Equal({"Warning: U and V divisions must not be zero."}, Session.Messages(Run("Diamond Panels", "Srf", Rect(10, 10), "U", 0)))
    End Sub

    <Fact>
    Public Sub DiamondGrid_CentresDiamondsOnEveryOtherNode()
        Dim c = Run("Diamond Grid", "Srf", Rect(10, 10), "U", 2, "V", 2)
        ' Nodes (0,0), (0,2), (1,1), (2,0), (2,2); node (1,1) has all four neighbours.
        Dim m = Session.Values(Of Point3d)(c, "MPt")
        Assert.Equal(5, m.Count) : Near(5, 5, 0, m(2))
        ' At a corner two neighbours collapse onto the node: corners (0,0),(0,0),(5,0),(0,5).
        Near(1.25, 1.25, 0, m(0))
        Near(0, 5, 0, Session.Values(Of Point3d)(c, "C1")(2)) : Near(5, 0, 0, Session.Values(Of Point3d)(c, "C2")(2))
        Near(10, 5, 0, Session.Values(Of Point3d)(c, "C3")(2)) : Near(5, 10, 0, Session.Values(Of Point3d)(c, "C4")(2))
        Assert.All(Session.Values(Of Vector3d)(c, "N"), Sub(v) Near(0, 0, 1, New Point3d(v)))
        Assert.Equal({"Warning: U and V divisions must not be zero."}, Session.Messages(Run("Diamond Grid", "Srf", Rect(10, 10), "U", 0)))
    End Sub

    <Fact>
    Public Sub HexCells_TileSurface()
        Dim c = Run("Hexagon Cells", "Srf", Rect(10, 10))
        Dim cells = Session.Values(Of Curve)(c, "Cells")
        Assert.Equal(61, cells.Count) : Assert.All(cells, Sub(x) Assert.True(x.IsClosed))
        Assert.Equal(100.0, cells.Sum(Function(x) Area(x)), 6)
        ' An inner cell spans 2 x 1.5 and loses four corner triangles of 1 x 0.25: area 2.
        Assert.Equal(2.0, Area(cells(12)), 6)
        ' The cell of node (1,1) runs (0,1.25), (0,0.75), (1,0.25), (2,0.75), (2,1.25), (1,1.75).
        Near(0, 1.25, 0, Corner(cells(6), 0)) : Near(1, 0.25, 0, Corner(cells(6), 2)) : Near(1, 1.75, 0, Corner(cells(6), 5))
        Assert.Equal(61, Session.Values(Of Point3d)(c, "Centers").Count)
        Assert.Equal({"Warning: U and V divisions must not be zero."}, Session.Messages(Run("Hexagon Cells", "Srf", Rect(10, 10), "U", 0)))
    End Sub

    <Fact>
    Public Sub ConstQuad_SplitsTriangleIntoThreeQuadsAroundCentroid()
        Dim tri = NurbsSurface.CreateFromCorners(New Point3d(0, 0, 0), New Point3d(10, 0, 0), New Point3d(0, 10, 0), New Point3d(0, 0, 0))
        Dim c = Run("Constant Quad Subdivide", "Quad", tri, "N", 1)
        Dim q = Session.Values(Of Curve)(c, "Quad")
        Assert.Equal(3, q.Count)
        For Each x In q
            Assert.True(x.IsClosed) : Assert.Equal(50 / 3, Area(x), 6)
            Near(10 / 3, 10 / 3, 0, Corner(x, 3))
        Next
        ' Edge midpoint (5,0), corner (10,0), next midpoint (5,5).
        Near(5, 0, 0, q(0).PointAtStart) : Near(10, 0, 0, Corner(q(0), 1))
        ' Each round splits the quads into triangles again: 3·6 cells for N = 2, either diagonal.
        For Each r In {True, False}
            c = Run("Constant Quad Subdivide", "Quad", tri, "N", 2, "R", r, "Wires", False)
            Dim s = Session.Values(Of Surface)(c, "Quad")
            Assert.Equal(18, s.Count) : Assert.Equal(50.0, s.Sum(Function(x) Area(x)), 6)
        Next
    End Sub

    <Fact>
    Public Sub QuadSub_SubdividesKeptQuadrants()
        Dim c = Run("Subdivide Quad", "Quad", Rect(10, 10))
        Dim a = Session.Values(Of Curve)(c, "QuadA")
        Assert.Equal(16, a.Count) : Assert.All(a, Sub(x) Assert.Equal(6.25, Area(x), 6))
        Assert.Empty(Session.Items(c, "QuadB"))
        ' B1 False parks the first quadrant in B each round: 5 x 5 at the origin, then 2.5 x 2.5s.
        c = Run("Subdivide Quad", "Quad", Rect(10, 10), "B1", False)
        Dim b = Session.Values(Of Curve)(c, "QuadB")
        Assert.Equal(9, Session.Items(c, "QuadA").Count)
        Assert.Equal(4, b.Count) : Assert.Equal(25.0, Area(b(0)), 6) : Near(5, 5, 0, Corner(b(0), 2))
    End Sub

    <Fact>
    Public Sub Frame_LoftsBandBetweenPanelAndScaledCopy()
        Dim c = Run("Panel Frame", "Panel", Rect(20, 10).ToBrep(), "S", 0.5)
        ' Scaled by 0.5 about the centroid (10,5): 10 x 5 from (5,2.5); the band is 200 - 50.
        Dim inner = Session.Values(Of Brep)(c, "Panel")(0)
        Assert.Equal(50.0, Area(inner), 6)
        Dim bb = inner.GetBoundingBox(True)
        Near(5, 2.5, 0, bb.Min) : Near(15, 7.5, 0, bb.Max)
        Assert.Equal(150.0, Area(Session.Values(Of Brep)(c, "Frame")(0)), 6)
    End Sub

    <Fact>
    Public Sub PlatoOcta_BuildsOctahedronOnPlane()
        ' Edge r·√2: area 2√3·(r√2)² = 4√3·r², volume (√2/3)·(r√2)³ = 4/3·r³.
        Dim c = Run("Platonic Octahedron", "Pln", New Plane(New Point3d(5, 5, 5), Vector3d.ZAxis), "Rad", 2.0)
        Dim b = Session.Values(Of Brep)(c, "Plato")(0)
        Assert.True(b.IsSolid) : Assert.Equal(8, b.Faces.Count) : Assert.Equal(6, b.Vertices.Count)
        Assert.Equal(16 * Math.Sqrt(3), Area(b), 6)
        Assert.Equal(32 / 3, b.GetVolume(), 6)
        Dim bb = b.GetBoundingBox(True)
        Near(3, 3, 3, bb.Min) : Near(7, 7, 7, bb.Max)
    End Sub

    <Fact>
    Public Sub PlatoOcta_TruncationBranches()
        ' Trunc 1: cuboctahedron of edge r (area (6 + 2√3)·r²); Trunc 2/3: truncated octahedron of
        ' edge r·√(2/5) (area (6 + 12√3)·e²); a negative Trunc matches no branch.
        Dim b = Session.Values(Of Brep)(Run("Platonic Octahedron", "Trunc", 1.0), "Plato")(0)
        Assert.Equal(14, b.Faces.Count) : Assert.Equal(12, b.Vertices.Count)
        Assert.Equal((6 + 2 * Math.Sqrt(3)) * 100, Area(b), 6)
        b = Session.Values(Of Brep)(Run("Platonic Octahedron", "Trunc", 2 / 3), "Plato")(0)
        Assert.Equal(14, b.Faces.Count) : Assert.Equal(24, b.Vertices.Count) : Assert.True(b.IsSolid)
        Assert.Equal((6 + 12 * Math.Sqrt(3)) * 40, Area(b), 6)
        Assert.Empty(Session.Items(Run("Platonic Octahedron", "Trunc", -1.0), "Plato"))
    End Sub

    <Fact>
    Public Sub Torus_SurfaceSpansTheDomains()
        ' U = 3 rows at u = 0, π/4, π/2; V = 5 at v = -π..π. At v = -π the radius is (c - r)·s = 10.
        Dim c = Run("Torus Surface", "U", 3, "V", 5, "D1", New Interval(0, Math.PI / 2))
        Dim s = Session.Values(Of Surface)(c, "Srf")(0)
        Dim u = s.Domain(0), v = s.Domain(1)
        Near(10, 0, 0, s.PointAt(u.Min, v.Min)) : Near(0, 10, 0, s.PointAt(u.Max, v.Max))
        ' Degree 2 over the v control points x = 10, 20, 30, 20, 10 (z = 0, -10, 0, 10, 0): mid-span
        ' weights 1/8, 3/4, 1/8 give x = 27.5.
        Near(27.5, 0, 0, s.PointAt(u.Min, v.Mid))
        ' One division makes the step infinite; the sampling loop never ended.
        c = Run("Torus Surface", "U", 1)
        Assert.Empty(Session.Items(c, "Srf"))
        Assert.Equal({"Error: U and V divisions must be at least 2."}, Session.Messages(c))
    End Sub

    <Fact>
    Public Sub ObjectSave_BakesExportsAndCleansUp()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "lunchbox-save-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim c = Run("Object Save", "Bake", True, "Dir", dir, "File", "out.txt", "objColor", Drawing.Color.Red,
                    "Objects", New Object() {New Point3d(1, 2, 3), New LineCurve(New Point3d(0, 0, 0), New Point3d(3, 4, 0)), "skipped"})
        Dim text = IO.File.ReadAllLines(IO.Path.Combine(dir, "out.txt"))
        Assert.StartsWith("# 2 objects", text(0))
        Assert.Matches("^point name=""GH_Obj"" layer=""GH_Export"" color=255,0,0 .* 1,2,3$", text(1))
        Assert.Matches("^curve name=""GH_Obj"" layer=""GH_Export"" .* length=5 ", text(2))
        ' The baked objects and the layer are gone again.
        Dim doc = Rhino.RhinoDoc.ActiveDoc
        Assert.Empty(doc.Objects) : Assert.True(doc.Layers.Find("GH_Export", True) < 0)
        Dim h = Rhino.RhinoApp.CommandHistory
        Assert.Equal({"_SelNone -> Success", "-_SelLayer ""GH_Export"" -> Success", $"-_Export ""{dir}/out.txt"" Enter Enter -> Success", "_delete -> Success"}, h.Skip(h.Count - 4))
        ' A point that the user had selected on another layer is neither exported nor deleted.
        Dim s As New Session()
        c = s.Place("Object Save")
        doc = Rhino.RhinoDoc.ActiveDoc
        doc.Objects.AddPoint(New Point3d(7, 7, 7), Nothing)
        doc.Objects.Single().IsSelected = True
        s.Feed(c, "Bake", True) : s.Feed(c, "Dir", dir) : s.Feed(c, "File", "out.txt") : s.Feed(c, "Objects", New Point3d(1, 2, 3))
        s.Solve()
        Assert.StartsWith("# 1 objects", IO.File.ReadAllLines(IO.Path.Combine(dir, "out.txt"))(0))
        Assert.Single(doc.Objects)
        IO.Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub ObjectSave_DoesNothingUnlessBakedWithADirectory()
        Dim n = Rhino.RhinoApp.CommandHistory.Count
        Dim c = Run("Object Save", "Dir", IO.Path.GetTempPath(), "Objects", New Point3d(1, 2, 3))
        Assert.Empty(Rhino.RhinoDoc.ActiveDoc.Objects)
        c = Run("Object Save", "Bake", True, "Objects", New Point3d(1, 2, 3))
        Assert.Contains("Input parameter Dir failed to collect data", Session.Messages(c).Single())
        Assert.Equal(n, Rhino.RhinoApp.CommandHistory.Count)
    End Sub

End Class
