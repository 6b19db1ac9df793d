' Builds diamond-shaped panels on a surface by treating the U/V division lines as a grid of nodes
' and taking every second node in a checkerboard pattern as a panel centre. Each selected node's
' four corners are the neighbouring nodes to its left, below, right and above in parameter space.
' Inner nodes give full four-sided diamonds. Nodes on the boundary lose one or two neighbours and
' give three-sided panels, which go to a second output.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class PANEL_Diamond
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Diamond Panels", "Diamond", "Creates diamond panels on a surface.", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{8582bf30-b78b-4d21-b4cf-f744a84af497}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.PANEL_Diamond
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        pManager.Register_GenericParam("Diamond Panels", "Diamonds", "Full panel conditions (diamond quads)")
        pManager.Register_GenericParam("Tri Panels", "Triangles", "End panel conditions (triangular)")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        Dim sourceSurface As Surface = Nothing
        Dim divX As Integer = 0
        Dim divY As Integer = 0

        DA.GetData(0, sourceSurface)
        DA.GetData(1, divX)
        DA.GetData(2, divY)


        ' Get surface measure
        Dim length_surface_X As Double
        Dim length_surface_Y As Double

        sourceSurface.GetSurfaceSize(length_surface_Y, length_surface_X)

        ' Set domain
        Dim dom1 As Interval
        Dim dom2 As Interval
        dom1 = New Interval(0, 1)
        dom2 = New Interval(0, 1)
        ' Setting both domains to 0..1 lets a fraction such as i / divX be passed straight to
        ' PointAt as a parameter; every PointAt call below depends on this.
        sourceSurface.SetDomain(0, dom1)
        sourceSurface.SetDomain(1, dom2)
        Dim length_surface_dom_X, length_surface_dom_Y As Double

        ' Designate points of transposed and scaled quad
        Dim p0 As Point3d
        Dim p1 As Point3d
        Dim p2 As Point3d
        Dim p3 As Point3d

        Dim diamonds As New List(Of NurbsSurface)
        Dim ends As New List(Of NurbsSurface)

        ' Zero is rejected because 1 / 0 on these Integers gives an infinite Double step. Negative
        ' counts get past this check, but the For loops then run zero times and both outputs are
        ' empty.
        If divX = 0 OrElse divY = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "U and V divisions must not be zero.")
            Return
        End If
        ' Parameter step between grid lines, for example 0.1 for the default 10 divisions.
        length_surface_dom_X = 1 / divX
        length_surface_dom_Y = 1 / divY

        Dim quad As NurbsSurface
        ' The loops run over nodes rather than cells, so the bounds are inclusive: 10 divisions
        ' give node indices 0 to 10.
        For i As Integer = 0 To divX
            For j As Integer = 0 To divY

                ' Checkerboard selection: only nodes whose index sum is even become panel centres,
                ' so neighbouring diamonds share edges and do not overlap.
                If ((i + j) Mod 2 = 0) Then

                    ' On the boundary a missing neighbour is replaced by the node itself, so that
                    ' corner collapses onto the centre; the branch below uses this to decide the
                    ' panel shape.
                    If i > 0 Then
                        p0 = sourceSurface.PointAt((i - 1) * length_surface_dom_X, j * length_surface_dom_Y)
                    Else
                        p0 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                    End If

                    If j > 0 Then
                        p1 = sourceSurface.PointAt(i * length_surface_dom_X, (j - 1) * length_surface_dom_Y)
                    Else
                        p1 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                    End If

                    If i < divX Then
                        p2 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, j * length_surface_dom_Y)
                    Else
                        p2 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                    End If

                    ' Same as j < divY, so the top row also clamps p3 to the node.
                    If j <= divY - 1 Then
                        p3 = sourceSurface.PointAt(i * length_surface_dom_X, (j + 1) * length_surface_dom_Y)
                    Else
                        p3 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                    End If

                    ' Only nodes with all four neighbours give a true diamond. For divX = divY = 2
                    ' (step 0.5), node (1,1) gets corners (0,0.5), (0.5,0), (1,0.5), (0.5,1) in
                    ' parameter space, and (0,0), (0,2), (2,0), (2,2) become corner ends, one
                    ' diamond and four ends in all.
                    If i > 0 And j > 0 And i < divX And j <= divY - 1 Then
                        quad = NurbsSurface.CreateFromCorners(p0, p1, p2, p3)
                        diamonds.Add(quad)
                    Else
                        ' At a corner node two neighbours are clamped, so two of the four corners
                        ' coincide at the node and the quad is really a triangle. The three checks
                        ' after this one can only be reached when the node passes the even-sum
                        ' test, for example (0, divY) only when divY is even.
                        If i = 0 And j = 0 Then
                            quad = NurbsSurface.CreateFromCorners(p0, p1, p2, p3)
                            ends.Add(quad)
                        End If
                        If i = 0 And j = divY Then
                            quad = NurbsSurface.CreateFromCorners(p0, p1, p2, p3)
                            ends.Add(quad)
                        End If
                        If i = divX And j = 0 Then
                            quad = NurbsSurface.CreateFromCorners(p0, p1, p2, p3)
                            ends.Add(quad)
                        End If
                        If i = divX And j = divY Then
                            quad = NurbsSurface.CreateFromCorners(p0, p1, p2, p3)
                            ends.Add(quad)
                        End If

                        ' On the left edge p0 equals the node, so the triangle is built from
                        ' below, right and above, and the first corner is repeated to fill the
                        ' fourth slot.
                        If i = 0 And j > 0 And j < divY Then
                            quad = NurbsSurface.CreateFromCorners(p1, p2, p3, p1)
                            ends.Add(quad)
                        End If
                        ' On the right edge p2 is the clamped corner, so it is left out and p0 is
                        ' repeated.
                        If i = divX And j > 0 And j < divY Then
                            quad = NurbsSurface.CreateFromCorners(p0, p1, p3, p0)
                            ends.Add(quad)
                        End If
                        ' On the bottom edge p1 is the clamped corner and is skipped.
                        If j = 0 And i > 0 And i < divX Then
                            quad = NurbsSurface.CreateFromCorners(p0, p2, p3, p0)
                            ends.Add(quad)
                        End If
                        ' On the top edge p3 is the clamped corner and is skipped.
                        If j = divY And i > 0 And i < divX Then
                            quad = NurbsSurface.CreateFromCorners(p0, p1, p2, p0)
                            ends.Add(quad)
                        End If
                    End If
                End If
            Next
        Next

        ' Output
        DA.SetDataList(0, diamonds)
        ' Panel lists are in loop order, with i outer and j inner.
        DA.SetDataList(1, ends)

    End Sub

End Class
