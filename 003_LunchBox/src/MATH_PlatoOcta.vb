' Builds an octahedron, optionally truncated, whose vertices lie on a sphere of the given radius
' around the origin of the input plane, and returns it as one joined Brep. SolveInstance first
' takes the face centres of a unit box built on that plane and projects them onto the sphere to
' get the six vertices. It then joins eight triangles between them. Halving the truncation input
' gives d, which chooses the output: the plain octahedron, a fourteen-face solid made of hexagons
' and squares, or one made of triangles and squares from the edge midpoints. Every face loop picks
' its points by hard-coded indices, so it depends on the edge order that GetWireframe returns for
' the joined octahedron.
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Grasshopper
Imports Grasshopper.Kernel.Types

''' <summary>
''' Grasshopper component; all the geometry is rebuilt on each call of SolveInstance, and no state
''' is kept between calls.
''' </summary>
Public Class MATH_PlatoOcta
    Inherits GH_Component

    ''' <summary>
    ''' Arguments are display name, nickname, description, then the ribbon tab and panel the
    ''' component appears under.
    ''' </summary>
    Public Sub New()
        MyBase.New("Platonic Octahedron", "PlatoOcta",
            "Create a parametric octrahedron with a truncation parameter.",
            "LunchBox", "Math")
    End Sub

    ''' <summary>
    ''' Places the component in the secondary group of its panel.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property
    ''' <summary>
    ''' Grasshopper uses this fixed id to find the component in saved definitions, so changing it
    ''' stops existing files from resolving the component.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{9a4d18a1-87f0-428d-8c01-da8530f5fb7a}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
        Get

            Return My.Resources.MATH_PlatoOcta
        End Get
    End Property

    ''' <summary>
    ''' Inputs are read by index in SolveInstance (0 plane, 1 radius, 2 truncation), so their order
    ''' here must stay in step with those GetData calls.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        Dim pt As New Point3d(0.0, 0.0, 0.0)
        Dim vec As New Vector3d(0.0, 0.0, 1.0)
        ' Default plane is at the world origin with a +Z normal.
        pManager.AddPlaneParameter("Plane", "Pln", "Orientation plane.", GH_ParamAccess.item, New Plane(pt, vec))
        pManager.AddNumberParameter("Radius", "Rad", "Spherical radius.", GH_ParamAccess.item, 10.0)
        ' Only t = 0, 0 < t < 1 and t >= 1 give distinct shapes, because SolveInstance works with
        ' d = t / 2 and every d of 0.5 or more takes the midpoint branch.
        pManager.AddNumberParameter("Truncation", "Trunc", "The truncation parameter (a value between 0 and 1).", GH_ParamAccess.item, 0.0)

    End Sub

    ''' <summary>
    ''' One generic output at index 0, filled with a Brep by whichever branch of SolveInstance runs.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        pManager.Register_GenericParam("Platonic Solid", "Plato", "The platonic solid")
    End Sub

    ''' <summary>
    ''' Builds the octahedron first, then truncates it when d &gt; 0. A negative truncation matches
    ''' none of the branches, so no output is set.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

        Dim P As Plane = New Plane
        Dim r As Double = 0.0
        Dim t As Double = 0.0
        ' GetData return values are not checked, so a missing input leaves the local's initial
        ' value in place.
        DA.GetData(0, P)
        DA.GetData(1, r)
        DA.GetData(2, t)
        ' Truncation fraction measured along each edge, e.g. t = 0.4 gives d = 0.2, so cuts fall
        ' at 20% and 80% of every edge.
        Dim d As Double = t / 2
        ' Unit box centred on the plane origin; its size does not matter because every derived
        ' point is projected onto the sphere.
        Dim ivl As New Interval(-0.5, 0.5)
        Dim s As New Sphere(P.Origin, r)
        ' The box is oriented by the plane, so the solid follows the plane's axes.
        Dim box As New Box(P, ivl, ivl, ivl)
        Dim brep As Brep = box.ToBrep
        Dim u As New Interval(0, 1)
        Dim v As New Interval(0, 1)
        ' Box corners; the face loops below assume corners 0–3 form one face and 4–7 the opposite
        ' face.
        Dim pts As Point3d() = box.GetCorners
        Dim faces As New List(Of Surface)
        Dim srfPts As New List(Of Point3d)


        ' Four side faces, each spanning two consecutive corners of the first set and the matching
        ' corners of the second.
        faces.Add(NurbsSurface.CreateFromCorners(pts(0), pts(1), pts(5), pts(4)))
        faces.Add(NurbsSurface.CreateFromCorners(pts(1), pts(2), pts(6), pts(5)))
        faces.Add(NurbsSurface.CreateFromCorners(pts(2), pts(3), pts(7), pts(6)))
        faces.Add(NurbsSurface.CreateFromCorners(pts(3), pts(0), pts(4), pts(7)))
        ' The last two faces are the two opposite caps, so srfPts(4) and srfPts(5) become the
        ' octahedron's two poles and srfPts(0..3) its equator.
        faces.Add(NurbsSurface.CreateFromCorners(pts(0), pts(1), pts(2), pts(3)))
        faces.Add(NurbsSurface.CreateFromCorners(pts(4), pts(5), pts(6), pts(7)))

        ' Resetting both domains to [0,1] makes PointAt(0.5, 0.5) the centre of each face,
        ' whatever domain CreateFromCorners produced.
        For Each srf As Surface In faces
            srf.SetDomain(0, u)
            srf.SetDomain(1, v)
            ' Projecting the face centre onto the sphere gives a vertex at distance r along a box
            ' axis, e.g. centre (0.5,0,0) with r = 10 becomes (10,0,0).
            srfPts.Add(s.ClosestPoint(srf.PointAt(0.5, 0.5)))
        Next

        ' Each triangle is a four-corner surface whose last corner repeats the first, so it is
        ' degenerate there. srf1–srf4 join neighbouring equator points to pole srfPts(5), and
        ' srf5–srf8 join them to srfPts(4).
        Dim srf1 As NurbsSurface = NurbsSurface.CreateFromCorners(srfPts(0), srfPts(1), srfPts(5), srfPts(0))
        Dim srf2 As NurbsSurface = NurbsSurface.CreateFromCorners(srfPts(1), srfPts(2), srfPts(5), srfPts(1))
        Dim srf3 As NurbsSurface = NurbsSurface.CreateFromCorners(srfPts(2), srfPts(3), srfPts(5), srfPts(2))
        Dim srf4 As NurbsSurface = NurbsSurface.CreateFromCorners(srfPts(3), srfPts(0), srfPts(5), srfPts(3))
        Dim srf5 As NurbsSurface = NurbsSurface.CreateFromCorners(srfPts(0), srfPts(1), srfPts(4), srfPts(0))
        Dim srf6 As NurbsSurface = NurbsSurface.CreateFromCorners(srfPts(1), srfPts(2), srfPts(4), srfPts(1))
        Dim srf7 As NurbsSurface = NurbsSurface.CreateFromCorners(srfPts(2), srfPts(3), srfPts(4), srfPts(2))
        Dim srf8 As NurbsSurface = NurbsSurface.CreateFromCorners(srfPts(3), srfPts(0), srfPts(4), srfPts(3))

        ' Join merges each triangle into brp within a 0.001 tolerance, so brp ends up holding all
        ' eight faces. The Boolean result of each call is not checked.
        Dim brp As Brep = srf1.ToBrep
        brp.Join(srf2.ToBrep, 0.001, False)
        brp.Join(srf3.ToBrep, 0.001, False)
        brp.Join(srf4.ToBrep, 0.001, False)
        brp.Join(srf5.ToBrep, 0.001, False)
        brp.Join(srf6.ToBrep, 0.001, False)
        brp.Join(srf7.ToBrep, 0.001, False)
        brp.Join(srf8.ToBrep, 0.001, False)

        ' d = 0 means no truncation: the joined octahedron is returned as is.
        If d = 0 Then
            DA.SetData(0, brp)

        ElseIf d > 0 And d < 0.5 Then

            ' Edges of the joined octahedron; the index patterns below assume they come in the
            ' order this joined Brep produces.
            Dim crvs() As Curve = brp.GetWireframe(-1)
            Dim tCrvs As New List(Of Point3d)
            Dim cv As Curve
            For Each cv In crvs
                Dim pt1 As Point3d = cv.PointAtStart
                Dim pt2 As Point3d = cv.PointAtEnd
                Dim ln As New Line(pt1, pt2)
                Dim tlen As Double = cv.GetLength * d
                ' Cut points at fractions d and 1 - d of the straight edge, e.g. d = 0.2 on an
                ' edge of length 10 gives points 2 and 8 from the start.
                Dim tpt As Point3d = ln.PointAt(d)
                Dim tpt2 As Point3d = ln.PointAt(1.0 - d)
                ' Each edge k adds two points: index 2k near its start and 2k+1 near its end. The
                ' loops below address them by these indices.
                tCrvs.Add(s.ClosestPoint(tpt))
                tCrvs.Add(s.ClosestPoint(tpt2))
            Next

            ' First of eight hexagon loops, each a triangular face with its corners cut off. Every
            ' loop repeats its first point at the end so the curve closes.
            Dim ptList As New List(Of Point3d)
            ptList.Add(tCrvs(0))
            ptList.Add(tCrvs(1))
            ptList.Add(tCrvs(2))
            ptList.Add(tCrvs(3))
            ptList.Add(tCrvs(4))
            ptList.Add(tCrvs(5))
            ptList.Add(tCrvs(0))
            ' Degree 1 makes the interpolated curve a polyline through the points, so each loop
            ' becomes a flat-sided polygon.
            Dim crv As Curve = Curve.CreateInterpolatedCurve(ptList, 1)
            ' Only the first Brep returned for each loop is used below.
            Dim sqr As Brep() = Brep.CreatePlanarBreps(crv)

            Dim ptList1 As New List(Of Point3d)
            ptList1.Add(tCrvs(6))
            ptList1.Add(tCrvs(7))
            ptList1.Add(tCrvs(8))
            ptList1.Add(tCrvs(9))
            ptList1.Add(tCrvs(3))
            ptList1.Add(tCrvs(2))
            ptList1.Add(tCrvs(6))
            Dim crv1 As Curve = Curve.CreateInterpolatedCurve(ptList1, 1)
            Dim sqr1 As Brep() = Brep.CreatePlanarBreps(crv1)

            Dim ptList4 As New List(Of Point3d)
            ptList4.Add(tCrvs(10))
            ptList4.Add(tCrvs(11))
            ptList4.Add(tCrvs(12))
            ptList4.Add(tCrvs(13))
            ptList4.Add(tCrvs(9))
            ptList4.Add(tCrvs(8))
            ptList4.Add(tCrvs(10))
            Dim crv4 As Curve = Curve.CreateInterpolatedCurve(ptList4, 1)
            Dim sqr4 As Brep() = Brep.CreatePlanarBreps(crv4)

            Dim ptList5 As New List(Of Point3d)
            ptList5.Add(tCrvs(14))
            ptList5.Add(tCrvs(15))
            ptList5.Add(tCrvs(5))
            ptList5.Add(tCrvs(4))
            ptList5.Add(tCrvs(13))
            ptList5.Add(tCrvs(12))
            ptList5.Add(tCrvs(14))
            Dim crv5 As Curve = Curve.CreateInterpolatedCurve(ptList5, 1)
            Dim sqr5 As Brep() = Brep.CreatePlanarBreps(crv5)

            Dim ptList8 As New List(Of Point3d)
            ptList8.Add(tCrvs(18))
            ptList8.Add(tCrvs(17))
            ptList8.Add(tCrvs(16))
            ptList8.Add(tCrvs(1))
            ptList8.Add(tCrvs(0))
            ptList8.Add(tCrvs(19))
            ptList8.Add(tCrvs(18))
            Dim crv8 As Curve = Curve.CreateInterpolatedCurve(ptList8, 1)
            Dim sqr8 As Brep() = Brep.CreatePlanarBreps(crv8)

            Dim ptList10 As New List(Of Point3d)
            ptList10.Add(tCrvs(17))
            ptList10.Add(tCrvs(21))
            ptList10.Add(tCrvs(20))
            ptList10.Add(tCrvs(7))
            ptList10.Add(tCrvs(6))
            ptList10.Add(tCrvs(16))
            ptList10.Add(tCrvs(17))
            Dim crv10 As Curve = Curve.CreateInterpolatedCurve(ptList10, 1)
            Dim sqr10 As Brep() = Brep.CreatePlanarBreps(crv10)

            Dim ptList11 As New List(Of Point3d)
            ptList11.Add(tCrvs(21))
            ptList11.Add(tCrvs(23))
            ptList11.Add(tCrvs(22))
            ptList11.Add(tCrvs(11))
            ptList11.Add(tCrvs(10))
            ptList11.Add(tCrvs(20))
            ptList11.Add(tCrvs(21))
            Dim crv11 As Curve = Curve.CreateInterpolatedCurve(ptList11, 1)
            Dim sqr11 As Brep() = Brep.CreatePlanarBreps(crv11)

            Dim ptList12 As New List(Of Point3d)
            ptList12.Add(tCrvs(23))
            ptList12.Add(tCrvs(18))
            ptList12.Add(tCrvs(19))
            ptList12.Add(tCrvs(15))
            ptList12.Add(tCrvs(14))
            ptList12.Add(tCrvs(22))
            ptList12.Add(tCrvs(23))
            Dim crv12 As Curve = Curve.CreateInterpolatedCurve(ptList12, 1)
            Dim sqr12 As Brep() = Brep.CreatePlanarBreps(crv12)


            ' Square loops, one around each cut-off octahedron vertex. Each is built from the four
            ' cut points nearest that vertex, one on each edge meeting there.
            Dim ptList15 As New List(Of Point3d)
            ptList15.Add(tCrvs(1))
            ptList15.Add(tCrvs(16))
            ptList15.Add(tCrvs(6))
            ptList15.Add(tCrvs(2))
            ptList15.Add(tCrvs(1))
            Dim crv15 As Curve = Curve.CreateInterpolatedCurve(ptList15, 1)
            Dim sqr15 As Brep() = Brep.CreatePlanarBreps(crv15)

            Dim ptList16 As New List(Of Point3d)
            ptList16.Add(tCrvs(7))
            ptList16.Add(tCrvs(20))
            ptList16.Add(tCrvs(10))
            ptList16.Add(tCrvs(8))
            ptList16.Add(tCrvs(7))
            Dim crv16 As Curve = Curve.CreateInterpolatedCurve(ptList16, 1)
            Dim sqr16 As Brep() = Brep.CreatePlanarBreps(crv16)

            Dim ptList17 As New List(Of Point3d)
            ptList17.Add(tCrvs(11))
            ptList17.Add(tCrvs(22))
            ptList17.Add(tCrvs(14))
            ptList17.Add(tCrvs(12))
            ptList17.Add(tCrvs(11))
            Dim crv17 As Curve = Curve.CreateInterpolatedCurve(ptList17, 1)
            Dim sqr17 As Brep() = Brep.CreatePlanarBreps(crv17)

            Dim ptList18 As New List(Of Point3d)
            ptList18.Add(tCrvs(15))
            ptList18.Add(tCrvs(19))
            ptList18.Add(tCrvs(0))
            ptList18.Add(tCrvs(5))
            ptList18.Add(tCrvs(15))
            Dim crv18 As Curve = Curve.CreateInterpolatedCurve(ptList18, 1)
            Dim sqr18 As Brep() = Brep.CreatePlanarBreps(crv18)

            Dim ptList19 As New List(Of Point3d)
            ptList19.Add(tCrvs(4))
            ptList19.Add(tCrvs(3))
            ptList19.Add(tCrvs(9))
            ptList19.Add(tCrvs(13))
            ptList19.Add(tCrvs(4))
            Dim crv19 As Curve = Curve.CreateInterpolatedCurve(ptList19, 1)
            Dim sqr19 As Brep() = Brep.CreatePlanarBreps(crv19)

            Dim ptList20 As New List(Of Point3d)
            ptList20.Add(tCrvs(17))
            ptList20.Add(tCrvs(18))
            ptList20.Add(tCrvs(23))
            ptList20.Add(tCrvs(21))
            ptList20.Add(tCrvs(17))
            Dim crv20 As Curve = Curve.CreateInterpolatedCurve(ptList20, 1)
            Dim sqr20 As Brep() = Brep.CreatePlanarBreps(crv20)

            ' Joins the eight hexagons and six squares into one Brep, using the same 0.001
            ' tolerance as the octahedron.
            Dim ij As Brep = sqr(0)
            ij.Join(sqr15(0), 0.001, False)
            ij.Join(sqr1(0), 0.001, False)
            ij.Join(sqr16(0), 0.001, False)
            ij.Join(sqr4(0), 0.001, False)
            ij.Join(sqr17(0), 0.001, False)
            ij.Join(sqr5(0), 0.001, False)
            ij.Join(sqr18(0), 0.001, False)
            ij.Join(sqr8(0), 0.001, False)
            ij.Join(sqr10(0), 0.001, False)
            ij.Join(sqr11(0), 0.001, False)
            ij.Join(sqr12(0), 0.001, False)
            ij.Join(sqr19(0), 0.001, False)
            ij.Join(sqr20(0), 0.001, False)
            ' The truncated solid replaces the octahedron as the output.
            DA.SetData(0, ij)

        ElseIf d >= 0.5 Then
            Dim crvs() As Curve = brp.GetWireframe(-1)
            Dim tCrvs As New List(Of Point3d)
            Dim cv As Curve
            For Each cv In crvs
                Dim pt1 As Point3d = cv.PointAtStart
                Dim pt2 As Point3d = cv.PointAtEnd
                Dim ln As New Line(pt1, pt2)
                Dim tlen As Double = cv.GetLength * d
                ' One point per edge, so tCrvs holds one entry per wireframe edge, index k for
                ' edge k. The unused tlen does not affect the result.
                Dim tpt As Point3d = ln.PointAt(0.5)
                tCrvs.Add(s.ClosestPoint(tpt))
            Next

            ' Eight triangle loops, one per octahedron face, each joining the midpoints of that
            ' face's three edges.
            Dim ptList2 As New List(Of Point3d)
            ptList2.Add(tCrvs(0))
            ptList2.Add(tCrvs(1))
            ptList2.Add(tCrvs(2))
            ptList2.Add(tCrvs(0))
            Dim crv2 As Curve = Curve.CreateInterpolatedCurve(ptList2, 1)
            Dim sqr2 As Brep() = Brep.CreatePlanarBreps(crv2)

            Dim ptList3 As New List(Of Point3d)
            ptList3.Add(tCrvs(3))
            ptList3.Add(tCrvs(4))
            ptList3.Add(tCrvs(1))
            ptList3.Add(tCrvs(3))
            Dim crv3 As Curve = Curve.CreateInterpolatedCurve(ptList3, 1)
            Dim sqr3 As Brep() = Brep.CreatePlanarBreps(crv3)

            Dim ptList4 As New List(Of Point3d)
            ptList4.Add(tCrvs(5))
            ptList4.Add(tCrvs(6))
            ptList4.Add(tCrvs(4))
            ptList4.Add(tCrvs(5))
            Dim crv4 As Curve = Curve.CreateInterpolatedCurve(ptList4, 1)
            Dim sqr4 As Brep() = Brep.CreatePlanarBreps(crv4)

            Dim ptList5 As New List(Of Point3d)
            ptList5.Add(tCrvs(7))
            ptList5.Add(tCrvs(2))
            ptList5.Add(tCrvs(6))
            ptList5.Add(tCrvs(7))
            Dim crv5 As Curve = Curve.CreateInterpolatedCurve(ptList5, 1)
            Dim sqr5 As Brep() = Brep.CreatePlanarBreps(crv5)

            Dim ptList6 As New List(Of Point3d)
            ptList6.Add(tCrvs(9))
            ptList6.Add(tCrvs(8))
            ptList6.Add(tCrvs(0))
            ptList6.Add(tCrvs(9))
            Dim crv6 As Curve = Curve.CreateInterpolatedCurve(ptList6, 1)
            Dim sqr6 As Brep() = Brep.CreatePlanarBreps(crv6)

            Dim ptList7 As New List(Of Point3d)
            ptList7.Add(tCrvs(8))
            ptList7.Add(tCrvs(10))
            ptList7.Add(tCrvs(3))
            ptList7.Add(tCrvs(8))
            Dim crv7 As Curve = Curve.CreateInterpolatedCurve(ptList7, 1)
            Dim sqr7 As Brep() = Brep.CreatePlanarBreps(crv7)

            Dim ptList8 As New List(Of Point3d)
            ptList8.Add(tCrvs(10))
            ptList8.Add(tCrvs(11))
            ptList8.Add(tCrvs(5))
            ptList8.Add(tCrvs(10))
            Dim crv8 As Curve = Curve.CreateInterpolatedCurve(ptList8, 1)
            Dim sqr8 As Brep() = Brep.CreatePlanarBreps(crv8)

            Dim ptList9 As New List(Of Point3d)
            ptList9.Add(tCrvs(11))
            ptList9.Add(tCrvs(9))
            ptList9.Add(tCrvs(7))
            ptList9.Add(tCrvs(11))
            Dim crv9 As Curve = Curve.CreateInterpolatedCurve(ptList9, 1)
            Dim sqr9 As Brep() = Brep.CreatePlanarBreps(crv9)

            ' Six square loops, one per octahedron vertex, each joining the midpoints of the four
            ' edges that meet there.
            Dim ptList10 As New List(Of Point3d)
            ptList10.Add(tCrvs(0))
            ptList10.Add(tCrvs(8))
            ptList10.Add(tCrvs(3))
            ptList10.Add(tCrvs(1))
            ptList10.Add(tCrvs(0))
            Dim crv10 As Curve = Curve.CreateInterpolatedCurve(ptList10, 1)
            Dim sqr10 As Brep() = Brep.CreatePlanarBreps(crv10)

            Dim ptList11 As New List(Of Point3d)
            ptList11.Add(tCrvs(3))
            ptList11.Add(tCrvs(10))
            ptList11.Add(tCrvs(5))
            ptList11.Add(tCrvs(4))
            ptList11.Add(tCrvs(3))
            Dim crv11 As Curve = Curve.CreateInterpolatedCurve(ptList11, 1)
            Dim sqr11 As Brep() = Brep.CreatePlanarBreps(crv11)

            Dim ptList12 As New List(Of Point3d)
            ptList12.Add(tCrvs(5))
            ptList12.Add(tCrvs(11))
            ptList12.Add(tCrvs(7))
            ptList12.Add(tCrvs(6))
            ptList12.Add(tCrvs(5))
            Dim crv12 As Curve = Curve.CreateInterpolatedCurve(ptList12, 1)
            Dim sqr12 As Brep() = Brep.CreatePlanarBreps(crv12)

            Dim ptList13 As New List(Of Point3d)
            ptList13.Add(tCrvs(7))
            ptList13.Add(tCrvs(9))
            ptList13.Add(tCrvs(0))
            ptList13.Add(tCrvs(2))
            ptList13.Add(tCrvs(7))
            Dim crv13 As Curve = Curve.CreateInterpolatedCurve(ptList13, 1)
            Dim sqr13 As Brep() = Brep.CreatePlanarBreps(crv13)

            Dim ptList14 As New List(Of Point3d)
            ptList14.Add(tCrvs(2))
            ptList14.Add(tCrvs(1))
            ptList14.Add(tCrvs(4))
            ptList14.Add(tCrvs(6))
            ptList14.Add(tCrvs(2))
            Dim crv14 As Curve = Curve.CreateInterpolatedCurve(ptList14, 1)
            Dim sqr14 As Brep() = Brep.CreatePlanarBreps(crv14)

            Dim ptList15 As New List(Of Point3d)
            ptList15.Add(tCrvs(9))
            ptList15.Add(tCrvs(11))
            ptList15.Add(tCrvs(10))
            ptList15.Add(tCrvs(8))
            ptList15.Add(tCrvs(9))
            Dim crv15 As Curve = Curve.CreateInterpolatedCurve(ptList15, 1)
            Dim sqr15 As Brep() = Brep.CreatePlanarBreps(crv15)

            ' Joins the eight triangles and six squares in the same way as the hexagon branch.
            Dim ij As Brep = sqr2(0)
            ij.Join(sqr10(0), 0.001, False)
            ij.Join(sqr3(0), 0.001, False)
            ij.Join(sqr11(0), 0.001, False)
            ij.Join(sqr4(0), 0.001, False)
            ij.Join(sqr12(0), 0.001, False)
            ij.Join(sqr5(0), 0.001, False)
            ij.Join(sqr13(0), 0.001, False)
            ij.Join(sqr6(0), 0.001, False)
            ij.Join(sqr7(0), 0.001, False)
            ij.Join(sqr8(0), 0.001, False)
            ij.Join(sqr9(0), 0.001, False)
            ij.Join(sqr14(0), 0.001, False)
            ij.Join(sqr15(0), 0.001, False)
            ' Output for every d >= 0.5.
            DA.SetData(0, ij)

        End If

    End Sub

End Class
