' Draws a hexagonal network on a surface in one of two modes picked by the Type toggle. In the
' default mode, each lattice point with an even index sum gets a short segment along V, whose
' half-length is the Adjust Shape fraction of a V step. The ends of each segment are joined
' diagonally to the segments in the next U column. In the other mode, lattice points are sorted by
' (i + j) Mod 3 and joined with grid lines and diagonals, so that one class of points is left out.
' Inputs are read by registered index after the surface domain is reset to 0..1.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Rhino.Geometry


Public Class STRUCT_Hexagon
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Hexagonal Structure", "Hex", "Creates a hexagonal structure on a surface.", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{19d2bedb-3306-4466-a0e1-7f8beb3c807b}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.STRUCT_Hexagon
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "Srf", "A surface to panelize", GH_ParamAccess.item)
        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 10)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 10)
        ' This is input index 3, given as a fraction of one V step; only the default mode reads
        ' it.
        pManager.AddNumberParameter("Adjust Shape", "A", "Adjusts shape of hexagon.", GH_ParamAccess.item, 0.3)
        pManager.AddBooleanParameter("Type", "T", "Toggle hexagon grid type.", GH_ParamAccess.item, False)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Structure Lines", "Lines", "Centerlines of the structure.")
        pManager.Register_GenericParam("Structure Nodes", "Nodes", "Connection nodes of the structure.")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        'Define Variables
        Dim sUdiv As Integer = 0
        Dim sVdiv As Integer = 0
        Dim sShape As Double = 0.0
        Dim sType As Boolean = False

        'Collect Variables
        Dim xSrf As Surface = Nothing
        DA.GetData(0, xSrf)
        DA.GetData(1, sUdiv)
        DA.GetData(2, sVdiv)
        DA.GetData(3, sShape)
        DA.GetData(4, sType)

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
        Dim shape As Double = sShape

        'Generate Panel Grid
        For i As Integer = 0 To sUdiv
            For j As Integer = 0 To sVdiv

                If Not sType Then
                    ' Only even index sums get a segment. The neighbours at (i+1, j-1) and (i+1,
                    ' j+1) also have even sums, so the diagonals below always reach an existing
                    ' segment.
                    If (i + j) Mod 2 = 0 Then

                        'Construct Center Column
                        If j = 0 Then
                            Dim Xpt01 As Point3d = xSrf.PointAt(i * stepU, j * stepV)
                            Dim Xpt02 As Point3d = xSrf.PointAt(i * stepU, (j + shape) * stepV)
                            Dim XLine01 As New Line(Xpt01, Xpt02)
                            xNodes.Add(Xpt01)
                            xNodes.Add(Xpt02)
                            xLines.Add(XLine01)
                        ElseIf j = sVdiv Then
                            Dim Xpt01 As Point3d = xSrf.PointAt(i * stepU, (j - shape) * stepV)
                            Dim Xpt02 As Point3d = xSrf.PointAt(i * stepU, j * stepV)
                            Dim XLine01 As New Line(Xpt01, Xpt02)
                            xNodes.Add(Xpt01)
                            xNodes.Add(Xpt02)
                            xLines.Add(XLine01)
                        Else
                            Dim Xpt01 As Point3d = xSrf.PointAt(i * stepU, (j - shape) * stepV)
                            Dim Xpt02 As Point3d = xSrf.PointAt(i * stepU, (j + shape) * stepV)
                            Dim XLine01 As New Line(Xpt01, Xpt02)
                            xNodes.Add(Xpt01)
                            xNodes.Add(Xpt02)
                            xLines.Add(XLine01)
                        End If

                        ' Construct angle lines
                        If i < sUdiv Then
                            'Construct top diaganol line
                            If j > 0 Then
                                Dim Xpt01 As Point3d = xSrf.PointAt(i * stepU, (j - shape) * stepV)
                                Dim Xpt02 As Point3d = xSrf.PointAt((i + 1) * stepU, (j - 1 + shape) * stepV)
                                Dim XLine01 As New Line(Xpt01, Xpt02)
                                xLines.Add(XLine01)
                            End If
                            'Construct bottom diaganol line
                            If j < sVdiv Then
                                Dim Xpt01 As Point3d = xSrf.PointAt(i * stepU, (j + shape) * stepV)
                                Dim Xpt02 As Point3d = xSrf.PointAt((i + 1) * stepU, (j + 1 - shape) * stepV)
                                Dim XLine01 As New Line(Xpt01, Xpt02)
                                xLines.Add(XLine01)
                            End If
                        End If
                    End If
                Else
                    ' In this mode lines run between the lattice points themselves, and sShape
                    ' plays no part.
                    Dim Xpt01 As Point3d = xSrf.PointAt(i * stepU, j * stepV)

                    ' Points with (i + j) Mod 3 = 0 link to their +U and +V neighbours, which both
                    ' have remainder 1.
                    If (i + j) Mod 3 = 0 Then
                        'Construct vertical line
                        If i < sUdiv Then
                            Dim Xpt02 As Point3d = xSrf.PointAt((i + 1) * stepU, j * stepV)
                            Dim XLine01 As New Line(Xpt01, Xpt02)
                            ' Only far endpoints are recorded as nodes. A point therefore enters
                            ' the node list only when some line ends on it, and a remainder-1
                            ' point reached from two sides is listed twice.
                            xNodes.Add(Xpt02)
                            xLines.Add(XLine01)
                        End If
                        If j < sVdiv Then
                            Dim Xpt02 As Point3d = xSrf.PointAt(i * stepU, (j + 1) * stepV)
                            Dim XLine01 As New Line(Xpt01, Xpt02)
                            xNodes.Add(Xpt02)
                            xLines.Add(XLine01)
                        End If
                    End If

                    ' Points with remainder 1 link diagonally to (i+1, j+1), whose remainder is 0.
                    ' Points with remainder 2 are neither the start nor the end of any line. Each
                    ' remainder-0 and remainder-1 point away from the edges thus ends up with
                    ' three lines.
                    If (i + j) Mod 3 = 1 Then
                        If i < sUdiv And j < sVdiv Then
                            'Construct angle lines
                            Dim Xpt02 As Point3d = xSrf.PointAt((i + 1) * stepU, (j + 1) * stepV)
                            Dim XLine01 As New Line(Xpt01, Xpt02)
                            xNodes.Add(Xpt02)
                            xLines.Add(XLine01)
                        End If
                    End If

                End If

            Next
        Next

        'Set Output
        DA.SetDataList(0, xLines)
        DA.SetDataList(1, xNodes)
    End Sub

End Class
