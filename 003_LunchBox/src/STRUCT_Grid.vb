' Lays a plain rectangular grid over a surface. After resetting both parameter directions to 0..1,
' it samples every lattice point of a U by V division as a node and joins each point to its +U and
' +V neighbour. The result goes out as one list of lines and one list of nodes, in registration
' order.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Rhino.Geometry


Public Class STRUCT_Grid
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Grid Structure", "Grid", "Creates a simple grid structure on a surface.", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' Grasshopper identifies the component by this GUID in saved definitions, so the value
            ' has to stay fixed.
            Return New Guid("{5eb96a5f-25c4-4e53-8d8f-d31479da272e}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.STRUCT_Grid
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        ' SolveInstance reads index 0 as the surface and 1 and 2 as the division counts, both
        ' defaulting to 10.
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Structure Lines", "Lines", "Centerlines of the structure.")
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
        xSrf.SetDomain(0, divU)
        xSrf.SetDomain(1, divV)

        'Define Outputs
        Dim xLines As New List(Of Line)
        Dim xNodes As New List(Of Point3d)

        'Construct Items
        If sUdiv = 0 OrElse sVdiv = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "U and V divisions must not be zero.")
            Return
        End If
        ' For U = 4, stepU is 0.25 and the loop below samples u = 0, 0.25, 0.5, 0.75 and 1.
        Dim stepU As Double = 1 / sUdiv
        Dim stepV As Double = 1 / sVdiv

        'Generate Panel Grid
        For i As Integer = 0 To sUdiv
            For j As Integer = 0 To sVdiv
                Dim XnodeD As Point3d = xSrf.PointAt(i * stepU, j * stepV)
                xNodes.Add(XnodeD)

                ' The boundary guards stop the +U and +V links at the last column and row. This
                ' way each edge is created once and no point outside 0..1 is sampled.
                If i < sUdiv Then
                    Dim XnodeA As Point3d = xSrf.PointAt((i + 1) * stepU, j * stepV)
                    Dim Xline01 As New Line(XnodeD, XnodeA)
                    xLines.Add(Xline01)
                End If

                If j < sVdiv Then
                    Dim XnodeB As Point3d = xSrf.PointAt(i * stepU, (j + 1) * stepV)
                    Dim Xline02 As New Line(XnodeD, XnodeB)
                    xLines.Add(Xline02)
                End If
            Next
        Next

        'Set Output
        DA.SetDataList(0, xLines)
        DA.SetDataList(1, xNodes)
    End Sub

End Class
