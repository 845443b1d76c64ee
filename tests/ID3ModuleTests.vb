''' <summary>
''' xUnit tests for WriteID3, GetInfo, RemoveID3 and the picture helpers, run against temporary
''' files that hold one fixed block of fake audio. Expected tag bytes are built as Latin-1 strings,
''' so each byte maps to one character and frames can be matched with Contains and StartsWith.
''' ReadTagged checks the layout of a written file: a 10-byte ID3v2.3 header and its tag, then the
''' unchanged audio, then a 128-byte ID3v1 trailer. BuiltMp3 writes tags without going through
''' WriteID3, so GetInfo is also tested on its own.
''' </summary>
Public Class ID3ModuleTests

    'an MP3 stand-in: an MPEG frame sync, then noise
    Private Shared ReadOnly Audio As Byte() = MakeAudio()

    ''' <summary>
    ''' The fixed seed gives the same bytes on every run, so the audio comparisons are repeatable.
    ''' </summary>
    Private Shared Function MakeAudio() As Byte()
        Dim bytes(4095) As Byte
        Call New Random(7).NextBytes(bytes)
        bytes(0) = &HFF
        bytes(1) = &HFB
        Return bytes
    End Function

    Private Shared Function NewMp3() As String
        Dim mp3 As String = Path.GetTempFileName()
        File.WriteAllBytes(mp3, Audio)
        Return mp3
    End Function

    Private Shared Function Latin1(bytes As Byte()) As String
        ' Code page 28591 is ISO-8859-1, which maps each byte to the character with the same code
        ' in both directions.
        Return Text.Encoding.GetEncoding(28591).GetString(bytes)
    End Function

    Private Shared Function Zeros(count As Integer) As String
        Return New String(ChrW(0), count)
    End Function

    'an ID3v2.3 text frame as WriteID3 and GetInfo lay it out
    Private Shared Function Frame(id As String, text As String) As String
        ' The size field is three zeros plus one byte, so text must stay under 255 characters; the
        ' +1 counts the zero encoding byte that follows the two flag bytes, so "Title" gets size
        ' 6.
        Return id & Zeros(3) & ChrW(text.Length + 1) & Zeros(3) & text
    End Function

    Private Shared Function Picture(format As ImageFormat) As Byte()
        Using bmp As New Bitmap(8, 8), ms As New MemoryStream
            bmp.Save(ms, format)
            Return ms.ToArray()
        End Using
    End Function

    'checks header, audio and trailer of a written file and gives back its tag
    Private Shared Function ReadTagged(mp3 As String, trailer As String) As String
        Dim bytes As Byte() = File.ReadAllBytes(mp3)
        ' Element 5 of GetInfo is the tag size after the 10-byte header.
        Dim size As Integer = GetInfo(mp3)(5)
        Assert.Equal(size + 10 + Audio.Length + 128, bytes.Length)
        Assert.Equal(Audio, bytes.Skip(size + 10).Take(Audio.Length).ToArray())
        Assert.Equal(trailer, Latin1(bytes.Skip(bytes.Length - 128).ToArray()))
        Dim tag As String = Latin1(bytes.Take(size + 10).ToArray())
        ' Version byte 3 and revision 0 mark ID3v2.3.
        Assert.StartsWith("ID3" & ChrW(3) & ChrW(0), tag)
        Return tag
    End Function

    Private Shared Function Trailer(title As String, artist As String, album As String, genre As Integer) As String
        ' ID3v1 layout: "TAG", three 30-byte fields, 34 zeros for year and comment, then the genre
        ' byte, which makes 3+90+34+1 = 128 bytes; PadRight never truncates, so longer strings
        ' would break the length.
        Return "TAG" & title.PadRight(30, ChrW(0)) & artist.PadRight(30, ChrW(0)) & album.PadRight(30, ChrW(0)) & Zeros(34) & ChrW(genre)
    End Function

    ''' <summary>
    ''' Size 21 is the encoding byte 1 plus the FF FE byte order mark plus 18 bytes of UTF-16LE
    ''' "Audiobook" with its terminator.
    ''' </summary>
    Private Shared ReadOnly Audiobook As String = "TCON" & Zeros(3) & ChrW(21) & Zeros(2) & ChrW(1) & ChrW(255) & ChrW(254) & String.Join(ChrW(0), "Audiobook".ToCharArray()) & ChrW(0)

    <Fact>
    Public Sub WriteID3_WritesFramesAudioAndTrailer_AndReplacesAnOldTag()
        Dim mp3 As String = NewMp3()
        Dim cover As Byte() = Picture(ImageFormat.Jpeg)

        WriteID3(mp3, New Object() {"Artist", "Title", "Album", cover, True, Nothing, 3})
        Dim tag As String = ReadTagged(mp3, Trailer("Title", "Artist", "Album", 101))
        For Each expected In {Frame("TPE1", "Artist"), Frame("TPE2", "Artist"), Frame("TIT2", "Title"), Frame("TALB", "Album"), Frame("TRCK", "3"), Audiobook,
                              "APIC" & Zeros(2) & ChrW((cover.Length + 14) \ 256) & ChrW((cover.Length + 14) Mod 256) & Zeros(3) & "image/jpeg" & ChrW(0) & ChrW(3) & ChrW(0) & Latin1(cover)}
            Assert.Contains(expected, tag)
        Next
        Dim info = GetInfo(mp3)
        Assert.Equal({"Artist", "Title", "Album"}, {info(0), info(1), info(2)})
        Assert.Equal(cover, info(3))

        ' Rewriting without audiobook or cover must drop the old frames, and the trailer genre
        ' becomes 255.
        WriteID3(mp3, New Object() {"Other", "Name", "Disc", Nothing, False, Nothing, 0})
        tag = ReadTagged(mp3, Trailer("Name", "Other", "Disc", 255))
        Assert.DoesNotContain("TCON", tag)
        Assert.DoesNotContain("APIC", tag)
        info = GetInfo(mp3)
        Assert.Equal({"Other", "Name", "Disc"}, {info(0), info(1), info(2)})

        ' An array shorter than seven elements makes WriteID3 throw.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() WriteID3(mp3, New Object() {"Other", "Name", "Disc", Nothing, False, Nothing}))
    End Sub

    <Fact>
    Public Sub WriteID3_AudiobookAloneKeepsTheHeader()
        Dim mp3 As String = NewMp3()

        WriteID3(mp3, New Object() {"", "", "", Nothing, True, Nothing, 0})

        ' With empty texts no frame comes before TCON, so it starts right after the 10-byte
        ' header.
        Assert.StartsWith(Audiobook, ReadTagged(mp3, Trailer("", "", "", 101)).Substring(10))
    End Sub

    'an ID3v2.3 file built byte by byte: text frames, then an APIC frame that claims apicSize bytes
    Private Shared Function BuiltMp3(png As Byte(), apicSize As Integer) As String
        ' The APIC payload is 18 bytes plus the PNG: encoding byte, "image/png", terminator, type
        ' 3, "front", terminator; the 20 trailing zeros act as padding.
        Dim frames As String = Frame("TPE1", "Singer") & Frame("TIT2", "Song") & Frame("TALB", "Record") &
            "APIC" & Zeros(2) & ChrW(apicSize \ 256) & ChrW(apicSize Mod 256) & Zeros(3) & "image/png" & ChrW(0) & ChrW(3) & "front" & ChrW(0) & Latin1(png) & Zeros(20)
        ' The size is written as two 7-bit syncsafe bytes, so this holds only while frames stay
        ' below 16384 bytes.
        Dim header As String = "ID3" & ChrW(3) & Zeros(4) & ChrW(frames.Length \ 128) & ChrW(frames.Length Mod 128)
        Dim mp3 As String = NewMp3()
        File.WriteAllBytes(mp3, Text.Encoding.GetEncoding(28591).GetBytes(header & frames).Concat(Audio).ToArray())
        Return mp3
    End Function

    <Fact>
    Public Sub GetInfo_ReadsABuiltTag()
        Dim png As Byte() = Picture(ImageFormat.Png)

        Dim mp3 As String = BuiltMp3(png, png.Length + 18)
        Dim info = GetInfo(mp3)

        Assert.Equal({"Singer", "Song", "Record"}, {info(0), info(1), info(2)})
        Assert.Equal(png, info(3))
        ' The reported size includes the padding, since it covers everything between the header
        ' and the audio.
        Assert.Equal(New FileInfo(mp3).Length - 10 - Audio.Length, info(5))
    End Sub

    <Fact>
    Public Sub GetInfo_GivesNothingForMissingUntaggedOrBrokenFiles()
        Assert.Null(GetInfo(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".mp3")))
        Assert.Null(GetInfo(NewMp3()))
        Dim png As Byte() = Picture(ImageFormat.Png)
        ' A declared APIC size 182 bytes past the padding runs off the end of the tag.
        Assert.Null(GetInfo(BuiltMp3(png, png.Length + 200)))
    End Sub

    <Fact>
    Public Sub RemoveID3_RestoresTheOriginalAudio()
        Dim mp3 As String = NewMp3()
        ' An untagged file must come out byte for byte unchanged.
        RemoveID3(mp3)
        Assert.Equal(Audio, File.ReadAllBytes(mp3))

        WriteID3(mp3, New Object() {"Artist", "STAGE", "Album", Picture(ImageFormat.Jpeg), False, Nothing, 1})
        RemoveID3(mp3)
        Assert.Equal(Audio, File.ReadAllBytes(mp3))
    End Sub

    <Fact>
    Public Sub GetStreamFromPicture_GivesAJpegOf500Pixels()
        ' 800x400 scales to 500x250, because the longer side becomes 500 and the aspect ratio is
        ' kept.
        Using picture = Image.FromStream(GetStreamFromPicture(New Bitmap(800, 400)))
            Assert.Equal(ImageFormat.Jpeg, picture.RawFormat)
            Assert.Equal(New Size(500, 250), picture.Size)
        End Using
    End Sub

    <Fact>
    Public Sub ChangeImageDimensions_FitsThePictureInTheBox()
        ' The factor is min(100/800, 100/400) = 0.125, so the result is 100x50.
        Assert.Equal(New Size(100, 50), ChangeImageDimensions(New Bitmap(800, 400), 100, 100).Size)
        Assert.Null(ChangeImageDimensions(Nothing, 100, 100))
    End Sub

    Private Shared Function Difference(a As Bitmap, b As Bitmap) As Long
        For x = 0 To a.Width - 1
            For y = 0 To a.Height - 1
                ' CInt turns the subtraction into Integer arithmetic, because Byte minus Byte
                ' would overflow when the result is negative; the function name accumulates the
                ' total from 0.
                Difference += Math.Abs(CInt(a.GetPixel(x, y).G) - b.GetPixel(x, y).G)
            Next
        Next
    End Function

    <Fact>
    Public Sub SetQuality_LowerQualityLosesMore()
        ' Random colours leave JPEG nothing smooth to compress, so losses grow clearly as the
        ' quality falls.
        Dim noise As New Bitmap(64, 64)
        Dim rnd As New Random(3)
        For x = 0 To 63
            For y = 0 To 63
                noise.SetPixel(x, y, Color.FromArgb(rnd.Next(256), rnd.Next(256), rnd.Next(256)))
            Next
        Next

        Dim low As Bitmap = SetQuality(noise, 10)
        Assert.Equal(ImageFormat.Jpeg, low.RawFormat)
        Assert.True(Difference(noise, low) > Difference(noise, SetQuality(noise, 95)))
    End Sub

End Class
