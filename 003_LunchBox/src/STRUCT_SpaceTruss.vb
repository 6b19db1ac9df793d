' Builds a two-layer space truss from one surface. The first layer is a rectangular grid on the
' surface itself. The second layer is a grid through the cell centres, sampled on a copy of the
' surface offset by the Truss Depth. Each cell's four corners are tied to its offset centre.
' SolveInstance resets the domain to 0..1, makes the offset once, and then walks the lattice,
' filling three line lists and one node list.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Rhino.Geometry


Public Class STRUCT_SpaceTruss
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Space Truss Structure 1", "SpaceTruss 1", "Creates a space truss structure on a surface.", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{fe7df5b4-a8c8-4003-a614-d62e20f80776}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.STRUCT_SpaceTruss
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
        ' This is input index 3, the distance handed to Surface.Offset below.
        pManager.AddNumberParameter("Truss Depth", "D", "The depth of the truss.", GH_ParamAccess.item, 5)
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
        Dim sDepth As Double = 0.0

        'Collect Variables
        Dim xSrf As Surface = Nothing
        DA.GetData(0, xSrf)
        DA.GetData(1, sUdiv)
        DA.GetData(2, sVdiv)
        DA.GetData(3, sDepth)

        'Define Domain
        Dim Xsize, Ysize As Double
        xSrf.GetSurfaceSize(Xsize, Ysize)
        Dim divU As New Interval(0, 1.0)
        Dim divV As New Interval(0, 1.0)
        xSrf.SetDomain(0, divU)
        xSrf.SetDomain(1, divV)

        'Define Outputs
        Dim xLinesA As New List(Of Line)
        Dim xLinesB As New List(Of Line)
        Dim xLinesW As New List(Of Line)

        Dim xNodes As New List(Of Point3d)

        'Offset Surface
        Dim xSrfOfst As Surface = xSrf.Offset(sDepth, 0.001)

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
                Dim XnodeA As Point3d = xSrf.PointAt(i * stepU, j * stepV)
                xNodes.Add(XnodeA)

                If i < sUdiv Then
                    Dim XnodeU As Point3d = xSrf.PointAt((i + 1) * stepU, j * stepV)
                    Dim Xline01 As New Line(XnodeA, XnodeU)
                    xLinesA.Add(Xline01)
                End If

                If j < sVdiv Then
                    Dim XnodeV As Point3d = xSrf.PointAt(i * stepU, (j + 1) * stepV)
                    Dim Xline02 As New Line(XnodeA, XnodeV)
                    xLinesA.Add(Xline02)
                End If

                ' Each cell, meaning both indices are below the counts, gets one second-layer node
                ' half a step in from its (i, j) corner. The node is sampled on the offset surface
                ' at the same fractions used on the base.
                If i < sUdiv And j < sVdiv Then

                    Dim XnodeWebU As Point3d = xSrfOfst.PointAt(i * stepU + 0.5 * stepU, j * stepV + 0.5 * stepV)

                    ' This links to the centre of the next cell in U only when that cell exists,
                    ' that is when i + 1 < sUdiv. With 10 x 10 divisions, this case and the V case
                    ' give 9 x 10 + 10 x 9 = 180 second-layer lines.
                    If i < sUdiv - 1 Then
                        Dim XnodeWebU2 As Point3d = xSrfOfst.PointAt((i + 1) * stepU + 0.5 * stepU, j * stepV + 0.5 * stepV)
                        Dim LineWebU As New Line(XnodeWebU, XnodeWebU2)
                        xLinesW.Add(LineWebU)
                    End If

                    If j < sVdiv - 1 Then
                        Dim XnodeWebV2 As Point3d = xSrfOfst.PointAt(i * stepU + 0.5 * stepU, (j + 1) * stepV + 0.5 * stepV)
                        Dim LineWebV As New Line(XnodeWebU, XnodeWebV2)
                        xLinesW.Add(LineWebV)
                    End If

                    ' The cell's four corners, taken in order around it, are each joined to the
                    ' offset centre. That makes four lines per cell, or 400 for 10 x 10.
                    Dim XnodeMA As Point3d = xSrf.PointAt(i * stepU, j * stepV)
                    Dim XnodeMB As Point3d = xSrf.PointAt((i + 1) * stepU, j * stepV)
                    Dim XnodeMC As Point3d = xSrf.PointAt((i + 1) * stepU, (j + 1) * stepV)
                    Dim XnodeMD As Point3d = xSrf.PointAt(i * stepU, (j + 1) * stepV)

                    Dim XlineA As New Line(XnodeMA, XnodeWebU)
                    Dim XlineB As New Line(XnodeMB, XnodeWebU)
                    Dim XlineC As New Line(XnodeMC, XnodeWebU)
                    Dim XlineD As New Line(XnodeMD, XnodeWebU)

                    xLinesB.Add(XlineA)
                    xLinesB.Add(XlineB)
                    xLinesB.Add(XlineC)
                    xLinesB.Add(XlineD)

                    ' The nodes total (U+1)(V+1) base points plus U x V centres, which is 221 for
                    ' 10 x 10.
                    xNodes.Add(XnodeWebU)

                End If
            Next
        Next

        'Set Output
        DA.SetDataList(0, xLinesA)
        DA.SetDataList(1, xLinesW)
        DA.SetDataList(2, xLinesB)
        DA.SetDataList(3, xNodes)
    End Sub

End Class
