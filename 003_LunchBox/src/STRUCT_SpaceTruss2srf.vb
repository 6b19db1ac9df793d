' Builds a two-layer space truss between two surfaces. It lays a rectangular grid on surface A and
' a grid through the cell centres sampled on surface B, with four lines per cell from A's corners
' to the matching B centre. Both surfaces have their domains reset to 0..1, so the same (u, v)
' fractions address corresponding places on each regardless of their own parametrisation.
' SolveInstance then walks one shared lattice and writes the first-layer lines, second-layer
' lines, web lines and nodes in registration order.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Rhino.Geometry


Public Class STRUCT_SpaceTruss2srf
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Space Truss Structure 2", "SpaceTruss 2", "Creates a space truss structure using two driver surfaces", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{146eeff7-41e4-4218-826a-138b2664911b}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.STRUCT_SpaceTruss2
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        ' Indices 0 and 1 are the two surfaces, and the division counts follow at indices 2 and 3.
        pManager.AddSurfaceParameter("Surface A", "Srf-A", "The first surface for the space truss.", GH_ParamAccess.item)
        pManager.AddSurfaceParameter("Surface B", "Srf-B", "The second surface for the space truss.", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Primary Lines", "LinesA", "Centerlines of the primary structure.")
        pManager.Register_GenericParam("Primary Lines", "LinesB", "Centerlines of the primary structure.")
        pManager.Register_GenericParam("Web Lines", "Web", "Centerlines of the web structure.")
        pManager.Register_GenericParam("Structure Nodes", "Nodes", "Connection nodes of the structure.")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        'Define Variables
        Dim sUdiv As Integer = 0
        Dim sVdiv As Integer = 0

        'Collect Variables
        Dim xSrfA As Surface = Nothing
        Dim xSrfB As Surface = Nothing
        DA.GetData(0, xSrfA)
        DA.GetData(1, xSrfB)
        DA.GetData(2, sUdiv)
        DA.GetData(3, sVdiv)

        'Define Domain
        Dim Xsize, Ysize As Double
        xSrfA.GetSurfaceSize(Xsize, Ysize)
        Dim divU As New Interval(0, 1.0)
        Dim divV As New Interval(0, 1.0)
        xSrfA.SetDomain(0, divU)
        xSrfA.SetDomain(1, divV)

        Dim divU01 As New Interval(0, 1.0)
        Dim divV01 As New Interval(0, 1.0)
        ' B needs the same 0..1 domain as A; otherwise the centre fractions computed below would
        ' not land in B's parameter range.
        xSrfB.SetDomain(0, divU01)
        xSrfB.SetDomain(1, divV01)

        'Define Outputs
        Dim xLinesA As New List(Of Line)
        Dim xLinesB As New List(Of Line)
        Dim xLinesW As New List(Of Line)

        Dim xNodes As New List(Of Point3d)

        'Construct Items
        If sUdiv = 0 OrElse sVdiv = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "U and V divisions must not be zero.")
            Return
        End If
        Dim stepU As Double = 1 / sUdiv
        Dim stepV As Double = 1 / sVdiv

        'Generate Panel Grid
        For i As Integer = 0 To sUdiv
            For j As Integer = 0 To sVdiv
                Dim XnodeA As Point3d = xSrfA.PointAt(i * stepU, j * stepV)
                xNodes.Add(XnodeA)

                If i < sUdiv Then
                    Dim XnodeU As Point3d = xSrfA.PointAt((i + 1) * stepU, j * stepV)
                    Dim Xline01 As New Line(XnodeA, XnodeU)
                    xLinesA.Add(Xline01)
                End If

                If j < sVdiv Then
                    Dim XnodeV As Point3d = xSrfA.PointAt(i * stepU, (j + 1) * stepV)
                    Dim Xline02 As New Line(XnodeA, XnodeV)
                    xLinesA.Add(Xline02)
                End If

                ' For a cell example, i = 0 and j = 0 with steps of 0.25 put the B node at (0.125,
                ' 0.125).
                If i < sUdiv And j < sVdiv Then

                    Dim XnodeWebU As Point3d = xSrfB.PointAt(i * stepU + 0.5 * stepU, j * stepV + 0.5 * stepV)

                    ' Centre-to-centre links on B go only to cells that exist. For U = 4, i runs
                    ' only up to 2, giving 3 U links per row.
                    If i < sUdiv - 1 Then
                        Dim XnodeWebU2 As Point3d = xSrfB.PointAt((i + 1) * stepU + 0.5 * stepU, j * stepV + 0.5 * stepV)
                        Dim LineWebU As New Line(XnodeWebU, XnodeWebU2)
                        xLinesB.Add(LineWebU)
                    End If

                    If j < sVdiv - 1 Then
                        Dim XnodeWebV2 As Point3d = xSrfB.PointAt(i * stepU + 0.5 * stepU, (j + 1) * stepV + 0.5 * stepV)
                        Dim LineWebV As New Line(XnodeWebU, XnodeWebV2)
                        xLinesB.Add(LineWebV)
                    End If

                    ' The corners are re-sampled on A in order around the cell, and each becomes
                    ' one web line to the B centre.
                    Dim XnodeMA As Point3d = xSrfA.PointAt(i * stepU, j * stepV)
                    Dim XnodeMB As Point3d = xSrfA.PointAt((i + 1) * stepU, j * stepV)
                    Dim XnodeMC As Point3d = xSrfA.PointAt((i + 1) * stepU, (j + 1) * stepV)
                    Dim XnodeMD As Point3d = xSrfA.PointAt(i * stepU, (j + 1) * stepV)

                    Dim XlineA As New Line(XnodeMA, XnodeWebU)
                    Dim XlineB As New Line(XnodeMB, XnodeWebU)
                    Dim XlineC As New Line(XnodeMC, XnodeWebU)
                    Dim XlineD As New Line(XnodeMD, XnodeWebU)

                    xLinesW.Add(XlineA)
                    xLinesW.Add(XlineB)
                    xLinesW.Add(XlineC)
                    xLinesW.Add(XlineD)

                    ' The B centres join the same node list after the A points. For 4 x 4
                    ' divisions that gives 25 + 16 = 41 nodes, 40 A lines, 24 B lines and 64 web
                    ' lines.
                    xNodes.Add(XnodeWebU)

                End If
            Next
        Next

        'Set Output
        DA.SetDataList(0, xLinesA)
        DA.SetDataList(1, xLinesB)
        DA.SetDataList(2, xLinesW)
        DA.SetDataList(3, xNodes)
    End Sub

End Class
