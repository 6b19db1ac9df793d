' Builds a diagrid on a surface. Points of a regular U by V parameter lattice are kept only on one
' colour of a checkerboard, and each kept point is joined diagonally to the kept points in the
' next U column. The Type toggle picks the colour, so flipping it shifts the pattern by one cell.
' SolveInstance reads the inputs by registered index, resets the surface domain to 0..1, and
' writes lines and then nodes.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Rhino.Geometry


Public Class STRUCT_Diagrid
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Diagrid Structure", "Diagrid", "Creates a diagrid structure on a surface.", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{370e8c20-a977-45d1-987d-d26c4a4df0ca}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.STRUCT_Diagrid
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
        ' This is input index 3. In SolveInstance, True selects parity 1 and False selects parity
        ' 0.
        pManager.AddBooleanParameter("Type", "T", "Toggle diagrid type.", GH_ParamAccess.item, True)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Structure Lines", "Lines", "Centerlines of the structure.")
        pManager.Register_GenericParam("Structure Nodes", "Nodes", "Connection nodes of the structure.")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        'Define Variables
        Dim sUdiv As Integer = 0
        Dim sVdiv As Integer = 0
        Dim sType As Boolean = False

        'Collect Variables
        Dim xSrf As Surface = Nothing
        DA.GetData(0, xSrf)
        DA.GetData(1, sUdiv)
        DA.GetData(2, sVdiv)
        DA.GetData(3, sType)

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
        Dim stepU As Double = 1 / sUdiv
        Dim stepV As Double = 1 / sVdiv

        Dim parity As Integer
        ' A grid point (i, j) takes part only when (i + j) Mod 2 equals parity. Both indices are
        ' never negative, so Mod yields only 0 or 1.
        If sType Then parity = 1 Else parity = 0

        'Generate Panel Grid
        For i As Integer = 0 To sUdiv
            For j As Integer = 0 To sVdiv

                'Create nodes for diagrid
                If (i + j) Mod 2 = parity Then
                    Dim xNodeA As Point3d = xSrf.PointAt(i * stepU, j * stepV)
                    xNodes.Add(xNodeA)
                End If

                'Construct diagonal
                If (i + j) Mod 2 = parity And i < sUdiv Then

                    Dim xPrevV As Point3d = xSrf.PointAt(i * stepU, j * stepV)

                    'Construct bottomrange diagonal
                    If j > 0 Then
                        Dim xBtmrange As Point3d = xSrf.PointAt((i + 1) * stepU, (j - 1) * stepV)
                        Dim xBtm As New Line(xPrevV, xBtmrange)
                        xLines.Add(xBtm)
                    End If

                    'Construct toprange diagonal
                    If j < sVdiv Then
                        Dim xToprange As Point3d = xSrf.PointAt((i + 1) * stepU, (j + 1) * stepV)
                        Dim xSide As New Line(xPrevV, xToprange)
                        xLines.Add(xSide)
                    End If

                End If
            Next
        Next

        'Set Output
        DA.SetDataList(0, xLines)
        DA.SetDataList(1, xNodes)
    End Sub

End Class
