Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Checks LiveProgram, Station and Community with no server involved. Clone copies only the
''' properties whose flag is set in AvailableProperties. Station picks the object type from the id
''' prefix. A Community keeps its id, name and icon through a BinaryFormatter round trip, with or
''' without an icon.
''' </summary>
Public Class OfflineTests

    <Fact>
    Public Sub CloneCopiesOnlyTheFlaggedProperties()
        Dim program As New LiveProgram(New Id("lv1"), New Id("co1"))
        program.Title = "title"
        ' Setting a property marks it available even when the value is 0.
        program.CasterId = 0
        ' Setting IsMemberOnly marks Kinds as available.
        program.IsMemberOnly = True
        program.IsOnAir = True

        Dim copy = CType(program.Clone(), LiveProgram)
        Assert.Equal(New Id("lv1"), copy.Id)
        Assert.Equal("title", copy.Title)
        ' The expected flags add up to 1 + 8 + 256 + 512 = 777. Station was never set, so the copy
        ' has Nothing there.
        Assert.Equal(LiveProgramProperties.Title Or LiveProgramProperties.CasterId Or LiveProgramProperties.Kinds Or LiveProgramProperties.IsOnAir, copy.AvailableProperties)
        Assert.True(copy.IsMemberOnly)
        Assert.Null(copy.Station)

        ' Face Or Reserved is 2 + 8 = 10, so the copy reports those two kinds and not Totsu.
        program.Kinds = LiveProgramKinds.Face Or LiveProgramKinds.Reserved
        copy = CType(program.Clone(), LiveProgram)
        Assert.True(copy.IsFace AndAlso copy.IsReserved AndAlso Not copy.IsTotsu)
    End Sub

    <Fact>
    Public Sub StationCreatesCommunityOrChannel()
        Dim station As New Station(New Id("co1")) With {.Name = "name", .IconUri = New Uri("http://icon/co1.jpg")}
        ' A co id gives a Community that carries over the name and icon.
        Dim community = Assert.IsType(Of Community)(station.CreateIdObject())
        Assert.Equal("name", community.Name)
        Assert.Equal(station.IconUri, community.IconUri)
        Assert.IsType(Of Channel)(New Station(New Id("ch2")).CreateIdObject())
        ' A ch id gives a Channel and an lv id gives Nothing. A Station with no id throws
        ' InvalidOperationException.
        Assert.Null(New Station(New Id("lv3")).CreateIdObject())
        Assert.Throws(Of InvalidOperationException)(Function() New Station().CreateIdObject())
    End Sub

    <Fact>
    Public Sub CommunityKeepsIdNameAndIconThroughSerialization()
        Dim formatter As New BinaryFormatter()
        ' Nothing is included so that a missing icon is also shown to round-trip.
        For Each icon In {New Uri("http://icon/co1.jpg"), Nothing}
            Using stream As New IO.MemoryStream()
                formatter.Serialize(stream, New Community(New Id("co1")) With {.Name = "name", .IconUri = icon})
                stream.Position = 0
                Dim copy = CType(formatter.Deserialize(stream), Community)
                Assert.Equal(New Id("co1"), copy.Id)
                Assert.Equal("name", copy.Name)
                Assert.Equal(icon, copy.IconUri)
            End Using
        Next
    End Sub
End Class
