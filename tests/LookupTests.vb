''' <summary>
''' One test for each job of HaloMapStruct, on a map written by TestMap and opened with Load.
''' </summary>
Public Class LookupTests
    <Fact>
    Public Sub LoadReadsHeaderIndexNamesLevelsAndStrings()
        Dim Map As HaloMapStruct = TestMap.Open(TestMap.Build())
        ' Build writes version 8 at offset 4; the other loader test shows 7 gives "Halo PC", so
        ' this name follows from 8.
        Assert.Equal("Halo 2 (Xbox)", Map.MapVersion)
        Assert.Equal("zanzibar", Map.MapName)
        Assert.Equal("Zanzibar", Map.Title)
        Assert.Equal(4, Map.TagCount)
        Assert.Equal({"scnr", "sbsp", "bitm", "bitm"}, Map.Tags.Select(Function(t) t.TagType))
        Assert.Equal({"1001", "1002", "1003", "1004"}, Map.Tags.Select(Function(t) t.Identifier))
        Assert.Equal({"scenarios\test", "levels\test", "ui\one", "ui\two"}, Map.Tags.Select(Function(t) t.Filename))
        Assert.Equal(CLng(TestMap.Magic), Map.MapMagic)
        ' Each tag pointer was written as Magic plus a file position, so tag 0's &H10000500 gives
        ' MetaOffset &H500.
        Assert.Equal(&H500L, Map.Tags(0).MetaOffset)
        Assert.Equal(&H650L, Map.Tags(3).MetaOffset)
        ' After the three types counted in the index header comes a four-&HFF-character entry,
        ' which IsTag rejects below.
        Assert.Equal({"scnr", "sbsp", "bitm", StrDup(4, Chr(&HFF))}, Map.TagTypes)
        ' The level entry names tag 1 and replaces its meta with the level's own
        Assert.Equal(1, Map.BspCount)
        Assert.Equal(1, Map.Bsp(0).Tag)
        ' Lightmap 2 comes from identifier 1003, written at BspAt + &H1C, which is the third tag.
        Assert.Equal(2, Map.Bsp(0).Lightmap)
        ' The level entry's offset &H7A0 and size &H60 replace tag 1's pointer-derived &H600 and
        ' size 0.
        Assert.Equal(&H7A0L, Map.Tags(1).MetaOffset)
        Assert.Equal(&H60, Map.Tags(1).MetaSize)
        ' Entry 0 is Nothing, not an empty string, even though the string block starts with a
        ' null.
        Assert.Equal({Nothing, "default", "hello"}, Map.Strings)
    End Sub

    <Fact>
    Public Sub DisposeClosesAndReleasesTheReader()
        Dim Map As HaloMapStruct = TestMap.Open(TestMap.Build())
        Dim Reader As BinaryReader = Map.BR
        Map.Dispose()
        Assert.Null(Map.BR)
        ' The old reader throws, so Dispose closed the stream and did not only drop the reference.
        Assert.Throws(Of ObjectDisposedException)(Function() Reader.ReadByte())
    End Sub

    <Fact>
    Public Sub LocateByIDFindsTheTagOrGivesMinusOne()
        Dim Map As HaloMapStruct = TestMap.Open(TestMap.Build())
        Assert.Equal(2, Map.LocateByID(1003))
        Assert.Equal(-1, Map.LocateByID(999))
    End Sub

    <Fact>
    Public Sub IsTagKnowsTheTypesInTheMapButNotTheMarker()
        Dim Map As HaloMapStruct = TestMap.Open(TestMap.Build())
        Assert.True(Map.IsTag("bitm"))
        Assert.False(Map.IsTag("weap"))
        Assert.False(Map.IsTag(StrDup(4, Chr(&HFF))))
    End Sub

    <Fact>
    Public Sub LocateByTagClassAndFilenameNeedsBothToMatch()
        Dim Map As HaloMapStruct = TestMap.Open(TestMap.Build())
        ' Tags 2 and 3 are both bitm, so the filename alone picks index 3.
        Assert.Equal(3, Map.LocateByTagClassAndFilename("bitm", "ui\two"))
        Assert.True(Map.IsTagName("ui\one", "bitm"))
        Assert.False(Map.IsTagName("ui\one", "sbsp"))
    End Sub

    <Fact>
    Public Sub IsStringReferenceWantsAnIndexInRangeAndTheLengthAsMask()
        Dim Map As HaloMapStruct = TestMap.Open(TestMap.Build())
        ' Index 1 is "default" with length 7; 3 is past the count of 3, "hello" has length 5, not
        ' 6, and entry 0 is refused.
        Assert.True(Map.IsStringReference(1, 7))
        Assert.False(Map.IsStringReference(0, 0))
        Assert.False(Map.IsStringReference(3, 5))
        Assert.False(Map.IsStringReference(2, 6))
    End Sub

    <Fact>
    Public Sub FindStringGivesTheIndexOrMinusOne()
        Dim Map As HaloMapStruct = TestMap.Open(TestMap.Build())
        Assert.Equal(2, Map.FindString("hello"))
        Assert.True(Map.IsStringInIndex("default"))
        Assert.Equal(-1, Map.FindString("gone"))
        Assert.False(Map.IsStringInIndex("gone"))
    End Sub

    <Fact>
    Public Sub DefineTagTypeNamesKnownCodesExactly()
        Dim Map As HaloMapStruct = TestMap.Open(TestMap.Build())
        Assert.Equal("Scenario", Map.DefineTagType(Map.Tags(0).TagType))
        ' Matching is case-sensitive, so the upper-case code falls through to "Unknown: " plus the
        ' code.
        Assert.Equal("Unknown: SCNR", Map.DefineTagType(UCase(Map.Tags(0).TagType)))
    End Sub
End Class
