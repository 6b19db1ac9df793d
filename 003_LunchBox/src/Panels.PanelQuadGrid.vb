' Computes, for every cell of an evenly divided U/V grid on a surface, its four corner points plus
' the surface point and normal at the cell's parametric centre. No panels are built. Six parallel
' lists are filled in the same loop order, with i outer and j inner, so index k in each list
' refers to the same cell.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class PANEL_QuadGrid
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Quad Grid", "QGrid", "Creates a quad corner point grid on a surface.", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{bbfd3f3f-7c53-4842-b980-ecfd6de033e1}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.PANEL_QuadGrid
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        pManager.Register_GenericParam("Corner Point 1", "C1", "The first corner point")
        pManager.Register_GenericParam("Corner Point 2", "C2", "The second corner point")
        pManager.Register_GenericParam("Corner Point 3", "C3", "The third corner point")
        pManager.Register_GenericParam("Corner Point 4", "C4", "The fourth corner point")
        pManager.Register_GenericParam("Mid Point", "MPt", "The midpoint of the quad.")
        pManager.Register_GenericParam("Normals", "N", "Normal vector at midpoint.")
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
        sourceSurface.SetDomain(0, dom1)
        ' Setting both domains to 0..1 makes the fractional parameters below valid for any input
        ' surface.
        sourceSurface.SetDomain(1, dom2)
        Dim length_surface_dom_X, length_surface_dom_Y As Double

        ' Designate points of transposed and scaled quad
        Dim pts1 As New List(Of Point3d)
        Dim pts2 As New List(Of Point3d)
        Dim pts3 As New List(Of Point3d)
        Dim pts4 As New List(Of Point3d)
        Dim midPt As New List(Of Point3d)
        Dim normal As New List(Of Vector3d)

        ' No zero guard here: a zero count gives an infinite step and a loop upper bound of -1, so
        ' every output is empty. Negative counts behave the same way.
        length_surface_dom_X = 1 / divX
        length_surface_dom_Y = 1 / divY

        ' The loops run over cells, with bounds excluding the last node. For example, U = V = 10
        ' gives 100 entries per list.
        For i As Integer = 0 To divX - 1
            For j As Integer = 0 To divY - 1

                ' Corners are ordered (i,j), (i+1,j), (i+1,j+1), (i,j+1), matching the corner
                ' order in Quad Panels.
                Dim p1 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                Dim p2 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, j * length_surface_dom_Y)
                Dim p3 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, (j + 1) * length_surface_dom_Y)
                Dim p4 = sourceSurface.PointAt(i * length_surface_dom_X, (j + 1) * length_surface_dom_Y)
                ' The centre is the point halfway through the cell in parameter space, evaluated
                ' on the source surface rather than on a flat patch. For cell (0,0) with step 0.1
                ' it is PointAt(0.05, 0.05).
                Dim center As Point3d = sourceSurface.PointAt(i * length_surface_dom_X + 0.5 * length_surface_dom_X, j * length_surface_dom_Y + 0.5 * length_surface_dom_Y)
                ' The normal is also taken from the source surface at that same parameter, so on
                ' curved surfaces it follows the true surface and not the chord through the
                ' corners.
                Dim normalV As Vector3d = sourceSurface.NormalAt(i * length_surface_dom_X + 0.5 * length_surface_dom_X, j * length_surface_dom_Y + 0.5 * length_surface_dom_Y)

                ' Every list is appended in the same iteration to keep the outputs index-aligned.
                pts1.Add(p1)
                pts2.Add(p2)
                pts3.Add(p3)
                pts4.Add(p4)
                midPt.Add(center)
                normal.Add(normalV)
            Next
        Next

        ' Output
        DA.SetDataList(0, pts1)
        DA.SetDataList(1, pts2)
        DA.SetDataList(2, pts3)
        DA.SetDataList(3, pts4)
        DA.SetDataList(4, midPt)
        DA.SetDataList(5, normal)

    End Sub

End Class
