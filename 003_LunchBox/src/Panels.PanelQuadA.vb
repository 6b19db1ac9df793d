' Divides a surface into a regular grid of four-cornered panels by sampling it at evenly spaced
' U/V parameters. Each cell (i,j) takes its corners from the grid nodes at (i,j), (i+1,j),
' (i+1,j+1) and (i,j+1) and joins them with a bilinear patch. Panels are output in loop order,
' with i outer and j inner.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class PANEL_QuadA
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Quad Panels", "Quads", "Creates quadrangular panels on a surface", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{f833bc29-9335-4915-abd3-56274c940e4f}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.PANEL_Quad
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        pManager.Register_GenericParam("Panels", "Panels", "Panel system.")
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
        ' Reparameterizing to 0..1 means i * step reaches exactly 1 at the last node, so the
        ' panels span the whole surface.
        sourceSurface.SetDomain(0, dom1)
        sourceSurface.SetDomain(1, dom2)
        Dim length_surface_dom_X, length_surface_dom_Y As Double

        ' Designate list of surfaces
        Dim quads As New List(Of NurbsSurface)

        ' Designate points of transposed and scaled quad
        Dim p0 As Point3d
        Dim p1 As Point3d
        Dim p2 As Point3d
        Dim p3 As Point3d

        ' If a count is zero, 1 / 0 gives an infinite Double and the loop bound becomes -1, so no
        ' panels are made. Negative counts also give an empty list.
        length_surface_dom_X = 1 / divX
        length_surface_dom_Y = 1 / divY

        Dim quad As NurbsSurface
        ' Loops run over cells, so the bounds stop one short of the division count. For example, U
        ' = 2 and V = 3 give 6 panels.
        For i As Integer = 0 To divX - 1
            For j As Integer = 0 To divY - 1
                ' Corners go around the cell in parameter order, so each patch has the same
                ' orientation in U/V as its neighbours.
                p0 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                p1 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, j * length_surface_dom_Y)
                p2 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, (j + 1) * length_surface_dom_Y)
                p3 = sourceSurface.PointAt(i * length_surface_dom_X, (j + 1) * length_surface_dom_Y)
                quad = NurbsSurface.CreateFromCorners(p0, p1, p2, p3)
                quads.Add(quad)
            Next
        Next

        ' Output
        DA.SetDataList(0, quads)

    End Sub

End Class
