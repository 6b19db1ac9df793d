Imports GhRun
Imports Rhino.Geometry
Imports Xunit

Public Class AttractorWaveTests

    <Fact>
    Public Sub AttractorWave_ScalesSineOfDistanceToDomain()
        Dim s As New Session()
        Dim c = s.Place("Attractor Wave")
        s.Feed(c, "Attractors", New Point3d(0, 0, 0))
        s.Feed(c, "Targets", New Point3d(1, 0, 0), New Point3d(2, 0, 0), New Point3d(3, 0, 0))
        s.Solve()

        Dim d1 = 10 * Math.Sin(0.5), d2 = 10 * Math.Sin(1.0), d3 = 10 * Math.Sin(1.5)
        Dim mid = -1 + (d2 - d1) / (d3 - d1) * 2

        Dim values = Session.Values(Of Double)(c, "Values")
        Assert.Equal(3, values.Count)
        Assert.Equal(-1.0, values(0), 9)
        Assert.Equal(mid, values(1), 9)
        Assert.Equal(1.0, values(2), 9)

        Dim distances = Session.Values(Of Double)(c, "Distances")
        Assert.Equal(d1, distances(0), 9)
        Assert.Equal(d3, distances(2), 9)

        ' Each vector points from its target towards the attractor, scaled by its value.
        Dim vectors = Session.Values(Of Vector3d)(c, "Vectors")
        Assert.Equal(1.0, vectors(0).X, 9)
        Assert.Equal(-mid, vectors(1).X, 9)
        Assert.Equal(-1.0, vectors(2).X, 9)
        Assert.Empty(Session.Messages(c))

        ' One target: the lowest and highest value coincide, and it maps to the domain's start, not NaN.
        c = JobTests.Run("Attractor Wave", "Attractors", New Point3d(0, 0, 0), "Targets", New Point3d(1, 0, 0))
        Assert.Equal(-1.0, Session.Values(Of Double)(c, "Values").Single(), 9)
        Assert.Equal(1.0, Session.Values(Of Vector3d)(c, "Vectors").Single().X, 9)
    End Sub

End Class
