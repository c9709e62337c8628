''' <summary>
''' Exercises the ID3 module's tagging calls and its cover-image helpers against real files in a
''' scratch folder. The constructor creates that folder and Dispose deletes it with everything in
''' it. NewFile writes each test's bytes there, and Frame with a hand-built header produces a tag in
''' the layout another tagger would write. Round trips go through WriteID3, GetInfo and RemoveID3
''' and then inspect the raw bytes, while the image tests check the size, resolution, pixel format
''' and compression loss of the resulting bitmaps.
''' </summary>
Public Class ID3ModuleTests
    Implements IDisposable

    ''' <summary>
    ''' The random name keeps parallel tests and earlier runs from sharing files, since xUnit builds
    ''' a new instance, and so a new folder, for every test.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ' Stands in for MPEG audio: 4 KB with no "ID3" at its start and no "TAG" near its end.
    Private ReadOnly audio As Byte() = Enumerable.Repeat(CByte(&H55), 4096).ToArray()

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The True argument makes the delete recursive, so files left by a test don't make it
        ' fail.
        Directory.Delete(folder, True)
    End Sub

    Private Function NewFile(name As String, bytes As Byte()) As String
        Dim filePath As String = Path.Combine(folder, name)
        File.WriteAllBytes(filePath, bytes)
        Return filePath
    End Function

    Private Shared Function Encode(img As Image, format As ImageFormat) As Byte()
        Using stream As New MemoryStream
            img.Save(stream, format)
            Return stream.ToArray()
        End Using
    End Function

    Private Shared Function AsText(bytes As Byte()) As String
        Return Text.Encoding.ASCII.GetString(bytes)
    End Function

    ' A frame as ID3v2.3 lays it out: ID, plain 32-bit size, two flag bytes, content.
    Private Shared Function Frame(id As String, ParamArray content As Byte()()) As Byte()
        Dim body As Byte() = content.SelectMany(Function(part) part).ToArray()
        ' BitConverter gives little-endian bytes on usual machines, so reversing yields the
        ' big-endian size the frame needs, e.g. 300 becomes 00 00 01 2C.
        Dim size As Byte() = BitConverter.GetBytes(body.Length).Reverse().ToArray()
        Return Text.Encoding.ASCII.GetBytes(id).Concat(size).Concat({0, 0}).Concat(body).ToArray()
    End Function

    <Fact>
    Public Sub WriteID3_WritesATagThatGetInfoReadsBack()
        Dim mp3 As String = NewFile("My Song.mp3", audio)
        ' At 150 characters the artist can't fit in the trailing 128-byte tag, so reading it back
        ' whole shows it came from the front tag.
        Dim artist As New String("a"c, 150)
        Dim cover As Byte() = Encode(New Bitmap(40, 30), ImageFormat.Jpeg)

        WriteID3(mp3, New Object() {artist, Nothing, "An Album", cover, True})

        Dim info = GetInfo(mp3)
        Assert.Equal(artist, info(0))
        ' The title was passed as Nothing, so the expected title is the file name without its
        ' extension.
        Assert.Equal("My Song", info(1))
        Assert.Equal("An Album", info(2))
        Assert.Equal(cover, info(3))
        Dim bytes As Byte() = File.ReadAllBytes(mp3)
        Assert.Contains("TCON", AsText(bytes))
        ' Both sides go through ASCII decoding, so non-ASCII bytes turn into the same characters
        ' and the UTF-16 text can still be matched.
        Assert.Contains(AsText(Text.Encoding.Unicode.GetBytes("Audiobook")), AsText(bytes))
        Assert.Equal("TAG", AsText(bytes.Skip(bytes.Length - 128).Take(3).ToArray()))
        ' The fifth argument True leads to 101 in the last byte, and the test below expects 255
        ' when it is left out.
        Assert.Equal(101, bytes(bytes.Length - 1))
    End Sub

    <Fact>
    Public Sub WriteID3_AgainReplacesTheOldTag_AndWritesNoFrameForAnEmptyField()
        Dim mp3 As String = NewFile("song.mp3", audio)
        WriteID3(mp3, New Object() {"Old Artist", Nothing, "Old Album", Nothing, True})

        WriteID3(mp3, New Object() {"", Nothing, "New Album", Nothing})

        Dim bytes As Byte() = File.ReadAllBytes(mp3)
        Dim info = GetInfo(mp3)
        Assert.Equal("New Album", info(2))
        Assert.DoesNotContain("Old", AsText(bytes))
        Assert.DoesNotContain("TPE1", AsText(bytes))
        ' The expected length is the 10-byte header, the tag size GetInfo reports, the audio and
        ' the 128-byte trailing tag, so any leftover of the old tag would make it longer.
        Assert.Equal(10 + info(5) + audio.Length + 128, bytes.Length)
        Assert.Equal(255, bytes(bytes.Length - 1))
    End Sub

    <Fact>
    Public Sub GetInfo_ReadsATagFromAnotherTagger_WithAPngCover()
        Dim png As Byte() = Encode(New Bitmap(8, 8), ImageFormat.Png)
        Dim frames As Byte() = Frame("TPE1", {0}, Text.Encoding.ASCII.GetBytes("Some Artist")) _
            .Concat(Frame("TIT2", {0}, Text.Encoding.ASCII.GetBytes("Some Title"))) _
            .Concat(Frame("TALB", {0}, Text.Encoding.ASCII.GetBytes("Some Album"))) _
            .Concat(Frame("APIC", {0}, Text.Encoding.ASCII.GetBytes("image/png"), {0, 3}, Text.Encoding.ASCII.GetBytes("front"), {0}, png)) _
            .Concat(New Byte(99) {}).ToArray()
        ' These are "ID3", version 3, revision 0 and no flags, then a size in 7-bit parts. A
        ' length of 1000 would give 7 and 104, and this split only holds below 16384.
        Dim header As Byte() = {73, 68, 51, 3, 0, 0, 0, 0, frames.Length \ 128, frames.Length Mod 128}

        Dim info = GetInfo(NewFile("tagged.mp3", header.Concat(frames).Concat(audio).ToArray()))

        Assert.Equal("Some Artist", info(0))
        Assert.Equal("Some Title", info(1))
        Assert.Equal("Some Album", info(2))
        Assert.Equal(png, info(3))
        Assert.Equal(frames.Length, info(5))
    End Sub

    <Fact>
    Public Sub GetInfo_GivesNothingForAFileWithNoTag()
        ' Only the first byte matches "ID3", so a partial match must not count as a tag.
        Dim startsWithI(2999) As Byte
        startsWithI(0) = 73
        ' The size bytes 127 and 127 claim 127*128+127 = 16383 bytes, more than the 4096 that
        ' follow.
        Dim sizePastTheEnd As Byte() = {73, 68, 51, 3, 0, 0, 0, 0, 127, 127}

        Assert.Null(GetInfo(Path.Combine(folder, "missing.mp3")))
        Assert.Null(GetInfo(NewFile("plain.mp3", audio)))
        Assert.Null(GetInfo(NewFile("i.mp3", startsWithI)))
        Assert.Null(GetInfo(NewFile("short.mp3", sizePastTheEnd.Concat(audio).ToArray())))
    End Sub

    <Fact>
    Public Sub RemoveID3_GivesBackTheAudio_AndLeavesAnUntaggedFileAsItIs()
        Dim mp3 As String = NewFile("song.mp3", audio)
        WriteID3(mp3, New Object() {"Artist", Nothing, "Album", Nothing, True})

        RemoveID3(mp3)
        Assert.Equal(audio, File.ReadAllBytes(mp3))

        ' A second removal on an untagged file must leave its bytes unchanged.
        RemoveID3(mp3)
        Assert.Equal(audio, File.ReadAllBytes(mp3))
    End Sub

    <Theory>
    <InlineData(250, 200, 500, 400)>
    <InlineData(300, 600, 250, 500)>
    Public Sub ReduceLongestDimension_MakesTheLongerSide500(width As Integer, height As Integer, newWidth As Integer, newHeight As Integer)
        ' 250x200 doubles to 500x400, and 300x600 shrinks by 5/6 to 250x500, so smaller images are
        ' enlarged too.
        Assert.Equal(New Size(newWidth, newHeight), ReduceLongestDimension(New Bitmap(width, height)).Size)
    End Sub

    <Fact>
    Public Sub SetResolution_Sets72DpiOnTheSameBitmap()
        Dim img As New Bitmap(10, 10)
        img.SetResolution(300, 300)

        Assert.Same(img, SetResolution(img))
        Assert.Equal(72.0F, img.HorizontalResolution)
        Assert.Equal(72.0F, img.VerticalResolution)
    End Sub

    <Fact>
    Public Sub SetColorDepth_GivesA24BitJpeg()
        Dim result As Bitmap = SetColorDepth(New Bitmap(20, 20, PixelFormat.Format32bppArgb))

        Assert.Equal(ImageFormat.Jpeg, result.RawFormat)
        Assert.Equal(PixelFormat.Format24bppRgb, result.PixelFormat)
    End Sub

    <Fact>
    Public Sub SetQuality_LosesMoreAtALowQuality()
        Dim source As New Bitmap(64, 64)
        ' The fixed seed gives the same noise on every run.
        Dim noise As New Random(1)
        For x = 0 To 63
            For y = 0 To 63
                source.SetPixel(x, y, Color.FromArgb(noise.Next(256), noise.Next(256), noise.Next(256)))
            Next
        Next
        ' Sums the green difference over all 4096 pixels, with p Mod 64 as x and p \ 64 as y.
        Dim loss = Function(img As Bitmap) Enumerable.Range(0, 64 * 64).Sum(Function(p) Math.Abs(CInt(img.GetPixel(p Mod 64, p \ 64).G) - source.GetPixel(p Mod 64, p \ 64).G))

        Assert.True(loss(SetQuality(source, 5)) > loss(SetQuality(source, 95)))
    End Sub

End Class
