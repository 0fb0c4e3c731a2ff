' Message boxes are closed from a timer on the calling thread, so tests must not run side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes a small map file in the layout that HaloMapStruct.Load reads, and loads it while counting
''' the message boxes that Load shows.
''' </summary>
Friend Module TestMap
    ' Header
    Public Const IndexOffsetAt As Int32 = &H10
    Public Const StringRefCountAt As Int32 = &H164
    Public Const MapNameAt As Int32 = &H198
    ' Index header, then the tag entries at TagsStart = &H400 + &H20 + (&H1010 - &H1000)
    Public Const IndexAt As Int32 = &H400
    Public Const SecondaryMagicAt As Int32 = IndexAt + 8
    Public Const ScenarioIdentAt As Int32 = IndexAt + 12
    Public Const TagCountAt As Int32 = IndexAt + 24
    Public Const TagsAt As Int32 = &H430
    ' Tag pointers are file positions plus this
    Public Const Magic As Int32 = &H10000000
    ' The scenario's level count sits at its meta + &H210, the one level entry at &H780
    Public Const BspCountAt As Int32 = &H500 + &H210
    Public Const BspAt As Int32 = &H780

    Public Function Build() As Byte()
        Dim Map(&H7FF) As Byte
        PutText(Map, 0, "daeh")
        Put(Map, 4, 8)
        Put(Map, IndexOffsetAt, IndexAt)
        ' Meta starts &H100 after the index
        Put(Map, IndexOffsetAt + 4, &H100)
        Put(Map, StringRefCountAt, 3)
        Put(Map, StringRefCountAt + 12, &H300)
        PutText(Map, MapNameAt, "zanzibar")
        ' Tag file names, each ended by a null
        Put(Map, &H2C4, &H200)
        PutText(Map, &H200, "scenarios\test" & vbNullChar & "levels\test" & vbNullChar & "ui\one" & vbNullChar & "ui\two")
        ' Script strings; the leading null makes string 0 empty
        PutText(Map, &H300, vbNullChar & "default" & vbNullChar & "hello")
        ' Primary magic, tag type count, secondary magic, scenario, first identifier, 4 skipped, tag count
        Dim Index() As Int32 = {&H1000, 3, &H1010, 1001, 1001, 0, 4}
        For i As Int32 = 0 To Index.Length - 1
            Put(Map, IndexAt + i * 4, Index(i))
        Next
        ' Reversed type code, identifier, meta pointer, meta size
        Tag(Map, 0, "rncs", 1001, &H500, &H300)
        Tag(Map, 1, "psbs", 1002, &H600, 0)
        Tag(Map, 2, "mtib", 1003, &H640, &H10)
        Tag(Map, 3, "mtib", 1004, &H650, &H10)
        Put(Map, BspCountAt, 1)
        Put(Map, BspCountAt + 4, Magic + BspAt)
        ' Level entry: offset, size, magic, 8 skipped, level tag, 4 skipped, lightmap tag
        Put(Map, BspAt, &H7A0)
        Put(Map, BspAt + 4, &H60)
        Put(Map, BspAt + 8, &H2000)
        Put(Map, BspAt + &H14, 1002)
        Put(Map, BspAt + &H1C, 1003)
        Return Map
    End Function

    Public Sub Put(ByVal Map() As Byte, ByVal Offset As Int32, ByVal Value As Int32)
        BitConverter.GetBytes(Value).CopyTo(Map, Offset)
    End Sub

    Public Sub PutText(ByVal Map() As Byte, ByVal Offset As Int32, ByVal Value As String)
        Text.Encoding.ASCII.GetBytes(Value).CopyTo(Map, Offset)
    End Sub

    Private Sub Tag(ByVal Map() As Byte, ByVal i As Int32, ByVal Type As String, ByVal Identifier As Int32, ByVal Meta As Int32, ByVal Size As Int32)
        PutText(Map, TagsAt + i * 16, Type)
        Put(Map, TagsAt + i * 16 + 4, Identifier)
        Put(Map, TagsAt + i * 16 + 8, Magic + Meta)
        Put(Map, TagsAt + i * 16 + 12, Size)
    End Sub

    ''' <summary>
    ''' Saves the bytes, loads them and checks how many message boxes Load showed. The path is
    ''' given with backslashes, as Load wants.
    ''' </summary>
    Public Function Open(ByVal Bytes() As Byte, Optional ByVal Boxes As Int32 = 0) As HaloMapStruct
        Dim FilePath As String = Path.GetTempFileName()
        File.WriteAllBytes(FilePath, Bytes)
        Dim Map As New HaloMapStruct
        Dim Shown As Int32 = 0
        Dim Closer As New Timer With {.Interval = 50}
        AddHandler Closer.Tick, Sub()
                                    For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        Box.Close()
                                        Shown += 1
                                    Next
                                End Sub
        Closer.Start()
        Map.Load(FilePath.Replace("/", "\"))
        Closer.Stop()
        Assert.Equal(Boxes, Shown)
        Return Map
    End Function
End Module
