''' <summary>
''' The branches and checks that Load rests on.
''' </summary>
Public Class LoadCheckTests
    <Fact>
    Public Sub AnotherVersionAndAnUnlistedNameStillLoad()
        Dim Bytes() As Byte = TestMap.Build()
        ' Halo PC's index header is 8 bytes longer, so the pointer gap shrinks by 8 to keep the tags
        TestMap.Put(Bytes, 4, 7)
        TestMap.Put(Bytes, TestMap.SecondaryMagicAt, &H1008)
        TestMap.PutText(Bytes, TestMap.MapNameAt, "nowhere" & vbNullChar)
        Dim Map As HaloMapStruct = TestMap.Open(Bytes)
        Assert.Equal("Halo PC", Map.MapVersion)
        Assert.Equal({"scnr", "sbsp", "bitm", "bitm"}, Map.Tags.Select(Function(t) t.TagType))
        Assert.Equal("Unknown: nowhere", Map.Title)
    End Sub

    <Fact>
    Public Sub EachFailedCheckShowsABoxAndStopsLoading()
        Dim Map As HaloMapStruct = Rejected(New Byte() {})
        Assert.Equal(0, Map.MapLength)

        Assert.Null(Rejected(0, 0).MapVersion)
        Assert.Null(Rejected(TestMap.TagCountAt, 1000).Tags)
        Map = Rejected(TestMap.ScenarioIdentAt, 999)
        Assert.NotNull(Map.Tags)
        Assert.Null(Map.Title)
        Assert.Null(Rejected(TestMap.BspCountAt, 100).Bsp)
        Map = Rejected(TestMap.StringRefCountAt, &H10000)
        Assert.Equal("Zanzibar", Map.Title)
        Assert.Null(Map.Strings)
    End Sub

    <Fact>
    Public Sub ALevelTagNotInTheIndexIsReportedAndLoadGoesOn()
        Dim Bytes() As Byte = TestMap.Build()
        TestMap.Put(Bytes, TestMap.BspAt + &H14, 999)
        Dim Map As HaloMapStruct = TestMap.Open(Bytes, 1)
        Assert.Equal(-1, Map.Bsp(0).Tag)
        Assert.Equal(&H600L, Map.Tags(1).MetaOffset)
        Assert.NotEqual("", Map.MapFile)
        Assert.Equal({Nothing, "default", "hello"}, Map.Strings)
    End Sub

    ''' <summary>
    ''' Loads the test map with one value written over, expecting one box and an empty MapFile.
    ''' </summary>
    Private Function Rejected(ByVal At As Int32, ByVal Value As Int32) As HaloMapStruct
        Dim Bytes() As Byte = TestMap.Build()
        TestMap.Put(Bytes, At, Value)
        Return Rejected(Bytes)
    End Function

    Private Function Rejected(ByVal Bytes() As Byte) As HaloMapStruct
        Dim Map As HaloMapStruct = TestMap.Open(Bytes, 1)
        Assert.Equal("", Map.MapFile)
        Return Map
    End Function
End Class
