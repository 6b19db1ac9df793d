' Returns the corner points, centre point and normal for each diamond in a checkerboard over a
' surface's U/V node grid, without building panel geometry. Each node with an even index sum gives
' four corners: the neighbouring nodes to its left, below, right and above. A bilinear patch
' through these corners supplies the centre and normal. All six outputs are parallel lists filled
' in the same loop order, so index k in each one refers to the same diamond.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class PANEL_DiamondGrid
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Diamond Grid", "DGrid", "Creates a diamond corner point grid on a surface.", "LunchBox", "Panels")
    End Sub

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{7cf46619-66b8-4313-a493-edd54e7133b9}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.PANEL_DiamondGrid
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
        ' Reparameterizing to 0..1 lets fractions like i / divX be used directly as PointAt
        ' parameters.
        sourceSurface.SetDomain(0, dom1)
        sourceSurface.SetDomain(1, dom2)
        Dim length_surface_dom_X, length_surface_dom_Y As Double

        ' Designate points of transposed and scaled quad
        Dim pts1 As New List(Of Point3d)
        Dim pts2 As New List(Of Point3d)
        Dim pts3 As New List(Of Point3d)
        Dim pts4 As New List(Of Point3d)
        Dim midPt As New List(Of Point3d)
        Dim normal As New List(Of Vector3d)

        ' A zero count would make the step below infinite. Negative counts pass the check but
        ' produce empty outputs, because the loops never run.
        If divX = 0 OrElse divY = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "U and V divisions must not be zero.")
            Return
        End If
        length_surface_dom_X = 1 / divX
        length_surface_dom_Y = 1 / divY

        Dim p1, p2, p3, p4, pC As Point3d
        ' Node indices run inclusively from 0 to divX and from 0 to divY, so boundary nodes are
        ' visited.
        For i As Integer = 0 To divX
            For j As Integer = 0 To divY
                ' Even index sum picks alternate nodes, so the diamonds tile like a checkerboard.
                If ((i + j) Mod 2 = 0) Then
                    ' A neighbour beyond the grid is replaced by the node itself. Unlike the
                    ' Diamond Panels component, boundary nodes are still emitted here, with that
                    ' corner sitting on the centre node.
                    If i > 0 Then
                        p1 = sourceSurface.PointAt((i - 1) * length_surface_dom_X, j * length_surface_dom_Y)
                    Else
                        p1 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                    End If

                    If j > 0 Then
                        p2 = sourceSurface.PointAt(i * length_surface_dom_X, (j - 1) * length_surface_dom_Y)
                    Else
                        p2 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                    End If

                    If i < divX Then
                        p3 = sourceSurface.PointAt((i + 1) * length_surface_dom_X, j * length_surface_dom_Y)
                    Else
                        p3 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                    End If

                    ' Equivalent to j < divY; on the top row p4 collapses to the node.
                    If j <= divY - 1 Then
                        p4 = sourceSurface.PointAt(i * length_surface_dom_X, (j + 1) * length_surface_dom_Y)
                    Else
                        p4 = sourceSurface.PointAt(i * length_surface_dom_X, j * length_surface_dom_Y)
                    End If

                    ' The patch is built from the four corners rather than taken from the source
                    ' surface, so the midpoint and normal are those of the flat-interpolated
                    ' diamond.
                    Dim s As NurbsSurface = NurbsSurface.CreateFromCorners(p1, p2, p3, p4)
                    ' Forcing the patch domain to 0..1 makes (0.5, 0.5) its parametric centre,
                    ' whatever domain CreateFromCorners assigns.
                    s.SetDomain(0, dom1)
                    s.SetDomain(1, dom2)
                    ' For an inner node at (1,1) with step 0.5, the corners are (0,0.5), (0.5,0),
                    ' (1,0.5), (0.5,1), and this is the patch point midway between them.
                    pC = s.PointAt(0.5, 0.5)
                    Dim norm = s.NormalAt(0.5, 0.5)

                    ' All six lists are appended together so their indices stay aligned.
                    pts1.Add(p1)
                    pts2.Add(p2)
                    pts3.Add(p3)
                    pts4.Add(p4)
                    midPt.Add(pC)
                    normal.Add(norm)
                End If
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
