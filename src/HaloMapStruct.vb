' Reads a map file's header, tag index, tag filename table and string table into this structure's
' public fields through one BinaryReader, then answers lookups over what it loaded. Load drives
' everything in a fixed order: header fields, the 16-byte tag entries, their null-separated
' filenames, the meta-offset correction, the tag-type list, the BSP entries found through the
' scenario tag, the display title, and last the string table. Every validation failure shows a
' message box, clears MapFile to an empty string and returns, so callers test MapFile to see
' whether a load succeeded. The lookup functions scan Tags, TagTypes or Strings linearly and
' return -1 or False when nothing matches.
Imports Microsoft
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' Every member is filled by Load. The reader BR stays open on the map file after Load returns
''' (opened read/write with shared read/write access), so later code can keep seeking in it until
''' Dispose closes it.
''' </summary>
Public Structure HaloMapStruct

    'PI
    Const Pi As Single = 3.141592653589793
    'File
    Public MapTypeNum As Int32
    Public MapType As String
    Public MapName As String
    ''' <summary>
    ''' Taken from the stream length. Every sanity check in Load, LoadHalo2BspInfo and
    ''' LoadScriptRefs uses it as the upper bound for offsets and counts.
    ''' </summary>
    Public MapLength As Integer
    ''' <summary>
    ''' Only 5, 7, 609 and 8 set IndexHeaderLength. Any other value leaves that field as it was,
    ''' which then feeds straight into TagsStart.
    ''' </summary>
    Public MapVersionNum As Short
    Public MapVersion As String
    'Index Header
    Public PrimaryMagic As Long
    Public TagCount As Int32
    ''' <summary>
    ''' Absolute file offset of the index header, read from 0x10. TagsStart and MetaStart are both
    ''' computed from it.
    ''' </summary>
    Public IndexOffset As Int32
    Public MapFile As String
    Public MapDir As String
    Public BuildVersion As String
    Public FirstIdent As Int32
    Public ScenarioIdent As Int32
    Public SecondaryMagic As Long
    ''' <summary>
    ''' Difference between the pointer stored in the first tag entry and the real file position of
    ''' the meta data. It is subtracted from stored pointers (tag meta offsets, the BSP table
    ''' pointer) to turn them into file offsets.
    ''' </summary>
    Public MapMagic As Long
    Public StringOffset As Int32

    ''' <summary>
    ''' File offset of the first 16-byte tag entry, computed in Load from IndexOffset,
    ''' IndexHeaderLength and the two magics.
    ''' </summary>
    Public TagsStart As Int32
    Public IndexHeaderLength As Int32
    Public TagTypeCount As Int32
    ''' <summary>
    ''' File offset where meta data begins: IndexOffset plus the 32-bit value stored at 0x14.
    ''' </summary>
    Public MetaStart As Int32
    Public IndexPageLength As Int16

    Public Hash As Int32
    Public Checksum As Int32
    Public EndOfFile As Int32
    Public EndOfStrings As Int32
    Public StringRefCount As Int32
    Public StringRefOffset As Int32
    Public StringIndexOffset As Int32

    'Arrays
    Public Strings() As String
    ''' <summary>
    ''' Parallel to Strings: the file position at which each string of the string table starts,
    ''' recorded by LoadScriptRefs.
    ''' </summary>
    Public StringOffsets() As Int32
    Public Title As String
    Public Map As Byte()
    Public MS As MemoryStream
    Public BR As BinaryReader
    Public BW As BinaryWriter
    ''' <summary>
    ''' One entry per tag in the index, filled in Load from the 16-byte entry and the filename
    ''' table.
    ''' </summary>
    Public Structure TagInfoStruct
        ''' <summary>
        ''' After Load this is a file offset, because MapMagic has been subtracted. For tags
        ''' referenced by a BSP entry it is instead overwritten with that entry's raw offset.
        ''' </summary>
        Dim MetaOffset As Long
        Dim Filename As String
        ''' <summary>
        ''' Holds the decimal text of the 32-bit identifier read from the entry. LocateByID compares
        ''' it against an Int32 through VB's implicit conversion.
        ''' </summary>
        Dim Identifier As String

        Dim TagType As String
        ''' <summary>
        ''' File position where this tag's filename begins in the filename table.
        ''' </summary>
        Dim FilenameOffset As Int32
        ''' <summary>
        ''' File position of this tag's own 16-byte entry in the index.
        ''' </summary>
        Dim IndexOffset As Int32
        Dim MetaSize As Int32

        Dim Texture As Microsoft.DirectX.Direct3D.Texture
        Dim Model As Microsoft.DirectX.Direct3D.Mesh
        Dim Sound As Microsoft.DirectX.DirectSound.Buffer
        Dim Node As TreeNode
    End Structure
    ''' <summary>
    ''' Indexed in file order. LocateByID and the BSP Tag and Lightmap fields refer to tags by their
    ''' position in this array.
    ''' </summary>
    Public Tags() As TagInfoStruct
    ''' <summary>
    ''' Offset, Size and Magic are copied raw from a 0x44-byte BSP table entry. Tag and Lightmap are
    ''' indexes into Tags, or -1 when the identifier is not found.
    ''' </summary>
    Public Structure BspInformation
        Dim Tag As Int32
        Dim Offset As Long
        Dim Size As Int32
        Dim Magic As Long
        Dim TagID As String
        Dim OffsetOffset As Int32
        Dim SizeOffset As Int32
        Dim MagicOffset As Int32
        Dim Lightmap As Int32
    End Structure
    Public Bsp() As BspInformation
    ''' <summary>
    ''' Distinct tag-type codes in the order first seen. After Load the last slot holds a
    ''' four-character 0xFF sentinel, which IsTag never reports as a tag.
    ''' </summary>
    Public TagTypes() As String
    Public BspCount As Int32
    ''' <summary>
    ''' File offset of the BSP table: the stored pointer minus MapMagic.
    ''' </summary>
    Public BspOffset As Int32
    Public Structure Dependency
        Dim Type As String
        Dim Identifier As Int32
        Dim Location As Int32
    End Structure
    Public Structure StringReference
        Dim Reference As Int32
        Dim Mask As Int32
        Dim Location As Int32
    End Structure
    Public Structure Reflexive
        Dim Count As Int32
        Dim Offset As Long
        Dim Location As Int32
        Dim Size As Int32
    End Structure
    Public Structure LoneID
        Dim Identifier As Int32
        Dim Location As Int32
    End Structure
    Public IndicesStart As Reflexive, VerticesStart As Reflexive

    ''' <summary>
    ''' Opens the file and parses it in place. Later steps depend on fields set by earlier ones
    ''' (IndexOffset, MapMagic, Tags, StringOffset), so the order of the reads must be kept.
    ''' </summary>
    Public Sub Load(ByVal FileToOpen As String)
        MapFile = FileToOpen
        ' MapDir is the text before the last backslash. A path without a backslash gives
        ' LastIndexOf -1, and Substring then throws.
        MapDir = MapFile.Substring(0, MapFile.LastIndexOf("\"))
        ' Resets TagTypes to a single empty slot, which AddTag fills and then grows.
        ReDim TagTypes(0)
        BR = New BinaryReader(New FileStream(MapFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))
        MapName = ""
        MapLength = BR.BaseStream.Length
        If MapLength = 0 Then
            MsgBox("File is empty.")
            MapFile = ""
            Exit Sub
        End If
        BR.BaseStream.Seek(0, SeekOrigin.Begin)
        ' The first four bytes are stored reversed, so they are read as characters and compared
        ' after StrReverse.
        Dim Header As Object = Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte)
        If Not StrReverse(Header) = "head" Then
            MsgBox("Invalid map.")
            MapFile = ""
            Exit Sub
        End If
        ' Seeks back to offset 4 explicitly and reads the 16-bit version that selects the index
        ' header length.
        BR.BaseStream.Seek(4, SeekOrigin.Begin)
        MapVersionNum = BR.ReadInt16
        If MapVersionNum = 5 Then
            MapVersion = "Halo Xbox"
            IndexHeaderLength = &H24
        ElseIf MapVersionNum = 7 Then
            MapVersion = "Halo PC"
            IndexHeaderLength = &H28
        ElseIf MapVersionNum = 609 Then
            MapVersion = "Halo CE"
            IndexHeaderLength = &H28
        ElseIf MapVersionNum = 8 Then
            MapVersion = "Halo 2 (Xbox)"
            IndexHeaderLength = &H20
        End If
        ' EndOfFile is read from 0x8. IndexOffset and the meta-start delta follow at 0x10 and
        ' 0x14. Example: IndexOffset 0x10000 with delta 0x2000 gives MetaStart 0x12000.
        BR.BaseStream.Seek(&H8, SeekOrigin.Begin)
        EndOfFile = BR.ReadInt32
        BR.BaseStream.Seek(&H10, SeekOrigin.Begin)
        IndexOffset = BR.ReadInt32()
        MetaStart = BR.ReadInt32 + IndexOffset
        ' The internal map name is a null-terminated string at 0x198, read one character at a
        ' time. DefineTitle later looks up this name.
        BR.BaseStream.Seek(&H198, SeekOrigin.Begin)
        Dim Character As Char
        Do
            Character = BR.ReadChar
            If Character = ChrW(0) Then
                Exit Do
            End If
            MapName = MapName + Character
        Loop
        BR.BaseStream.Seek(&H140, SeekOrigin.Begin)
        MapTypeNum = BR.ReadByte
        ' StringOffset points at the tag filename table read further down. EndOfStrings and Hash
        ' are consecutive 32-bit values starting at 0x2CC.
        BR.BaseStream.Seek(&H2C4, SeekOrigin.Begin)
        StringOffset = BR.ReadInt32
        BR.BaseStream.Seek(&H2CC, SeekOrigin.Begin)
        EndOfStrings = BR.ReadInt32
        Hash = BR.ReadInt32
        ' Header fields are read in sequence. One 32-bit field is skipped before TagCount, so
        ' TagCount comes from IndexOffset + 0x18.
        BR.BaseStream.Seek(IndexOffset, SeekOrigin.Begin)
        PrimaryMagic = BR.ReadInt32
        TagTypeCount = BR.ReadInt32
        SecondaryMagic = BR.ReadInt32
        ScenarioIdent = BR.ReadInt32
        FirstIdent = BR.ReadInt32
        BR.BaseStream.Seek(4, SeekOrigin.Current)
        TagCount = BR.ReadInt32
        ' Example: IndexOffset 0x10000, IndexHeaderLength 0x28 and SecondaryMagic − PrimaryMagic =
        ' 0x10 give TagsStart 0x10038.
        TagsStart = IndexOffset + IndexHeaderLength + (SecondaryMagic - PrimaryMagic)
        ' Each entry is 16 bytes, so the count may not exceed the bytes left after TagsStart
        ' divided by 16. For MapLength 0x20000 and TagsStart 0x10038 that allows at most 4092
        ' tags. Zero tags is rejected too, because Tags(0) is used below.
        If TagCount < 1 OrElse TagsStart < 0 OrElse TagsStart > MapLength OrElse TagCount > (MapLength - TagsStart) \ 16 Then
            MsgBox("Invalid map.")
            MapFile = ""
            Exit Sub
        End If
        ReDim Tags(TagCount - 1)
        For i As Int32 = 0 To TagCount - 1
            BR.BaseStream.Seek(TagsStart + (i * 16), SeekOrigin.Begin)
            Tags(i).IndexOffset = TagsStart + (i * 16)
            ' Each entry holds the type code (stored reversed, so StrReverse gives the readable
            ' four-character code), the identifier, the stored meta pointer and the meta size.
            Tags(i).TagType = StrReverse(Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte) & Chr(BR.ReadByte))
            Tags(i).Identifier = BR.ReadInt32
            Tags(i).MetaOffset = BR.ReadInt32
            Tags(i).MetaSize = BR.ReadInt32
        Next
        ' Filenames follow one another in the same order as the tag entries. The reader stays
        ' positioned between iterations, so each name starts where the previous one ended.
        BR.BaseStream.Seek(StringOffset, SeekOrigin.Begin)
        For i As Int32 = 0 To TagCount - 1
            Dim b As Char = "1"
            Dim bEOF As Boolean = False
            ' Records the start of this tag's name before any characters are consumed.
            Tags(i).FilenameOffset = BR.BaseStream.Position
            Do
                b = BR.ReadChar

                If b = ChrW(0) Then
                    bEOF = True

                End If
                ' After the first null the loop keeps swallowing further nulls. It stops only at
                ' the next non-null character, then steps back one byte so the next tag's name
                ' starts there. Runs of padding nulls between names are therefore skipped.
                If bEOF And b <> vbNullChar Then
                    BR.BaseStream.Seek(-1, SeekOrigin.Current)
                    Exit Do
                End If
                If b <> ChrW(0) Then
                    Tags(i).Filename += b
                End If
            Loop
        Next
        ' The first tag's stored pointer is assumed to point at MetaStart. Example: a stored
        ' 0x40440000 with MetaStart 0x12000 gives MapMagic 0x4042E000, and a later tag stored at
        ' 0x40441000 becomes file offset 0x13000.
        MapMagic = Tags(0).MetaOffset - MetaStart
        For i As Int32 = 0 To TagCount - 1
            Tags(i).MetaOffset = Tags(i).MetaOffset - MapMagic
            ' Adds each type code to TagTypes once.
            AddTag(Tags(i).TagType)
        Next
        ' The spare last slot that AddTag always leaves open is filled with a 0xFF sentinel
        ' marking the end of the list.
        TagTypes(TagTypes.Length - 1) = Chr(&HFF) & Chr(&HFF) & Chr(&HFF) & Chr(&HFF)
        LoadHalo2BspInfo(BR)
        ' LoadHalo2BspInfo signals failure only by clearing MapFile. That is checked here so the
        ' title and string table are not read from a rejected file.
        If MapFile = "" Then Exit Sub
        DefineTitle()
        LoadScriptRefs()
    End Sub
    ''' <summary>
    ''' The whole sequence sits in a single Try with an empty Catch. The first step that throws ends
    ''' it silently, and the members after it are left untouched.
    ''' </summary>
    Public Sub Dispose()
        Try
            Map = Nothing
            BR.Close()
            BR = Nothing
            BW.Close()
            BW = Nothing
            MS.Close()
            MS = Nothing
        Catch ex As System.Exception : End Try
    End Sub
    ''' <summary>
    ''' The BR parameter is the same reader Load passes in. It finds the scenario tag by
    ''' ScenarioIdent and reads the BSP table whose count and pointer sit at 0x210 into the
    ''' scenario's meta.
    ''' </summary>
    Private Sub LoadHalo2BspInfo(ByRef BR As BinaryReader)
        Dim ScenarioIndex As Int32 = LocateByID(ScenarioIdent)
        If ScenarioIndex < 0 Then
            MsgBox("Invalid map.")
            MapFile = ""
            Exit Sub
        End If
        BR.BaseStream.Seek(Tags(ScenarioIndex).MetaOffset + &H210, SeekOrigin.Begin)
        BspCount = BR.ReadInt32
        ' The stored pointer is converted to a file offset the same way tag meta offsets are.
        BspOffset = BR.ReadInt32 - MapMagic
        ' Each BSP entry occupies 0x44 bytes, so the count is bounded by the bytes remaining after
        ' BspOffset divided by 0x44. A negative count or an offset outside the file is rejected.
        If BspCount < 0 OrElse BspOffset < 0 OrElse BspOffset > MapLength OrElse BspCount > (MapLength - BspOffset) \ &H44 Then
            MsgBox("Invalid map.")
            MapFile = ""
            Exit Sub
        End If
        ReDim Bsp(BspCount)
        For i As Int32 = 0 To BspCount - 1
            ' Within an entry, offset, size and magic are at 0x0, 0x4 and 0x8. The BSP tag
            ' identifier is at 0x14 after skipping 8 bytes, and the lightmap identifier is at 0x1C
            ' after skipping 4 more.
            BR.BaseStream.Seek(BspOffset + (i * &H44), SeekOrigin.Begin)
            Bsp(i).Offset = BR.ReadInt32
            Bsp(i).Size = BR.ReadInt32
            Bsp(i).Magic = BR.ReadInt32
            BR.BaseStream.Seek(8, SeekOrigin.Current)
            Bsp(i).Tag = LocateByID(BR.ReadInt32)
            BR.BaseStream.Seek(4, SeekOrigin.Current)
            Bsp(i).Lightmap = LocateByID(BR.ReadInt32)
            ' When the BSP's tag is found, its meta offset and size are replaced by the values in
            ' the BSP entry, without MapMagic subtraction. Otherwise a critical message box shows
            ' the entry's number, offset, size and tag index, and the loop continues.
            If Bsp(i).Tag > 0 Then
                Tags(Bsp(i).Tag).MetaOffset = Bsp(i).Offset
                Tags(Bsp(i).Tag).MetaSize = Bsp(i).Size
            Else

                MsgBox("EXCEPTION MWAHAHAHAHAHA!!!!!1!!1321!!!!1one1!@!@!!@#!123!@!" + _
                    vbNewLine + "Bsp Number: " + i.ToString + _
                    vbNewLine + "Bsp Offset: " + Hex(Bsp(i).Offset) & vbNewLine + "Bsp Size: " & Bsp(i).Size.ToString & vbNewLine + "Bsp Tag: " & Bsp(i).Tag.ToString, MsgBoxStyle.Critical, "EXCEPTION MUTHAFUCKA")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Matches MapName exactly and case-sensitively against a fixed table of internal names. Any
    ''' name not listed produces "Unknown: " followed by the name.
    ''' </summary>
    Private Sub DefineTitle()
        Select Case MapName
            Case "zanzibar"
                Title = "Zanzibar"
            Case "waterworks"
                Title = "Waterworks"
            Case "cyclotron"
                Title = "Ivory Tower"
            Case "single_player_shared"
                Title = "Office Space"
            Case "shared"
                Title = "Shared"
            Case "lockout"
                Title = "Lockout"
            Case "midship"
                Title = "Midship"
            Case "foundation"
                Title = "Foundation"
            Case "headlong"
                Title = "Headlong"
            Case "ascension"
                Title = "Ascension"
            Case "beavercreek"
                Title = "Beaver Creek"
            Case "burial_mounds"
                Title = "Burial Mounds"
            Case "coagulation"
                Title = "Coagulation"
            Case "colossus"
                Title = "Colossus"
            Case "mainmenu"
                Title = "User Interface"
            Case "00a_introduction"
                Title = "The Heretic"
            Case "01a_tutorial"
                Title = "The Armory"
            Case "01b_spacestation"
                Title = "Cairo"
            Case "03a_oldmombasa"
                Title = "Outskirts"
            Case "03b_newmombasa"
                Title = "Metropolis"
            Case "04a_gasgiant"
                Title = "The Arbiter"
            Case "04b_floodlab"
                Title = "Oracle"
            Case "05a_deltaapproach"
                Title = "Delta Halo"
            Case "05b_deltatowers"
                Title = "Regret"
            Case "06a_sentinelwalls"
                Title = "Sacred Icon"
            Case "06b_floodzone"
                Title = "Quarantine Zone"
            Case "07a_highcharity"
                Title = "Gravemind"
            Case "07b_forerunnership"
                Title = "High Charity"
            Case "08a_deltacliffs"
                Title = "Uprising"
            Case "08b_deltacontrol"
                Title = "The Great Journey"
            Case "a10"
                Title = "The Pillar of Autumn"
            Case "a30"
                Title = "Halo"
            Case "a50"
                Title = "The Truth and Reconciliation"
            Case "b30"
                Title = "The Silent Cartographer"
            Case "b40"
                Title = "Assault on the Control Room"
            Case "c10"
                Title = "343 Guilty Spark"
            Case "c20"
                Title = "The Library"
            Case "c40"
                Title = "Two Betrayals"
            Case "d20"
                Title = "Keyes"
            Case "d40"
                Title = "The Maw"
            Case "bloodgulch"
                Title = "Blood Gulch"
            Case "sidewinder"
                Title = "Sidewinder"
            Case "carousel"
                Title = "Derelict"
            Case "hangemhigh"
                Title = "Hang 'em High"
            Case "chillout"
                Title = "Chill Out!"
            Case "damnation"
                Title = "Damnation"
            Case "icefields"
                Title = "Icefields"
            Case "prisoner"
                Title = "Prisoner"
            Case "putput"
                Title = "Chiron TL34"
            Case "infinity"
                Title = "Infinity"
            Case "deathisland"
                Title = "Death Island"
            Case "boardingaction"
                Title = "Boarding Action"
            Case "wizard"
                Title = "Wizard"
            Case "ratrace"
                Title = "Rat Race"
            Case "gephyrophobia"
                Title = "Gephyrophobia"
            Case "longest"
                Title = "Longest"
            Case "dangercanyon"
                Title = "Danger Canyon"
            Case "timberland"
                Title = "Timberland"
            Case "ui"
                Title = "User Interface"
            Case Else
                Title = "Unknown: " + MapName
        End Select
    End Sub
    ''' <summary>
    ''' Reads the string-table header at 0x164: the count, then 4 skipped bytes, then
    ''' StringIndexOffset at 0x16C and StringRefOffset at 0x170. It parses the null-separated
    ''' strings starting at StringRefOffset.
    ''' </summary>
    Private Sub LoadScriptRefs()
        BR.BaseStream.Seek(&H164, SeekOrigin.Begin)
        StringRefCount = BR.ReadInt32
        BR.BaseStream.Seek(4, SeekOrigin.Current)
        StringIndexOffset = BR.ReadInt32
        StringRefOffset = BR.ReadInt32
        ' Each string needs at least one byte, so the count may not exceed the bytes left after
        ' StringRefOffset. A count of zero passes and gives empty arrays through ReDim (-1).
        If StringRefCount < 0 OrElse StringRefOffset < 0 OrElse StringRefOffset > MapLength OrElse StringRefCount > MapLength - StringRefOffset Then
            MsgBox("Invalid map.")
            MapFile = ""
            Exit Sub
        End If
        ReDim Strings(StringRefCount - 1)
        ReDim StringOffsets(StringRefCount - 1)
        BR.BaseStream.Seek(StringRefOffset, SeekOrigin.Begin)
        For i As Int32 = 0 To StringRefCount - 1
            Dim b As Char = "1"
            Dim bEOF As Boolean = False
            ' Same scan as the tag filename loop in Load: it records the start position, collects
            ' characters up to a null, skips any further nulls, and steps back one byte at the
            ' next non-null character.
            StringOffsets(i) = BR.BaseStream.Position
            Do
                b = BR.ReadChar
                If b = ChrW(0) Then
                    bEOF = True
                End If
                If bEOF And b <> vbNullChar Then
                    BR.BaseStream.Seek(-1, SeekOrigin.Current)
                    Exit Do
                End If
                If b <> ChrW(0) Then
                    Strings(i) += b
                End If
            Loop
        Next

    End Sub
    ''' <summary>
    ''' Writes a new code into the spare last slot, then grows the array by one. Example: with one
    ''' empty slot, adding "bitm" sets TagTypes(0) and ReDim Preserve makes TagTypes(1) the new
    ''' spare.
    ''' </summary>
    Private Sub AddTag(ByVal strTag As String)
        If Not IsTag(strTag) Then
            TagTypes(TagTypes.Length - 1) = strTag
            ReDim Preserve TagTypes(TagTypes.Length)
        End If
    End Sub
    ''' <summary>
    ''' Linear scan in index order. The first tag whose identifier equals intID wins, and -1 means
    ''' no match. LoadHalo2BspInfo relies on that -1 to reject a missing scenario.
    ''' </summary>
    Public Function LocateByID(ByVal intID As Int32) As Int32
        'PURPOSE:   Locates a tag by passed IDENTIFIER value
        'PARAMS:    IDENTIFIER value
        'RETURNS:   Index Value of the tag with the passed IDENTIFIER

        For i As Int32 = 0 To TagCount - 1
            If Tags(i).Identifier = intID Then Return (i)
        Next

        Return (-1)
    End Function
    Public Function IsTag(ByVal StrTag As String) As Boolean
        'PURPOSE:   Checks if passed STRING is a tag string
        'PARAMS:    Tag STRING value
        'RETURNS:   TRUE/FALSE to signify if the passed STRING value is a tag

        Dim bIsTag As Boolean = False

        ' Scans the whole array without stopping early. The sentinel check afterwards forces False
        ' for the 0xFF terminator even though it is stored in the list.
        For i As Int32 = 0 To TagTypes.Length - 1
            If TagTypes(i) = StrTag Then bIsTag = True
        Next
        If StrTag = Chr(&HFF) & Chr(&HFF) & Chr(&HFF) & Chr(&HFF) Then bIsTag = False
        Return (bIsTag)
    End Function
    ''' <summary>
    ''' Both the type code and the filename must match exactly. The first matching index is
    ''' returned, or -1.
    ''' </summary>
    Public Function LocateByTagClassAndFilename(ByVal strDependencyTagClass As String, ByVal strDependencyFilename As String) As Int32
        'PURPOSE:   Returns the Index of the tag with the specified TagClass and Filename.
        'PARAMS:    1) Tag Class, 2) Filename
        'RETURNS:   Index Value

        For i As Int32 = 0 To TagCount - 1
            If Tags(i).TagType = strDependencyTagClass And Tags(i).Filename = strDependencyFilename Then Return (i)
        Next

        Return (-1)
    End Function
    ''' <summary>
    ''' The parameter order is filename then class, but the arguments are passed to
    ''' LocateByTagClassAndFilename as class then filename.
    ''' </summary>
    Public Function IsTagName(ByVal Tag As String, ByVal [Class] As String) As Boolean
        'PURPOSE:   Checks if there is a certain tag in the index
        'PARAMS:    1) Filename, 2) Class
        'RETURNS:   TRUE/FALSE to signify if the there is a tag in the tag index with the passed CLASS and FILENAME

        If LocateByTagClassAndFilename([Class], Tag) = -1 Then Return (False)

        Return (True)
    End Function
    ''' <summary>
    ''' Ref must lie in 1 to StringRefCount − 1, so index 0 is never accepted. Mask must equal that
    ''' string's length. Example: if Strings(5) is "alpha", (5, 5) returns True and (5, 4) returns
    ''' False.
    ''' </summary>
    Public Function IsStringReference(ByVal Ref As Int32, ByVal Mask As Int32) As Boolean
        'PURPOSE:   Checks if the 2 passed integers would be a valid string reference
        'PARAMS:    1) Possible String Reference, 2) Possible String Mask
        'RETURNS:   TRUE/FALSE to signify if the 2 integers are a valid string reference

        If Ref > 0 And Ref < StringRefCount Then
            If Mask = Strings(Ref).Length Then
                Return (True)
            Else
                Return (False)
            End If
        Else
            Return (False)
        End If
    End Function
    ''' <summary>
    ''' Exact, case-sensitive linear search over the string table.
    ''' </summary>
    Public Function IsStringInIndex(ByVal [String] As String) As Boolean
        'PURPOSE:   Checks if the passed string is in the String Reference index
        'PARAMS:    String
        'RETURNS:   TRUE/FALSE to signify if the string is in the String Reference index

        For i As Int32 = 0 To StringRefCount - 1
            If Strings(i) = [String] Then Return (True)
        Next
        Return (False)
    End Function
    ''' <summary>
    ''' Returns the index of the first exact match, which is the value IsStringReference expects as
    ''' Ref, or -1 when the string is absent.
    ''' </summary>
    Public Function FindString(ByVal [String] As String) As Int32
        'PURPOSE:   Finds the string ID of the passed string
        'PARAMS:    String
        'RETURNS:   String ID of the passed string

        For i As Int32 = 0 To StringRefCount - 1
            If [String] = Strings(i) Then Return (i)
        Next
        Return (-1)
    End Function ' Used to find the string location in the index
    ''' <summary>
    ''' Takes a four-character type code as produced by Load (already reversed) and matches it
    ''' case-sensitively. That is why "MGS2" and "mgs2" are listed separately. Unknown codes return
    ''' "Unknown: " plus the code.
    ''' </summary>
    Public Function DefineTagType(ByVal Type As String) As String
        'PURPOSE:   Determines & returns the full name for the passed stubbed tag type
        'PARAMS:    Tag Type [stubbed]
        'RETURNS:   Full name of the passes Tag Type

        Select Case Type
            Case "matg"
                Return ("Match Globals")
            Case "sncl"
                Return ("Sound Class Definitions")
            Case "spk!"
                Return ("Dialogue Constants")
            Case "scnr"
                Return ("Scenario")
            Case "sky "
                Return ("Sky")
            Case "mode"
                Return ("Model")
            Case "shad"
                Return ("Shader")
            Case "stem"
                Return ("Shader Template")
            Case "spas"
                Return ("Shader Pass")
            Case "bitm"
                Return ("Bitmap Texture")
            Case "vrtx"
                Return ("Vertex Shader")
            Case "lens"
                Return ("Lens Flare")
            Case "weap"
                Return ("Weapon")
            Case "coll"
                Return ("Collision Geometry")
            Case "foot"
                Return "Material Effect List"
            Case "snd!"
                Return ("Sound")
            Case "effe"
                Return ("Effect")
            Case "deca"
                Return ("Decal")
            Case "prt3"
                Return ("Particle")
            Case "pmov"
                Return ("Particle Physics")
            Case "sily"
                Return ("User Interface Option")
            Case "ligh"
                Return ("Light")
            Case "jpt!"
                Return ("Damage Effect")
            Case "nhdt"
                Return ("Heads-Up-Display Interface")
            Case "eqip"
                Return ("Equipment")
            Case "lsnd"
                Return ("Looping Sound")
            Case "proj"
                Return ("Projectile")
            Case "cont"
                Return ("Contrail")
            Case "pphy"
                Return ("Point Physics")
            Case "PRTM"
                Return ("Particle Model")
            Case "MGS2"
                Return ("Light Volume")
            Case "unic"
                Return ("Unicode String List")
            Case "mulg"
                Return ("Multiplayer Globals")
            Case "scen"
                Return ("Scenery")
            Case "vehi"
                Return ("Vehicle")
            Case "bloc"
                Return ("Obstacle")
            Case "char"
                Return ("Character")
            Case "styl"
                Return ("Situation-Specific AI Style")
            Case "mach"
                Return ("Machine")
            Case "bipd"
                Return ("Biped")
            Case "udlg"
                Return ("Unit Dialogue")
            Case "adlg"
                Return ("AI Dialogue")
            Case "trak"
                Return ("Camera Track")
            Case "garb"
                Return ("Garbage")
            Case "ant!"
                Return ("Antenna")
            Case "ssce"
                Return ("Sound Scenery")
            Case "snde"
                Return ("Sound Environment")
            Case "crea"
                Return ("Creature")
            Case "DECR"
                Return ("Decorator")
            Case "fog "
                Return ("Cluster Fog")
            Case "mdlg"
                Return ("Level Specific Dialogue")
            Case "sfx+"
                Return ("Global Sound Effects")
            Case "<fx>"
                Return ("DSP Effects")
            Case "snmx"
                Return ("Sound Mixture")
            Case "colo"
                Return ("Color Table")
            Case "hudg"
                Return ("Heads-Up-Display Globals")
            Case "wgtz"
                Return ("Widget Collection")
            Case "wigl"
                Return ("Widget Globals")
            Case "skin"
                Return ("User Interface Skin")
            Case "wgit"
                Return ("Widget")
            Case "bsdt"
                Return ("Breakable Surfaces")
            Case "gldf"
                Return ("Global Lighting Defaults")
            Case "ltmp"
                Return ("Lightmap")
            Case "sbsp"
                Return ("Structure Binary Separation Plane")
            Case "ugh!"
                Return ("Sound Diagnostics File")
            Case "ctrl"
                Return ("Control")
            Case "phmo"
                Return ("Havok Physics Model")
            Case "egor"
                Return ("Screen Effect")
            Case "weat"
                Return ("Weather")
            Case "vehc"
                Return ("Vehicle Collection")
            Case "hlmt"
                Return ("Object Properties")
            Case "fpch"
                Return ("Fog Patch")
            Case "jmad"
                Return ("JMS Animation Graph")
            Case "itmc"
                Return ("Item Collection")
            Case "clwd"
                Return ("Cloth Wind")
            Case "tdtl"
                Return ("Beam Trail")
            Case "phys"
                Return ("Physics")
            Case "actr"
                Return ("Actor")
            Case "actv"
                Return ("Actor Variant")
            Case "antr"
                Return ("Animation Graph")
            Case "DeLa"
                Return ("User Interface Widget")
            Case "dobc"
                Return ("Detail Object Collection")
            Case "font"
                Return ("Font")
            Case "glw!"
                Return ("Glow Particle System")
            Case "grhi"
                Return ("Grenade Heads-Up-Display Interface")
            Case "hmt "
                Return ("Heads-Up-Display Message Text")
            Case "hud#"
                Return ("Heads-Up-Display Counter")
            Case "lifi"
                Return ("Light Fixture")
            Case "metr"
                Return ("Meter")
            Case "mgs2"
                Return ("Light Volume")
            Case "mod2"
                Return "Gearbox Model"
            Case "part"
                Return ("Particle")
            Case "pctl"
                Return ("Effect Particle System")
            Case "rain"
                Return ("Weather Particle System")
            Case "schi"
                Return ("Transparent Chicago Shader")
            Case "senv"
                Return ("Environment Shader")
            Case "sgla"
                Return ("Transparent Glass Shader")
            Case "sotr"
                Return ("Transparent Shader")
            Case "scex"
                Return ("Extended Chicago Shader")
            Case "soso"
                Return ("Model Shader")
            Case "smet"
                Return ("Transparent Meter Shader")
            Case "spla"
                Return ("Transparent Plasma Shader")
            Case "swat"
                Return ("Transparent Water Shader")
            Case "str#"
                Return ("String List")
            Case "unhi"
                Return ("Unit Heads-Up-Display Interface")
            Case "ustr"
                Return ("Unicode String List")
            Case "wind"
                Return ("Wind")
            Case "wphi"
                Return ("Weapon Heads-Up-Display Interface")
            Case "obje"
                Return ("Object")
            Case "devi"
                Return ("Device")
            Case "item"
                Return ("Item")
            Case "unit"
                Return ("Unit")
            Case "shdr"
                Return ("Shader")
            Case "vcky"
                Return ("Virtual Keyboard")
            Case "elec"
                Return ("Lightning")
            Case "cdmg"
                Return ("Continuous Damage Effect")
            Case "boom"
                Return ("Spheroid")
            Case "flag"
                Return ("Flag")
            Case "Soul"
                Return ("User Interface Widget Collection")
            Case "plac"
                Return ("Placeholder")
            Case "devc"
                Return ("Input Device Defaults")
            Case "tagc"
                Return ("Tag Collection")
            Case "mply"
                Return ("Multiplayer Scenario List")
            Case Else
                Return ("Unknown: " & Type)
        End Select
    End Function


End Structure
