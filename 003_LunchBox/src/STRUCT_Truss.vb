' Builds the centerlines of a flat truss spanning two curves as a Grasshopper component. Both
' curves are reparameterized to 0..1 and sampled at N+1 equal parameter steps, which need not be
' equal lengths along each curve. SolveInstance reads and checks the inputs, then walks the
' stations once, adding nodes, verticals, chord segments and web braces to four lists. It then
' writes those lists to the outputs in the order they were registered.
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class STRUCT_Truss
    Inherits GH_Component

    Public Sub New()
        MyBase.New("2D Truss", "Truss", "Creates a 2-D Truss using a set of edge curves.", "LunchBox", "Structure")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{521f5358-c59b-4a64-be84-3a88e5aef29d}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24 As Bitmap
        Get
            Return My.Resources.STRUCT_Truss
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
        pManager.AddCurveParameter("Curve A", "CrvA", "Curve defining the top of the truss.", GH_ParamAccess.item)
        pManager.AddCurveParameter("Curve B", "CrvB", "Curve defining the bottom of the truss.", GH_ParamAccess.item)
        pManager.AddIntegerParameter("Divisions", "N", "Number of divisions", GH_ParamAccess.item, 10)
        ' Only the values 0, 1 and 2 are handled below; any other toggle value yields an empty
        ' brace output while chords, verticals and nodes are still produced.
        pManager.AddIntegerParameter("Truss Toggle", "T", "Toggle between truss web configurations. 0 = Two direction Web, 1 = Single Direction Web, 2 = Reversed Single Direction Web", GH_ParamAccess.item, 0)
    End Sub
    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
        pManager.Register_GenericParam("Primary Lines", "LinesA", "Centerlines of the Primary structure.")
        pManager.Register_GenericParam("Brace Lines", "LinesB", "Centerlines of the Brace structure.")
        pManager.Register_GenericParam("Vertical Lines", "LinesC", "Centerlines of the Vertical structure.")
        pManager.Register_GenericParam("Structure Nodes", "Nodes", "Connection nodes of the structure.")
    End Sub
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        '----------------------------------------------------------------
        'INPUT
        '----------------------------------------------------------------
        Dim cCrvA As Curve = Nothing
        Dim cCrvB As Curve = Nothing
        Dim iNum As Integer = 0
        Dim iToggle As Integer = 0
        DA.GetData(0, cCrvA)
        DA.GetData(1, cCrvB)
        DA.GetData(2, iNum)
        DA.GetData(3, iToggle)
        ' Keeps div finite and positive; with N = 1 the loop still yields two verticals, two chord
        ' segments and one brace.
        If iNum < 1 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Number of divisions must be at least 1.")
            Return
        End If

        '----------------------------------------------------------------
        'PROCESS
        '----------------------------------------------------------------
        'Output
        Dim lPrimary As New List(Of Rhino.Geometry.Line)
        Dim lBrace As New List(Of Rhino.Geometry.Line)
        Dim lVertical As New List(Of Rhino.Geometry.Line)
        Dim lNodes As New List(Of Rhino.Geometry.Point3d)

        Dim l As Rhino.Geometry.Line

        ' For N = 4, div = 0.25, so stations fall at parameters 0, 0.25, 0.5, 0.75 and 1.
        Dim div As Double = 1 / iNum ' Division Interval for the Primary Structure

        Dim dom As New Rhino.Geometry.Interval(0, 1)
        ' Giving both curves the same 0..1 domain lets one parameter div * i pick corresponding
        ' stations on each, whatever their original domains.
        cCrvA.Domain = dom
        cCrvB.Domain = dom

        Dim ptA, ptB As Rhino.Geometry.Point3d
        Dim i As Integer

        'Loop Through in order to both divide and 
        For i = 0 To iNum
            'Points
            ptA = cCrvA.PointAt(div * i)
            ptB = cCrvB.PointAt(div * i)

            ' Nodes alternate A then B per station, so index 2i is on curve A and 2i+1 on curve B;
            ' N = 4 gives 10 nodes and 5 verticals.
            lNodes.Add(ptA)
            lNodes.Add(ptB)

            'Vertical
            l = New Rhino.Geometry.Line(ptA, ptB)
            lVertical.Add(l)

            ' The final station i = N has no next station, so segments that use i + 1 are only
            ' built for i < N.
            If i < iNum Then
                'VERT / PRIMARY LINES - Divides curves into lines
                'Primary - A
                ptA = cCrvA.PointAt(div * i)
                ' Chord segments are added A then B for each bay, so lPrimary holds 2N lines with
                ' curve A segments at even indices.
                ptB = cCrvA.PointAt(div * (i + 1))
                l = New Rhino.Geometry.Line(ptA, ptB)
                lPrimary.Add(l)

                'Primary - B
                ptA = cCrvB.PointAt(div * i)
                ptB = cCrvB.PointAt(div * (i + 1))
                l = New Rhino.Geometry.Line(ptA, ptB)
                lPrimary.Add(l)

                'BRACE LINES / Connects the Vertices to form the Brace lines
                If iToggle = 0 Then
                    ' Even bays brace A(i) to B(i+1) and odd bays A(i+1) to B(i), so neighbouring
                    ' braces share a node and form a zigzag: A0-B1, A2-B1, A2-B3.
                    If i Mod 2 = 0 Then
                        ptA = cCrvA.PointAt(div * i)
                        ptB = cCrvB.PointAt(div * (i + 1))
                        l = New Rhino.Geometry.Line(ptA, ptB)
                        lBrace.Add(l)
                    Else
                        ptA = cCrvA.PointAt(div * (i + 1))
                        ptB = cCrvB.PointAt(div * (i))
                        l = New Rhino.Geometry.Line(ptA, ptB)
                        lBrace.Add(l)
                    End If
                ElseIf iToggle = 1 Then
                    ' Every bay runs from A(i) to B(i+1), so all braces lean the same way.
                    ptA = cCrvA.PointAt(div * i)
                    ptB = cCrvB.PointAt(div * (i + 1))
                    l = New Rhino.Geometry.Line(ptA, ptB)
                    lBrace.Add(l)
                ElseIf iToggle = 2 Then
                    ' The mirror of mode 1: every bay runs from A(i+1) to B(i).
                    ptA = cCrvA.PointAt(div * (i + 1))
                    ptB = cCrvB.PointAt(div * (i))
                    l = New Rhino.Geometry.Line(ptA, ptB)
                    lBrace.Add(l)
                End If
            End If
        Next

        '----------------------------------------------------------------
        'OUTPUT
        '----------------------------------------------------------------
        DA.SetDataList(0, lPrimary)
        ' Output indices match RegisterOutputParams, so reordering either place mislabels the
        ' results.
        DA.SetDataList(1, lBrace)
        DA.SetDataList(2, lVertical)
        DA.SetDataList(3, lNodes)
    End Sub
End Class
