' Samples a torus-like parametric surface on a regular grid of U and V parameters and fits a NURBS
' surface through the samples. RegisterInputParams sets the defaults for divisions, shape
' parameters, scale and both domains. SolveInstance reads them in that same index order, evaluates
' each grid point, and outputs the surface fitted through the point list.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Public Class MATH_Torus
    Inherits GH_Component

    'Initialize
    Public Sub New()
        MyBase.New("Torus Surface", "Torus", "Create a parametric torus surface.", "LunchBox", "Math")
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("{b93b4e57-422b-43e2-b152-7ca71525f5af}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.MATH_Torus
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        ' U defaults to one full turn around the central axis; V defaults to -π..π, which sweeps
        ' the tube once when T is 1.
        Dim I1 = New Interval(0, 2 * Math.PI)
        Dim I2 = New Interval(-Math.PI, Math.PI)

        pManager.AddIntegerParameter("U Divisions", "U", "Divisions in the surface U direction.", GH_ParamAccess.item, 90)
        pManager.AddIntegerParameter("V Divisions", "V", "Divisions in the surface V direction.", GH_ParamAccess.item, 96)
        pManager.AddNumberParameter("C Parameter", "C", "C parameter for the form.", GH_ParamAccess.item, 4)
        pManager.AddNumberParameter("R Parameter", "R", "R parameter for the form.", GH_ParamAccess.item, 2)
        pManager.AddNumberParameter("T Parameter", "T", "T parameter for the form", GH_ParamAccess.item, 1)
        pManager.AddNumberParameter("Scale", "S", "Scale parameter for the form", GH_ParamAccess.item, 5)
        pManager.AddIntervalParameter("Domain 1", "D1", "Domain in the U direction", GH_ParamAccess.item, I1)
        pManager.AddIntervalParameter("Domain 2", "D2", "Domain in the V direction", GH_ParamAccess.item, I2)

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Surface", "Srf", "The math surface.")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim uDivs As Integer = 0, vDivs As Integer = 0
        Dim c, r, t, s As Double : c = 0 : r = 0 : t = 0 : s = 0
        Dim D1, D2 As New Interval

        DA.GetData(0, uDivs)
        DA.GetData(1, vDivs)
        DA.GetData(2, c)
        DA.GetData(3, r)
        DA.GetData(4, t)
        DA.GetData(5, s)
        DA.GetData(6, D1)
        DA.GetData(7, D2)

        Dim Pts As New List(Of Point3d)

        ' Guards the (divs - 1) divisor below, since 1 division would divide by zero.
        If uDivs < 2 OrElse vDivs < 2 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "U and V divisions must be at least 2.")
            Return
        End If

        Dim u0 As Double = D1.Min, u1 As Double = D1.Max, v0 As Double = D2.Min, v1 As Double = D2.Max
        ' Min and Max are used, so a reversed domain still steps upward. With defaults, uStep =
        ' 2π/89 ≈ 0.0706, giving 90 samples over 0..2π.
        Dim uStep As Double = Math.Abs(u1 - u0) / (uDivs - 1), vStep As Double = Math.Abs(v1 - v0) / (vDivs - 1)

        Dim rowCount As Double = 0.0, colCount As Double = 0.0

        Dim u, v As Double
        v = v0 : u = u0

        ' The half-step margin keeps the final sample at the domain end despite rounding drift
        ' from repeated addition.
        Do While u <= u1 + uStep / 2
            v = v0 : colCount = 0
            Do While v <= v1 + vStep / 2

                ' C sets the distance from the axis to the tube centre, R the tube radius, and T
                ' multiplies the tube angle. With defaults at u = 0, v = 0 this gives (4 + 2) * 5
                ' = 30, the point (30, 0, 0).
                Dim x As Double = (c + r * Math.Cos(t * v)) * (Math.Cos(u))
                Dim y As Double = (c + r * Math.Cos(t * v)) * (Math.Sin(u))
                Dim z As Double = r * Math.Sin(t * v)
                Dim pt As New Point3d(x * s, y * s, z * s)

                Pts.Add(pt)
                v += vStep : colCount += 1
            Loop
            u += uStep : rowCount += 1.0

        Loop

        ' Points were added U-major, so rowCount is the U sample count and colCount, reset each
        ' row, is the V count per row; the fit is degree 2 both ways.
        Dim srf As NurbsSurface = NurbsSurface.CreateFromPoints(Pts, CInt(rowCount), CInt(colCount), 2, 2)
        DA.SetData(0, srf)

    End Sub

End Class
