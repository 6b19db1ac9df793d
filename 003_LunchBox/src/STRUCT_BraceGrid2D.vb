' Builds a braced grid on a surface. The surface's parameter space is split into equal U by V
' cells, and a node is sampled at every grid corner. Neighbouring corners are joined by primary
' lines, and each cell's four corners are tied to a point at the cell's parametric centre by brace
' lines. SolveInstance reads the inputs by their registered index and resets the surface domain to
' 0..1 so each grid index becomes a fraction. It then fills three lists, which go out in the order
' they were registered.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Rhino.Geometry


Public Class STRUCT_BraceGrid2D
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Braced Grid 2-D Structure", "GridBraced2D", "Creates a 2-Direction braced grid structure on a surface.", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' Grasshopper identifies the component by this GUID in saved definitions, so the value
            ' has to stay fixed.
            Return New Guid("{5b7d8c5f-6be2-478f-9602-91ef21f0ef07}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.STRUCT_BraceGrid2D
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        ' SolveInstance reads the inputs by this registration order: 0 is the surface, 1 the U
        ' count and 2 the V count, with both counts defaulting to 10.
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Primary Lines", "LinesA", "Centerlines of the Primary structure.")
        pManager.Register_GenericParam("Brace Lines", "LinesB", "Centerlines of the Brace structure.")
        pManager.Register_GenericParam("Structure Nodes", "Nodes", "Connection nodes of the structure.")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        'Define Variables
        Dim sUdiv As Integer = 0
        Dim sVdiv As Integer = 0

        'Collect Variables
        Dim xSrf As Surface = Nothing
        DA.GetData(0, xSrf)
        DA.GetData(1, sUdiv)
        DA.GetData(2, sVdiv)

        'Define Domain
        Dim Xsize, Ysize As Double
        xSrf.GetSurfaceSize(Xsize, Ysize)
        Dim divU As New Interval(0, 1.0)
        Dim divV As New Interval(0, 1.0)
        ' With both directions set to 0..1, i * stepU runs from 0 at i = 0 to exactly 1 at i =
        ' sUdiv, whatever the surface's own parameter range was.
        xSrf.SetDomain(0, divU)
        xSrf.SetDomain(1, divV)

        'Define Outputs
        Dim xLinesA As New List(Of Line)
        Dim xLinesB As New List(Of Line)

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
                ' Get UV Point and Generate Node on Surface
                Dim XnodeD As Point3d = xSrf.PointAt(i * stepU, j * stepV)
                xNodes.Add(XnodeD)

                ' Get U+1 Point and Generate Primary Line 01
                If i < sUdiv Then
                    Dim XnodeA As Point3d = xSrf.PointAt((i + 1) * stepU, j * stepV)
                    Dim Xline01 As New Line(XnodeD, XnodeA)
                    xLinesA.Add(Xline01)
                End If

                ' Get V+1 Point and Generate Primary Line 02
                If j < sVdiv Then
                    Dim XnodeB As Point3d = xSrf.PointAt(i * stepU, (j + 1) * stepV)
                    Dim Xline02 As New Line(XnodeD, XnodeB)
                    xLinesA.Add(Xline02)
                End If

                'Construct Brace Lines
                If i < sUdiv And j < sVdiv Then
                    Dim XnodeLTop As Point3d = xSrf.PointAt((i) * stepU, (j) * stepV)
                    Dim XnodeRTop As Point3d = xSrf.PointAt((i + 1) * stepU, (j) * stepV)
                    Dim XnodeRBot As Point3d = xSrf.PointAt((i + 1) * stepU, (j + 1) * stepV)
                    Dim XnodeLBot As Point3d = xSrf.PointAt((i) * stepU, (j + 1) * stepV)
                    ' The centre sits half a step into the cell in both directions. For example, i
                    ' = 2 and j = 3 with steps of 0.1 give (0.25, 0.35).
                    Dim XnodeDivide As Point3d = xSrf.PointAt((i * stepU) + (0.5 * stepU), (j * stepV) + (0.5 * stepV))

                    xNodes.Add(XnodeDivide)

                    Dim XLineDivideA As New Line(XnodeLTop, XnodeDivide)
                    Dim XLineDivideB As New Line(XnodeRTop, XnodeDivide)
                    Dim XLineDivideC As New Line(XnodeRBot, XnodeDivide)
                    Dim XLineDivideD As New Line(XnodeLBot, XnodeDivide)

                    xLinesB.Add(XLineDivideA)
                    xLinesB.Add(XLineDivideB)
                    xLinesB.Add(XLineDivideC)
                    xLinesB.Add(XLineDivideD)
                End If
            Next
        Next

        'Set Output
        DA.SetDataList(0, xLinesA)
        DA.SetDataList(1, xLinesB)
        DA.SetDataList(2, xNodes)
    End Sub

End Class
