Imports Xunit

Public Class ProgramTests

    ''' <summary>
    ''' getSimbriefPlan and getAptAPILatLon turn each part into the degrees, minutes and seconds
    ''' text that parseDesStr reads back.
    ''' </summary>
    <Fact>
    Public Sub DecimalToDMSGivesHemisphereAndParts()
        Dim north As Program.DMS = Program.DecimalToDMS(40.7128, True)
        Assert.Equal("N", north.Direction)
        Assert.Equal(40, north.Degrees)
        Assert.Equal(42, north.Minutes)
        Assert.Equal(46.08, north.Seconds)

        Dim west As Program.DMS = Program.DecimalToDMS(-73.9857, False)
        Assert.Equal("W", west.Direction)
        Assert.Equal(73, west.Degrees)
        Assert.Equal(59, west.Minutes)
        Assert.Equal(8.52, west.Seconds)

        Assert.Equal("S", Program.DecimalToDMS(-33.9, True).Direction)
        Assert.Equal("E", Program.DecimalToDMS(151.2, False).Direction)
        Assert.Equal("N", Program.DecimalToDMS(0, True).Direction)
        Assert.Equal("E", Program.DecimalToDMS(0, False).Direction)

        ' Seconds that round up to 60 carry into the minutes, and 60 minutes into the degrees.
        Dim carried As Program.DMS = Program.DecimalToDMS(40.999999999, True)
        Assert.Equal(41, carried.Degrees)
        Assert.Equal(0, carried.Minutes)
        Assert.Equal(0.0, carried.Seconds)
    End Sub

End Class
