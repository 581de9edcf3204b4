Imports System.Runtime.Serialization.Formatters.Binary

Public Class OfflineTests

    <Fact>
    Public Sub IdParsesAndFormats()
        Dim live As New Id("lv124567")
        Assert.Equal("lv", live.Prefix)
        Assert.Equal(124567, live.Number)
        Assert.Equal("lv124567", live.ToString())
        Assert.Null(New Id("66200").Prefix)
        Assert.Equal("sm9", New Id("sm009").ToString())
        Assert.Equal("co1", New Id(New Uri("http://com.nicovideo.jp/community/co1")).ToString())
    End Sub

    <Theory>
    <InlineData("SM9")>
    <InlineData("abc1")>
    <InlineData("sm")>
    <InlineData("lv2147483648")>
    Public Sub IdRejectsMalformedText(ByVal text As String)
        Assert.Throws(Of ArgumentException)(Function() New Id(text))
    End Sub

    <Fact>
    Public Sub IdComparesPrefixAndNumber()
        Assert.Equal(New Id(66200), New Id("66200"))
        Assert.Equal(New Id("lv1").GetHashCode(), New Id("lv", 1).GetHashCode())
        Assert.NotEqual(New Id("lv1"), New Id("co1"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Id("lv", -1))
    End Sub

    <Fact>
    Public Sub CloneCopiesOnlyTheFlaggedProperties()
        Dim program As New LiveProgram(New Id("lv1"), New Id("co1"))
        program.Title = "title"
        program.CasterId = 0
        program.IsMemberOnly = True
        program.IsOnAir = True

        Dim copy = CType(program.Clone(), LiveProgram)
        Assert.Equal(New Id("lv1"), copy.Id)
        Assert.Equal("title", copy.Title)
        Assert.Equal(LiveProgramProperties.Title Or LiveProgramProperties.CasterId, copy.AvailableProperties)
        Assert.False(copy.IsMemberOnly)
        Assert.Null(copy.Station)

        program.Kinds = LiveProgramKinds.Face Or LiveProgramKinds.Reserved
        copy = CType(program.Clone(), LiveProgram)
        Assert.True(copy.IsFace AndAlso copy.IsReserved AndAlso Not copy.IsTotsu)
    End Sub

    <Fact>
    Public Sub StationCreatesCommunityOrChannel()
        Dim station As New Station(New Id("co1")) With {.Name = "name", .IconUri = New Uri("http://icon/co1.jpg")}
        Dim community = Assert.IsType(Of Community)(station.CreateIdObject())
        Assert.Equal("name", community.Name)
        Assert.Equal(station.IconUri, community.IconUri)
        Assert.IsType(Of Channel)(New Station(New Id("ch2")).CreateIdObject())
        Assert.Null(New Station(New Id("lv3")).CreateIdObject())
        Assert.Throws(Of InvalidOperationException)(Function() New Station().CreateIdObject())
    End Sub

    <Fact>
    Public Sub CommunityKeepsNameAndIconThroughSerialization()
        Dim formatter As New BinaryFormatter()
        For Each icon In {New Uri("http://icon/co1.jpg"), Nothing}
            Using stream As New IO.MemoryStream()
                formatter.Serialize(stream, New Community(New Id("co1")) With {.Name = "name", .IconUri = icon})
                stream.Position = 0
                Dim copy = CType(formatter.Deserialize(stream), Community)
                Assert.Equal("name", copy.Name)
                Assert.Equal(icon, copy.IconUri)
            End Using
        Next
    End Sub
End Class
