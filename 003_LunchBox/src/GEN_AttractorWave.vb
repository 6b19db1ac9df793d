Imports Grasshopper.Kernel
Imports Rhino.Geometry

''' <summary>
''' For each target, averages a sine of its distance to every attractor, and the offsets toward
''' every attractor. The averages are then remapped into the domain.
''' </summary>
Public Class GEN_AttractorWave
  Inherits GH_Component
  Sub New()
    MyBase.New("Attractor Wave", "AttWave", _
               "Generates a wave attractor effect using lists of attractors " + _
               "and targets.", _
               "LunchBox", _
               "Generate")
  End Sub
  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{ceb676b3-969f-4a6a-a332-8fc4a5586f44}")
    End Get
  End Property
  Protected Overrides ReadOnly Property Internal_Icon_24x24() _
    As System.Drawing.Bitmap
    Get
      Return My.Resources.GEN_Attractor
    End Get
  End Property
  Protected Overrides Sub RegisterInputParams(ByVal pManager _
                                              As GH_Component.GH_InputParamManager)
    Dim DefaultDomain As New Interval(-1.0, 1.0)
    pManager.AddPointParameter("Attractor Points", _
                               "Attractors", _
                               "A list of one or more attractor points.", _
                               GH_ParamAccess.list)
    pManager.AddPointParameter("Target Points", _
                               "Targets", _
                               "A list of one or more targets.", _
                               GH_ParamAccess.list)
    pManager.AddIntervalParameter("Attractor Domain", _
                                  "Domain", _
                                  "A domain for the attractor values", _
                                  GH_ParamAccess.item, _
                                  DefaultDomain)
    pManager.AddNumberParameter("Frequency", _
                                "Freq", _
                                "Attractor frequency", _
                                GH_ParamAccess.item, _
                                0.5)
  End Sub
  Protected Overrides Sub RegisterOutputParams(ByVal pManager _
                                              As GH_Component.GH_OutputParamManager)
    pManager.Register_GenericParam("Values", _
                                   "Values", _
                                   "Attractor values scaled to the domain.")
    pManager.Register_GenericParam("Vectors", _
                                   "Vectors", _
                                   "Attractor vectors scaled to the domain.")
    pManager.Register_GenericParam("Distances", _
                                   "Distances", _
                                   "A list of distances.  If there is more than one " + _
                                   "attractor, this will be an average.")
  End Sub
  Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel. _
                                        IGH_DataAccess)
    Dim AttList As New List(Of Point3d)
    Dim TargetList As New List(Of Point3d)
    Dim AttDomain As New Interval
    Dim AttFreq As Double = 0.0
    DA.GetDataList(0, AttList)
    DA.GetDataList(1, TargetList)
    DA.GetData(2, AttDomain)
    DA.GetData(3, AttFreq)
    'Create an array to store the i values of the for loop
    Dim DistanceArr As Double() = New Double(TargetList.Count - 1) {}
    Dim AttValues As New List(Of Double)
    Dim AttVectors As New List(Of Vector3d)
    Dim AVecList As New List(Of Vector3d)

    Dim Min As Double = AttDomain.Min
    Dim Max As Double = AttDomain.Max
    Dim Diff As Double = Max - Min

    For i = 0 To TargetList.Count - 1
      'Set initial variables
      Dim target As Point3d = TargetList(i)
      Dim fullDist As Double = 0.0
      Dim avgVec As New Vector3d(0, 0, 0)

      For j = 0 To AttList.Count - 1
        'Log the direct distance between the point and the attractor pt
        Dim dist As Double = AttList(j).DistanceTo(target)
        'Calculate the attractor value
        Dim attDist = 10 * Math.Sin(dist * AttFreq)
        'Add the attractor value to the full distance
        fullDist += attDist 'If one value = 10 and the other -10, full dist= 0

        Dim x As Double = AttList(j).X - target.X 'Finds the difference between X values
        Dim y As Double = AttList(j).Y - target.Y 'Same for x but with the ys
        Dim z As Double = AttList(j).Z - target.Z 'repeat
        ' v points from the target toward the attractor.
        Dim v As New Vector3d(x, y, z)

        avgVec += v 'Combine vectors for average
      Next

      ' With no attractors Count is zero, so both averages come out as NaN.
      Dim dv As Vector3d = avgVec / AttList.Count
      AttVectors.Add(dv)

      Dim avgDist As Double = fullDist / AttList.Count
      DistanceArr(i) = avgDist
    Next


    ' The sorted copy is only used to find the min and max, so DistanceArr stays in target order
    ' for the outputs.
    Dim sortedArr As Double() = New Double(TargetList.Count - 1) {}
    'Copy the values of distanceArr into sortedArr
    Array.Copy(DistanceArr, sortedArr, TargetList.Count)
    'Sort sortedArr using built in Array.Sort method
    Array.Sort(sortedArr)
    ' Needs at least one target, or index 0 does not exist.
    Dim minDist As Double = sortedArr(0)
    Dim maxDist As Double = sortedArr(TargetList.Count - 1)
    Dim distDiff As Double = maxDist - minDist

    'Loops through distanceArr, remapping each value from the DistanceArr
    'Domain to the AttDomain
    For k = 0 To TargetList.Count - 1

      ' Linear remap from [minDist, maxDist] to the domain. For example, min -5, max 5 and domain
      ' -1 to 1 map 0 to -1 + (5 / 10) * 2 = 0.
      Dim scaledAttValue As Double = Min + If(distDiff = 0, 0.0, (DistanceArr(k) - minDist) / distDiff * Diff)
      'Determines the direction for AttVectors
      Dim scaledVector As Vector3d = AttVectors(k)
      'Made AvgVec a unit vector
      scaledVector.Unitize()
      'Transforms the attVectorScaled from its distanceDomain to attDomain
      Dim attVectorScaled As Vector3d = (scaledVector * scaledAttValue)
      AttValues.Add(scaledAttValue)
      AVecList.Add(attVectorScaled)
    Next


    DA.SetDataList(0, AttValues)
    DA.SetDataList(1, AVecList)
    ' These are the averaged sine values before remapping, not geometric distances.
    DA.SetDataList(2, DistanceArr)
  End Sub

End Class
