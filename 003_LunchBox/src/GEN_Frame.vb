' Makes a frame from a panel Brep. A copy of the panel is scaled uniformly about its area
' centroid, and a loft is made between the outline of the original panel and the outline of the
' scaled copy. Outputs are the lofted frame and the scaled inner panel.
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections

Public Class GEN_Frame
  Inherits GH_Component
  Sub New()
    MyBase.New("Panel Frame", "Frame", _
               "Creates an offset frame using a panel.", _
               "LunchBox", _
               "Generate")
  End Sub

  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{ac6fecd0-7d12-49dc-a8c0-052b274f00f8}")
    End Get
  End Property
  Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.GEN_Frame
    End Get
  End Property

  Protected Overrides Sub RegisterInputParams(pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
    pManager.AddBrepParameter("Panel", "Panel", "The panel to frame.", _
                              GH_ParamAccess.item)
    pManager.AddNumberParameter("Scale Factor", "S", _
                                "A scale factor value between 0 and 1", _
                                GH_ParamAccess.item, _
                                0.5)
  End Sub

  Protected Overrides Sub RegisterOutputParams(pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
    pManager.Register_GenericParam("Panel Frame", "Frame", _
                                   "The panel frame.")
    pManager.Register_GenericParam("Panel", "Panel", _
                                   "The scaled interior panel")
  End Sub

  Protected Overrides Sub SolveInstance(DA As Grasshopper.Kernel.IGH_DataAccess)
    Dim panel As Brep = Nothing
    Dim scaleFactor As Double = Nothing
    DA.GetData(0, panel)
    DA.GetData(1, scaleFactor)

    Dim outerFill, innerFill As Brep
    ' outerFill refers to the input Brep itself. Only innerFill is duplicated, so the scale
    ' transform leaves the input panel unchanged.
    outerFill = panel
    innerFill = panel.Duplicate

    Dim mp As AreaMassProperties = AreaMassProperties.Compute(panel)
    Dim target As Point3d = mp.Centroid
    ' Scaling about the centroid keeps the inner outline centred inside the outer one. For
    ' example, 0.5 halves every distance from the centroid, and 1 makes both outlines coincide.
    Dim Xform As Transform = Transform.Scale(target, scaleFactor)
    innerFill.Transform(Xform)

    Dim outerFillEdges As BrepEdgeList = outerFill.Edges
    Dim innerFillEdges As BrepEdgeList = innerFill.Edges

    Dim outerFillEdgesList As New List(Of NurbsCurve)
    For Each edge As BrepEdge In outerFillEdges
      outerFillEdgesList.Add(edge.ToNurbsCurve)
    Next


    Dim innerFillEdgesList As New List(Of NurbsCurve)
    For Each edge2 As BrepEdge In innerFillEdges
      innerFillEdgesList.Add(edge2.ToNurbsCurve)
    Next


    ' Edges are joined into closed outlines. Only the first joined curve of each panel goes into
    ' the loft, so any further loops are left out.
    Dim C1 As Curve() = Curve.JoinCurves(outerFillEdgesList)
    Dim C2 As Curve() = Curve.JoinCurves(innerFillEdgesList)


    Dim frameList As New List(Of Curve)
    frameList.Add(C1(0))
    frameList.Add(C2(0))

    ' The loft runs from the outer outline to the inner one and is not closed, so the result is
    ' the band between them. The first Brep returned is output.
    Dim frame As Brep() = Brep.CreateFromLoft(frameList, Point3d.Unset, Point3d.Unset, LoftType.Normal, False)

    DA.SetData(0, frame(0))
    DA.SetData(1, innerFill)
  End Sub
End Class
