''' <summary>
''' Opens the map file named by the first argument and prints what HaloMapStruct.Load read from it.
''' </summary>
Module MapInfo
    Sub Main(ByVal Args() As String)
        Dim Map As New HaloMapStruct
        Map.Load(Args(0))
        ' Load clears MapFile on a bad file, after showing its message box.
        If Map.MapFile <> "" Then
            Console.WriteLine("Version: " & Map.MapVersion)
            Console.WriteLine("Name: " & Map.MapName)
            Console.WriteLine("Title: " & Map.Title)
            Console.WriteLine("Tags: " & Map.TagCount)
            For i As Int32 = 0 To Map.TagCount - 1
                Console.WriteLine(Map.Tags(i).TagType & " (" & Map.DefineTagType(Map.Tags(i).TagType) & ") " & Map.Tags(i).Filename & " " & Map.Tags(i).Identifier)
            Next
            Console.WriteLine("Levels: " & Map.BspCount)
            For i As Int32 = 0 To Map.BspCount - 1
                Console.WriteLine("Level " & i & ": tag " & Map.Bsp(i).Tag & ", offset " & Hex(Map.Bsp(i).Offset) & ", size " & Map.Bsp(i).Size)
            Next
            Console.WriteLine("Script strings: " & Map.StringRefCount)
        End If
        Map.Dispose()
    End Sub
End Module
