' Builds hexagonal cells on a surface from the same checkerboard of U/V grid nodes used for
' diamond panels. Each selected node takes six vertices: two on the grid line to its left, two on
' the line to its right, one below and one above. These vertices are slid along V by the t input,
' measured in grid spacings, so t sets the hexagon's proportions. Inner nodes give closed
' six-sided polylines. Boundary nodes drop the vertices that fall outside the grid and give four-
' or five-sided cells. The node points themselves are output as centres, one per cell.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class PANEL_HexCells
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Hexagon Cells", "Hex", "Creates hexagonal cells on surface.", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{56dba203-8834-40e4-8e98-cf64f2b791a6}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.PANEL_HexCells
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
        ' t is measured in grid spacings along V: the side vertices sit t above and below the node
        ' row, and the top and bottom vertices sit 1 - t from it.
        pManager.AddNumberParameter("t Parameter", "t", "A parameter value to transform the hexagon angle.", GH_ParamAccess.item, 0.25)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        pManager.Register_GenericParam("Hexagon Cells", "Cells", "Closed Polyline Cells.")
        pManager.Register_GenericParam("Centers", "Centers", "Centers of the hexagon cells")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        Dim sourceSurface As Surface = Nothing
        Dim divX As Integer = 0
        Dim divY As Integer = 0
        Dim t As Double = 0

        DA.GetData(0, sourceSurface)
        DA.GetData(1, divX)
        DA.GetData(2, divY)
        DA.GetData(3, t)

        ' Get surface measure
        Dim length_surface_X As Double
        Dim length_surface_Y As Double

        sourceSurface.GetSurfaceSize(length_surface_Y, length_surface_X)

        ' Set domain
        Dim dom1 As Interval
        Dim dom2 As Interval
        dom1 = New Interval(0, 1)
        dom2 = New Interval(0, 1)
        ' Both domains become 0..1, so (index + offset) * step is a valid surface parameter.
        sourceSurface.SetDomain(0, dom1)
        sourceSurface.SetDomain(1, dom2)
        Dim length_surface_dom_X, length_surface_dom_Y As Double

        ' Designate list of Polylines
        Dim TPolylines As New List(Of PolylineCurve)

        ' Designate points of transposed and scaled quad

        Dim polygonPts0 = New List(Of Point3d)
        Dim polygonPts1 = New List(Of Point3d)
        Dim polygonPts2 = New List(Of Point3d)
        Dim polygonPts3 = New List(Of Point3d)
        Dim polygonPts4 = New List(Of Point3d)
        Dim polygonPts5 = New List(Of Point3d)
        ' Collects the node point of every visited node. Each visited node also gives exactly one
        ' cell, so this list lines up index for index with the cells.
        Dim polygonPtsP = New List(Of Point3d)

        ' Guarding zero avoids an infinite step from 1 / 0. Negative counts skip both loops and
        ' give empty outputs.
        If divX = 0 OrElse divY = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "U and V divisions must not be zero.")
            Return
        End If
        length_surface_dom_X = 1 / divX
        length_surface_dom_Y = 1 / divY

        ' Vertex layout around node (i,j): p0 is left-upper, p1 left-lower, p2 bottom, p3
        ' right-upper, p4 right-lower and p5 top.
        Dim p0, p1, p2, p3, p4, p5, pP As Point3d

        For i As Integer = 0 To divX

            For j As Integer = 0 To divY

                ' Only nodes with an even index sum become cell centres, giving the offset rows
                ' that let hexagons interlock.
                If ((i + j) Mod 2 = 0) Then

                    If i > 0 Then

                        ' For t between 0 and 1 this only happens on the top row, j = divY. The
                        ' vertex is then pulled back onto that row so it stays on the surface.
                        If j + t > divY Then
                            p0 = sourceSurface.PointAt((i - 1) * length_surface_dom_X, j * length_surface_dom_Y)
                            polygonPts0.Add(p0)
                        Else
                            p0 = sourceSurface.PointAt((i - 1) * length_surface_dom_X, (j + t) * length_surface_dom_Y)
                            polygonPts0.Add(p0)
                        End If

                        ' Likewise this only triggers on row 0, clamping the lower vertex to the
                        ' bottom edge.
                        If j - t < 0.0 Then
                            p1 = sourceSurface.PointAt((i - 1) * length_surface_dom_X, j * length_surface_dom_Y)
                            polygonPts1.Add(p1)
                        Else
                            p1 = sourceSurface.PointAt((i - 1) * length_surface_dom_X, (j - t) * length_surface_dom_Y)
                            polygonPts1.Add(p1)
                        End If

                        pP = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                        polygonPtsP.Add(pP)

                    Else
                        ' In the first column there is no line to the left, so p0 and p1 both
                        ' collapse onto the node itself.
                        p0 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                        polygonPts0.Add(p0)
                        p1 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                        polygonPts1.Add(p1)
                        pP = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                        polygonPtsP.Add(pP)

                    End If

                    If j > 0 Then
                        ' For j of 1 or more this is only true when t is negative. With t between
                        ' 0 and 1 the bottom vertex is always at j - 1 + t.
                        If j - (1 - t) < 0.0 Then
                            p2 = sourceSurface.PointAt(i * length_surface_dom_X, (j - 1) * length_surface_dom_Y)
                            polygonPts2.Add(p2)
                        Else
                            p2 = sourceSurface.PointAt(i * length_surface_dom_X, (j - (1 - t)) * length_surface_dom_Y)
                            polygonPts2.Add(p2)
                        End If

                    Else
                        ' On row 0 there is no vertex below, so p2 sits on the node.
                        p2 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                        polygonPts2.Add(p2)
                    End If

                    If i < divX Then

                        If j + t > divY Then
                            p3 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, j * length_surface_dom_Y)
                            polygonPts3.Add(p3)
                        Else
                            p3 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, (j + t) * length_surface_dom_Y)
                            polygonPts3.Add(p3)
                        End If

                        If j - t < 0.0 Then
                            p4 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, j * length_surface_dom_Y)
                            polygonPts4.Add(p4)
                        Else
                            p4 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, (j - t) * length_surface_dom_Y)
                            polygonPts4.Add(p4)
                        End If

                    Else
                        ' In the last column there is no line to the right, so p3 and p4 collapse
                        ' onto the node.
                        p3 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                        polygonPts3.Add(p3)
                        p4 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                        polygonPts4.Add(p4)
                    End If

                    ' Equivalent to j < divY; on the top row p5 is the node itself.
                    If j <= divY - 1 Then
                        p5 = sourceSurface.PointAt(i * length_surface_dom_X, (j + (1 - t)) * length_surface_dom_Y)
                        polygonPts5.Add(p5)
                    Else
                        p5 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                        polygonPts5.Add(p5)
                    End If

                    ' An inner node keeps all six vertices. Example with divX = divY = 2 (step
                    ' 0.5), t = 0.25 and node (1,1): p0 = (0,0.625), p1 = (0,0.375), p2 =
                    ' (0.5,0.125), p4 = (1,0.375), p3 = (1,0.625), p5 = (0.5,0.875) in parameter
                    ' space.
                    If i > 0 And j > 0 And i < divX And j <= divY - 1 Then

                        Dim poly = New List(Of Point3d)

                        ' Vertices are ordered around the node as left-upper, left-lower, bottom,
                        ' right-lower, right-upper, top. Repeating p0 at the end closes the
                        ' polyline.
                        poly.Add(p0)
                        poly.Add(p1)
                        poly.Add(p2)
                        poly.Add(p4)
                        poly.Add(p3)
                        poly.Add(p5)
                        poly.Add(p0)

                        Dim tPolyline As New PolylineCurve(poly)
                        TPolylines.Add(tPolyline)

                    Else
                        ' At the lower-left corner p0, p1 and p2 all equal the node, so the cell
                        ' is a quad: node, right-lower, right-upper, top. With the example values
                        ' these are (0,0), (0.5,0), (0.5,0.125), (0,0.375).
                        If i = 0 And j = 0 Then

                            Dim poly = New List(Of Point3d)

                            poly.Add(p0)
                            poly.Add(p4)
                            poly.Add(p3)
                            poly.Add(p5)
                            poly.Add(p0)

                            Dim tPolyline As New PolylineCurve(poly)
                            TPolylines.Add(tPolyline)

                        End If
                        ' Node (0, divY) passes the even-sum test only when divY is even, which
                        ' this parity check matches. Here p5 is the node and p3 is clamped onto
                        ' the top row, so the quad skips p5.
                        If i = 0 And j = divY AndAlso divY Mod 2 = 0 Then

                            Dim poly = New List(Of Point3d)

                            poly.Add(p0)
                            poly.Add(p2)
                            poly.Add(p4)
                            poly.Add(p3)
                            poly.Add(p0)

                            Dim tPolyline As New PolylineCurve(poly)
                            TPolylines.Add(tPolyline)

                        End If
                        ' Node (divX, 0) is visited only when divX is even. Here p2, p3 and p4 sit
                        ' on the node, so p4 stands for it, between the left-lower and top
                        ' vertices.
                        If i = divX And j = 0 AndAlso divX Mod 2 = 0 Then

                            Dim poly = New List(Of Point3d)

                            poly.Add(p0)
                            poly.Add(p1)
                            poly.Add(p4)
                            poly.Add(p5)
                            poly.Add(p0)

                            Dim tPolyline As New PolylineCurve(poly)
                            TPolylines.Add(tPolyline)

                        End If

                        ' At the upper-right corner p3, p4 and p5 coincide with the node. Both
                        ' branches build the same quad: left-upper (clamped to the top row),
                        ' left-lower, bottom, node.
                        If i = divX And j = divY Then
                            If divX Mod 2 = 0 And divY Mod 2 = 0 Then
                                Dim poly = New List(Of Point3d)
                                poly.Add(p0)
                                poly.Add(p1)
                                poly.Add(p2)
                                poly.Add(p5)
                                poly.Add(p0)
                                Dim tPolyline As New PolylineCurve(poly)
                                TPolylines.Add(tPolyline)
                            Else

                                Dim poly = New List(Of Point3d)

                                poly.Add(p0)
                                poly.Add(p1)
                                poly.Add(p2)
                                poly.Add(p5)
                                poly.Add(p0)

                                Dim tPolyline As New PolylineCurve(poly)
                                TPolylines.Add(tPolyline)

                            End If

                        End If

                        ' Left edge: p0 and p1 coincide with the node, so p0 appears once and p1
                        ' is left out, giving a pentagon.
                        If i = 0 And j > 0 And j < divY Then

                            Dim poly = New List(Of Point3d)

                            poly.Add(p0)
                            poly.Add(p2)
                            poly.Add(p4)
                            poly.Add(p3)
                            poly.Add(p5)
                            poly.Add(p0)

                            Dim tPolyline As New PolylineCurve(poly)
                            TPolylines.Add(tPolyline)

                        End If
                        ' Right edge: p3 and p4 coincide with the node, so only p4 is kept to give
                        ' a pentagon.
                        If i = divX And j > 0 And j < divY Then

                            Dim poly = New List(Of Point3d)

                            poly.Add(p0)
                            poly.Add(p1)
                            poly.Add(p2)
                            poly.Add(p4)
                            poly.Add(p5)
                            poly.Add(p0)

                            Dim tPolyline As New PolylineCurve(poly)
                            TPolylines.Add(tPolyline)

                        End If
                        ' Bottom edge: p2 is the node and is omitted. p1 and p4 were clamped to
                        ' row 0, so the cell's lower side runs along the surface edge.
                        If j = 0 And i > 0 And i < divX Then

                            Dim poly = New List(Of Point3d)

                            poly.Add(p0)
                            poly.Add(p1)
                            poly.Add(p4)
                            poly.Add(p3)
                            poly.Add(p5)
                            poly.Add(p0)

                            Dim tPolyline As New PolylineCurve(poly)
                            TPolylines.Add(tPolyline)

                        End If
                        ' Top edge: p5 is the node and is omitted. p0 and p3 were clamped to the
                        ' top row, so the cell's upper side follows the surface edge.
                        If j = divY And i > 0 And i < divX Then

                            Dim poly = New List(Of Point3d)

                            poly.Add(p0)
                            poly.Add(p1)
                            poly.Add(p2)
                            poly.Add(p4)
                            poly.Add(p3)
                            poly.Add(p0)

                            Dim tPolyline As New PolylineCurve(poly)
                            TPolylines.Add(tPolyline)

                        End If
                    End If

                End If

            Next

        Next

        ' Output
        DA.SetDataList(0, TPolylines)
        ' Centres are the grid nodes on the surface, not the centroids of the polylines.
        DA.SetDataList(1, polygonPtsP)

    End Sub

End Class
