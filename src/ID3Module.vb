Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>
''' Reads, strips and rewrites ID3 tags in MP3 files by working on raw bytes, and prepares cover
''' images for embedding. GetInfo parses the ID3v2 header and a few frames into an Object array
''' whose index 5 holds the tag size. RemoveID3 uses that size to cut the tag off the front of the
''' file and then looks for an ID3v1 "TAG" block near the end. WriteID3 always calls RemoveID3
''' first, builds a fresh ID3v2.3 tag in memory, puts it with padding in front of the stripped
''' audio, appends a 128-byte ID3v1 block and overwrites the file. CBin and ConvertBinaryToDecimal
''' carry the size conversions through strings of "0" and "1" characters, and the image helpers
''' chain resizing, resolution and JPEG re-encoding for GetStreamFromPicture.
''' </summary>
Public Module ID3Module



    ''' <summary>
    ''' Removes an existing tag by rewriting the file without it. Nothing changes when GetInfo
    ''' returns Nothing (missing file, no leading "ID3", or a parse failure) or reports a size of
    ''' zero, so a file with only a trailing ID3v1 block keeps it.
    ''' </summary>
    Public Sub RemoveID3(ByVal mp3filein As String)
        Dim data() As Byte
        Dim thisinfo = GetInfo(mp3filein)
        Dim thisFile As New FileInfo(mp3filein)
        Dim ts As FileStream = Nothing

        If Not IsNothing(thisinfo) Then
            If thisinfo(5) > 0 Then

                ' Sized to the 10-byte header plus the tag body, so the first Read consumes
                ' exactly the tag and leaves the stream positioned at the audio.
                ReDim data(thisinfo(5) + 9)

                ts = File.Open(thisFile.FullName, FileMode.Open)
                Try
                    ts.Read(data, 0, thisinfo(5) + 10)

                    ' Reallocated to hold everything after the tag: file length minus tag size
                    ' minus 10 elements. For a 1000-byte file with tag size 200, the first read
                    ' takes 210 bytes and this array gets 790.
                    ReDim data(thisFile.Length - thisinfo(5) - 11)


                    ts.Read(data, 0, thisFile.Length - thisinfo(5) - 10)
                Finally
                    ts.Close()
                End Try

                ' An ID3v1 block is the last 128 bytes, so its "TAG" would start at upper bound
                ' minus 127; the loop starts there and walks back 24 positions. With 790 bytes, i
                ' runs from 662 down to 639, and a match at 662 trims the array to 662 bytes.
                For i = data.GetUpperBound(0) - 127 To data.GetUpperBound(0) - 150 Step -1
                    If Chr(data(i)) = "T" And Chr(data(i + 1)) = "A" And Chr(data(i + 2)) = "G" Then
                        ReDim Preserve data(i - 1)
                        Exit For
                    End If
                Next


                ' Overwrites the original file in place; the stream was closed above, so the file
                ' is no longer held open.
                File.WriteAllBytes(thisFile.FullName, data)

            End If
        End If
    End Sub

    ''' <summary>
    ''' songStuff is read by index: 0 artist, 1 title, 2 album, 3 picture bytes (labelled
    ''' image/jpeg), 4 audiobook flag, 6 track number. Any exception is rethrown unchanged, possibly
    ''' after RemoveID3 has already rewritten the file.
    ''' </summary>
    Public Sub WriteID3(ByVal mp3FileIn As String, ByVal songStuff() As Object)
        Dim data() As Byte

        Dim bstrA As String = Nothing
        Dim bstrB As String = Nothing
        Dim bstrC As String = Nothing
        Dim bstrD As String = Nothing

        Dim i, startbyte As Integer

        Dim thisFile As New FileInfo(mp3FileIn)
        Dim ts As FileStream = Nothing


        'first see if an ID3 exists and remove it

        RemoveID3(mp3FileIn)

        Try
            'create basic ID Tag


            ReDim data(9)

            ' The 10-byte header holds "ID3" and major version 3 (the string "3" converts to the
            ' byte 3). Revision and flags are left at 0. The four size bytes get placeholders here
            ' and are overwritten at the end, once the final length is known.
            data(0) = Asc("I")
            data(1) = Asc("D")
            data(2) = Asc("3")
            data(3) = "3"
            data(6) = Asc("9")
            data(7) = Asc("9")
            data(8) = Asc("9")
            data(9) = Asc("9")

            'album
            Dim thisAlbum As String = songStuff(2)
            If thisAlbum <> "" Then
                ' Each text frame is a 10-byte header (four-character ID, 4-byte big-endian size,
                ' two zero flag bytes), then an encoding byte left at 0, then one byte per
                ' character. The size counts the encoding byte, hence length + 1: for album "Abc",
                ' CBin gives 0,0,0,4 and the array grows by 14 bytes.
                CBin(Len(thisAlbum) + 1, bstrA, bstrB, bstrC, bstrD)
                startbyte = UBound(data) + 1
                ReDim Preserve data(UBound(data) + 11 + Len(thisAlbum))
                data(startbyte) = Asc("T")
                data(startbyte + 1) = Asc("A")
                data(startbyte + 2) = Asc("L")
                data(startbyte + 3) = Asc("B")
                ' bstrA..bstrD are decimal strings from CBin; assigning them to Byte elements
                ' converts them back to numbers.
                data(startbyte + 4) = bstrA
                data(startbyte + 5) = bstrB
                data(startbyte + 6) = bstrC
                data(startbyte + 7) = bstrD

                ' Moves past the 10-byte header and the zero encoding byte to where the text
                ' begins.
                startbyte = startbyte + 11

                For i = 1 To Len(thisAlbum)
                    data(startbyte) = Asc(Mid(thisAlbum, i, 1))
                    startbyte = startbyte + 1
                Next
            End If

            'artist
            Dim thisArtist As String = songStuff(0)
            If thisArtist <> "" Then
                CBin(Len(thisArtist) + 1, bstrA, bstrB, bstrC, bstrD)
                startbyte = UBound(data) + 1
                ReDim Preserve data(UBound(data) + 11 + Len(thisArtist))
                data(startbyte) = Asc("T")
                data(startbyte + 1) = Asc("P")
                data(startbyte + 2) = Asc("E")
                data(startbyte + 3) = Asc("1")
                data(startbyte + 4) = bstrA
                data(startbyte + 5) = bstrB
                data(startbyte + 6) = bstrC
                data(startbyte + 7) = bstrD

                startbyte = startbyte + 11

                For i = 1 To Len(thisArtist)
                    data(startbyte) = Asc(Mid(thisArtist, i, 1))
                    startbyte = startbyte + 1
                Next
            End If

            'albumArtist
            Dim thisAlbumArtist As String = songStuff(0)
            ' Like the artist frame above, this TPE2 frame is filled from songStuff(0).
            If thisAlbumArtist <> "" Then
                CBin(Len(thisAlbumArtist) + 1, bstrA, bstrB, bstrC, bstrD)
                startbyte = UBound(data) + 1
                ReDim Preserve data(UBound(data) + 11 + Len(thisAlbumArtist))
                data(startbyte) = Asc("T")
                data(startbyte + 1) = Asc("P")
                data(startbyte + 2) = Asc("E")
                data(startbyte + 3) = Asc("2")
                data(startbyte + 4) = bstrA
                data(startbyte + 5) = bstrB
                data(startbyte + 6) = bstrC
                data(startbyte + 7) = bstrD

                startbyte = startbyte + 11

                For i = 1 To Len(thisAlbumArtist)
                    data(startbyte) = Asc(Mid(thisAlbumArtist, i, 1))
                    startbyte = startbyte + 1
                Next
            End If

            'song Title
            Dim thisSongTitle As String = songStuff(1)
            If thisSongTitle <> "" Then
                CBin(Len(thisSongTitle) + 1, bstrA, bstrB, bstrC, bstrD)
                startbyte = UBound(data) + 1
                ReDim Preserve data(UBound(data) + 11 + Len(thisSongTitle))
                data(startbyte) = Asc("T")
                data(startbyte + 1) = Asc("I")
                data(startbyte + 2) = Asc("T")
                data(startbyte + 3) = Asc("2")
                data(startbyte + 4) = bstrA
                data(startbyte + 5) = bstrB
                data(startbyte + 6) = bstrC
                data(startbyte + 7) = bstrD

                startbyte = startbyte + 11

                For i = 1 To Len(thisSongTitle)
                    data(startbyte) = Asc(Mid(thisSongTitle, i, 1))
                    startbyte = startbyte + 1
                Next
            End If

            'Track Number

            Dim trknum As Integer = songStuff(6)
            ' A zero track number writes no frame. Otherwise the number's trimmed decimal text is
            ' written, so track 7 becomes the single character "7" with size 2.
            If songStuff(6) <> 0 Then

                CBin(Len(Trim(songStuff(6))) + 1, bstrA, bstrB, bstrC, bstrD)
                startbyte = UBound(data) + 1
                ReDim Preserve data(UBound(data) + 11 + Len(Trim(songStuff(6))))
                data(startbyte) = Asc("T")
                data(startbyte + 1) = Asc("R")
                data(startbyte + 2) = Asc("C")
                data(startbyte + 3) = Asc("K")
                data(startbyte + 4) = bstrA
                data(startbyte + 5) = bstrB
                data(startbyte + 6) = bstrC
                data(startbyte + 7) = bstrD
                startbyte = startbyte + 11

                For i = 1 To Len(Trim(songStuff(6)))
                    data(startbyte) = Asc(Mid(Trim(songStuff(6)), i, 1))
                    startbyte = startbyte + 1
                Next

            End If

            'content type (audiobook)

            If songStuff.GetUpperBound(0) >= 4 Then
                ' The TCON frame is built by hand as 31 bytes, with size 21 in the last size byte.
                ' Its content is encoding byte 1, the byte-order mark 255, 254, and "Audiobook" as
                ' UTF-16 little-endian, with letters at odd offsets and zero high bytes left by
                ' ReDim: 1 + 2 + 18 = 21.
                If CBool(songStuff(4)) Then
                    startbyte = UBound(data) + 1
                    ReDim Preserve data(UBound(data) + 34 - 3)
                    data(startbyte) = Asc("T")
                    data(startbyte + 1) = Asc("C")
                    data(startbyte + 2) = Asc("O")
                    data(startbyte + 3) = Asc("N")
                    data(startbyte + 7) = 21
                    data(startbyte + 10) = 1
                    data(startbyte + 11) = 255
                    data(startbyte + 12) = 254
                    data(startbyte + 13) = Asc("A")
                    data(startbyte + 15) = Asc("u")
                    data(startbyte + 17) = Asc("d")
                    data(startbyte + 19) = Asc("i")
                    data(startbyte + 21) = Asc("o")
                    data(startbyte + 23) = Asc("b")
                    data(startbyte + 25) = Asc("o")
                    data(startbyte + 27) = Asc("o")
                    data(startbyte + 29) = Asc("k")
                End If
            End If

            'Now the picture
            If Not IsNothing(songStuff(3)) Then
                startbyte = UBound(data) + 1

                'calculate length
                CBin(songStuff(3).Length + 14, bstrA, bstrB, bstrC, bstrD)
                ReDim Preserve data(UBound(data) + 24 + songStuff(3).Length)


                data(startbyte) = Asc("A")
                data(startbyte + 1) = Asc("P")
                data(startbyte + 2) = Asc("I")
                data(startbyte + 3) = Asc("C")
                data(startbyte + 4) = bstrA
                data(startbyte + 5) = bstrB
                data(startbyte + 6) = bstrC
                data(startbyte + 7) = bstrD

                startbyte = startbyte + 11

                'mime jpeg
                For i = 1 To Len("image/jpeg")
                    data(startbyte) = Asc(Mid("image/jpeg", i, 1))
                    startbyte = startbyte + 1
                Next

                ' startbyte sits on the mime terminator, so +1 is the picture-type byte, set to 3
                ' (the "03" entry in PicType). Adding 3 then skips the terminator, the type byte
                ' and the description terminator.
                data(startbyte + 1) = 3

                startbyte = startbyte + 3

                Dim imgBytes() As Byte

                imgBytes = songStuff(3)

                ' The image fills the array exactly to its end, since 24 + image length bytes were
                ' added for this frame.
                imgBytes.CopyTo(data, startbyte)

            End If


            'close out
            ReDim Preserve data(data.Length + 2048)

            ' The tag size excludes the 10-byte header and is stored as four 7-bit groups with the
            ' top bit clear, taken from characters 5–32 of CBin's 32-character string. A size of
            ' 300 (2 × 128 + 44) gives bytes 0, 0, 2, 44.
            Dim tbstring As String = CBin(data.Length - 10, bstrA, bstrB, bstrC, bstrD)
            data(6) = ConvertBinaryToDecimal("0" & Mid(tbstring, 5, 7))
            data(7) = ConvertBinaryToDecimal("0" & Mid(tbstring, 12, 7))
            data(8) = ConvertBinaryToDecimal("0" & Mid(tbstring, 19, 7))
            data(9) = ConvertBinaryToDecimal("0" & Mid(tbstring, 26))

            'ok now save to temp and append original


            Dim dataFromSong(thisFile.Length - 1) As Byte


            ' Reads the file as RemoveID3 left it; these bytes follow the new tag and its padding.
            ts = File.Open(thisFile.FullName, FileMode.Open)

            ts.Read(dataFromSong, 0, thisFile.Length)
            ts.Close()


            'combine the arrays
            Dim thisstartbyte As Integer


            ' The copy starts at the old length, so the padding stays between the frames and the
            ' audio, and the array grows by exactly the song's length.
            thisstartbyte = data.Length
            ReDim Preserve data(data.Length + dataFromSong.Length - 1)


            dataFromSong.CopyTo(data, thisstartbyte)


            'add ID3 Ender
            startbyte = UBound(data) + 1

            ' Adds 128 bytes for the ID3v1 block: "TAG" (3), title, artist and album in 30-byte
            ' fields (90), year and comment skipped (34) and one genre byte. Text shorter than 30
            ' leaves its field zero-filled.
            ReDim Preserve data(data.Length + 127)

            data(startbyte) = Asc("T")
            data(startbyte + 1) = Asc("A")
            data(startbyte + 2) = Asc("G")

            startbyte = startbyte + 3

            'title
            If Not IsNothing(thisSongTitle) Then
                ' Longer values are cut to 30 characters so each field stays in its slot; a
                ' Nothing value skips the full 30 bytes.
                If thisSongTitle.Length > 30 Then thisSongTitle = Mid(thisSongTitle, 1, 30)
                For i = 1 To Len(thisSongTitle)
                    data(startbyte) = Asc(Mid(thisSongTitle, i, 1))
                    startbyte = startbyte + 1
                Next
                startbyte = startbyte + (30 - thisSongTitle.Length)
            Else
                startbyte = startbyte + 30
            End If

            'artist
            If Not IsNothing(thisArtist) Then
                If thisArtist.Length > 30 Then thisArtist = Mid(thisArtist, 1, 30)
                For i = 1 To Len(thisArtist)
                    data(startbyte) = Asc(Mid(thisArtist, i, 1))
                    startbyte = startbyte + 1
                Next
                startbyte = startbyte + (30 - thisArtist.Length)
            Else
                startbyte = startbyte + 30
            End If

            'album
            If Not IsNothing(thisAlbum) Then
                If thisAlbum.Length > 30 Then thisAlbum = Mid(thisAlbum, 1, 30)
                For i = 1 To Len(thisAlbum)
                    data(startbyte) = Asc(Mid(thisAlbum, i, 1))
                    startbyte = startbyte + 1
                Next
                startbyte = startbyte + (30 - thisAlbum.Length)
            Else
                startbyte = startbyte + 30
            End If


            'year
            startbyte = startbyte + 34

            'genre


            If songStuff.GetUpperBound(0) >= 4 Then
                ' Genre byte: the audiobook flag writes the character code of "e", otherwise 255,
                ' which is also used when songStuff has fewer than five entries.
                If CBool(songStuff(4)) Then
                    data(startbyte) = Asc("e")
                Else
                    data(startbyte) = 255
                End If
            Else
                data(startbyte) = 255
            End If


            Try

                'write to mp3
                File.WriteAllBytes(thisFile.FullName, data)
                ' FileClose with no arguments closes files opened through VB's FileOpen;
                ' WriteAllBytes has already released its own handle.
                FileClose()

            Catch ex As Exception
                Throw
            End Try

        Catch ex As Exception
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Builds a binary string for Number and pads it to 32 characters; the four 8-bit groups come
    ''' back through the ByRef arguments as decimal strings, most significant first. Wert doubles
    ''' until it exceeds Number, then halves down to 1, emitting one digit per step, so the leading
    ''' digit is 0. For 4, Wert reaches 8 and gives "0100", so strD is "4" and the others "0".
    ''' Exceptions are swallowed.
    ''' </summary>
    Private Function CBin(ByVal Number As Integer, ByRef strA As String, ByRef strB As String, ByRef strC As String, ByRef strD As String) As String
        Dim BinStr As String = Nothing

        Try
            Dim Wert As Object = 1

            While Wert <= Number
                Wert = Wert * 2
            End While

            While Wert >= 1
                If Number >= Wert Then
                    BinStr = BinStr & "1"
                    Number = Number - Wert
                Else
                    BinStr = BinStr & "0"
                End If
                Wert = Wert / 2
            End While

            'fill up a 32 byte
            For i = 1 To 32 - Len(BinStr)
                BinStr = "0" & BinStr
            Next

            'now convert to 4 8 byte values

            strA = ConvertBinaryToDecimal(Format(Int(Mid(BinStr, 1, 8)), "00000000"))
            strB = ConvertBinaryToDecimal(Format(Int(Mid(BinStr, 9, 8)), "00000000"))
            strC = ConvertBinaryToDecimal(Format(Int(Mid(BinStr, 17, 8)), "00000000"))
            strD = ConvertBinaryToDecimal(Format(Int(Mid(BinStr, 25)), "00000000"))
        Catch ex As Exception
        End Try

        Return BinStr
    End Function
    ''' <summary>
    ''' Reads the string right to left, adding each digit's Val times 2 to the power of its
    ''' position, accumulated as Decimal; "0101" gives 5. An empty string returns Nothing, and an
    ''' exception returns the sum built so far.
    ''' </summary>
    Private Function ConvertBinaryToDecimal(ByVal BinaryString As String) As Object
        Dim Ziffer As Integer
        Dim intNumeric As Object

        Try
            intNumeric = Nothing

            For Ziffer = 0 To Len(BinaryString) - 1
                intNumeric = CDec(intNumeric) + Val(Mid(BinaryString, Len(BinaryString) - Ziffer, 1)) * Math.Pow(2, Ziffer)
            Next Ziffer
        Catch ex As Exception
        End Try

        Return intNumeric
    End Function
    ''' <summary>
    ''' Returns a 7-element Object array (0 artist, 1 title, 2 album, 3 picture bytes, 5 tag size)
    ''' or Nothing. Nothing comes back when the file is missing, when it does not begin with "ID3",
    ''' or when any step throws, including an APIC length beyond the tag. Indexes 4 and 6 are never
    ''' filled here.
    ''' </summary>
    Public Function GetInfo(ByVal strFileIn As String) As Object

        Dim thisId3(6) As Object
        'ARTIST
        'TITLE
        'ALBUM
        'Cover Picture
        'size of the tag (index 5)

        Dim i As Integer

        Dim fs As FileStream = Nothing

        Dim id3detail(9) As Byte

        Dim ThisCode As String

        'register the codec to do unicode conversion
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        GetInfo = Nothing


        Try
            Dim thisFile As New FileInfo(strFileIn)

            'open file


            If thisFile.Exists Then
                fs = File.Open(strFileIn, FileMode.Open, FileAccess.Read)
            Else
                GetInfo = Nothing
                Exit Function
            End If


            'load the first 3 bytes of the file
            Dim thisStuff(2) As Byte

            fs.Read(thisStuff, 0, 3)

            If Chr(thisStuff(0)) <> "I" Or Chr(thisStuff(1)) <> "D" Or Chr(thisStuff(2)) <> "3" Then
                fs.Close()
                GetInfo = Nothing
                Exit Function
            End If

            'good we have an ID3
            id3detail(0) = Asc("I")
            id3detail(1) = Asc("D")
            id3detail(2) = Asc("3")

            fs.Read(id3detail, 3, 7)

            'SizeOf ID3 Tag
            Dim ThisSizeOf As Integer = ConvertBinaryToDecimal(Mid(Convert.ToString(id3detail(6), 2).PadLeft(8, "0"), 2) & Mid(Convert.ToString(id3detail(7), 2).PadLeft(8, "0"), 2) & Mid(Convert.ToString(id3detail(8), 2).PadLeft(8, "0"), 2) & Mid(Convert.ToString(id3detail(9), 2).PadLeft(8, "0"), 2))
            thisId3(5) = ThisSizeOf
            'Sequence ID3 tag (minus id 3 identifier)

            Dim bytesInTag As Integer = CInt(Math.Min(CLng(ThisSizeOf), Math.Max(thisFile.Length - 10, 0L)))
            ' The buffer keeps the header at indexes 0–9 and has one element beyond the tag body,
            ' which stays 0.
            ReDim Preserve id3detail(bytesInTag + 10)
            fs.Read(id3detail, 10, bytesInTag)
            fs.Close()

            ThisCode = "    "

            ' ThisCode is a four-character sliding window; at index i it holds bytes i-3..i. On a
            ' match, the size bytes are at i+1..i+4 and the content starts at i+7, after two flag
            ' bytes. Every byte position is tested, including positions inside frame contents.
            For i = 10 To UBound(id3detail)

                ThisCode = Mid(ThisCode, 2) & Chr(id3detail(i))

                If ThisCode = "TPE1" Then
                    'get the length of the artist string
                    Dim sizeOfArtist As Integer = ConvertBinaryToDecimal(Mid(Convert.ToString(id3detail(i + 1), 2).PadLeft(8, "0"), 2) & Mid(Convert.ToString(id3detail(i + 2), 2).PadLeft(8, "0"), 2) & Mid(Convert.ToString(id3detail(i + 3), 2).PadLeft(8, "0"), 2) & Mid(Convert.ToString(id3detail(i + 4), 2).PadLeft(8, "0"), 2))
                    ' The range covers the encoding byte and the text. Only printable ASCII 32–126
                    ' is kept, so the encoding byte, a byte-order mark and the zero bytes of
                    ' UTF-16 text drop out. A repeated frame appends to the same entry, because +=
                    ' extends the existing value.
                    For intMX = i + 7 To i + 7 + sizeOfArtist - 1
                        'track down weird characters
                        If id3detail(intMX) <> 0 And id3detail(intMX) > 31 And id3detail(intMX) < 127 Then
                            thisId3(0) += Chr(id3detail(intMX))
                        End If
                    Next
                    thisId3(0) = Replace(thisId3(0), Chr(0), "")
                ElseIf ThisCode = "TIT2" Then
                    'Title of Song
                    Dim sizeOfSongTitle As Integer = ConvertBinaryToDecimal(Convert.ToString(id3detail(i + 1), 2).PadLeft(8, "0") & Convert.ToString(id3detail(i + 2), 2).PadLeft(8, "0") & Convert.ToString(id3detail(i + 3), 2).PadLeft(8, "0") & Convert.ToString(id3detail(i + 4), 2).PadLeft(8, "0"))

                    For intMX = i + 7 To i + 7 + sizeOfSongTitle - 1
                        If id3detail(intMX) > 31 And id3detail(intMX) < 127 Then
                            thisId3(1) += Chr(id3detail(intMX))
                        End If
                    Next
                    thisId3(1) = Replace(thisId3(1), Chr(0), "")
                ElseIf ThisCode = "TALB" Then
                    'Album of Song
                    Dim sizeOfAlbum As Integer = ConvertBinaryToDecimal(Convert.ToString(id3detail(i + 1), 2).PadLeft(8, "0") & Convert.ToString(id3detail(i + 2), 2).PadLeft(8, "0") & Convert.ToString(id3detail(i + 3), 2).PadLeft(8, "0") & Convert.ToString(id3detail(i + 4), 2).PadLeft(8, "0"))
                    For intMX = i + 7 To i + 7 + sizeOfAlbum - 1
                        If id3detail(intMX) <> 0 And id3detail(intMX) > 31 And id3detail(intMX) < 127 Then
                            thisId3(2) += Chr(id3detail(intMX))
                        End If
                    Next
                    thisId3(2) = Replace(thisId3(2), Chr(0), "")
                ElseIf ThisCode = "APIC" Then
                    'Image of Song(Not Recieving Image Size)
                    Dim idOfImage As Integer = i - 3
                    Dim sizeOfImage As Integer = ConvertBinaryToDecimal(Convert.ToString(id3detail(i + 1), 2).PadLeft(8, "0") & Convert.ToString(id3detail(i + 2), 2).PadLeft(8, "0") & Convert.ToString(id3detail(i + 3), 2).PadLeft(8, "0") & Convert.ToString(id3detail(i + 4), 2).PadLeft(8, "0"))
                    ' i+7 is the encoding byte, so reading starts at the mime type, which runs up
                    ' to its zero terminator.
                    Dim startPictureCount As Integer = i + 8
                    Dim textBuffer As String = Nothing
                    Do Until id3detail(startPictureCount) = 0
                        textBuffer += Chr(id3detail(startPictureCount))
                        startPictureCount += 1
                    Loop
                    startPictureCount += 1
                    ' The picture-type byte is passed as its decimal text and looked up in
                    ' PicType.
                    Dim imageType As String = PicType(id3detail(startPictureCount))
                    Dim idPictureSong As String = Nothing
                    startPictureCount += 1
                    If textBuffer = "image/jpeg" Or textBuffer = "image/jpg" Or textBuffer = "image/png" Then
                        ' For JPEG or PNG mime types, description bytes are skipped until the JPEG
                        ' start marker 255, 216 or the eight-byte PNG signature appears; printable
                        ' ones are collected. Reading past the buffer throws, which makes GetInfo
                        ' return Nothing.
                        Do Until (id3detail(startPictureCount) = 255 And id3detail(startPictureCount + 1) = 216) Or (id3detail(startPictureCount) = 137 And id3detail(startPictureCount + 1) = 80 And id3detail(startPictureCount + 2) = 78 And id3detail(startPictureCount + 3) = 71 And id3detail(startPictureCount + 4) = 13 And id3detail(startPictureCount + 5) = 10 And id3detail(startPictureCount + 6) = 26 And id3detail(startPictureCount + 7) = 10)
                            If id3detail(startPictureCount) > 31 And id3detail(startPictureCount) < 127 Then
                                idPictureSong += Chr(id3detail(startPictureCount))
                            End If
                            startPictureCount += 1
                        Loop
                    End If
                    ' This is the offset from startPictureCount to the frame's last byte, so the
                    ' array below has one more element than this value. With "A" at 100, size 1000
                    ' and the image starting at 130, it is 979, and bytes 130–1109 (980 bytes) are
                    ' copied.
                    Dim lengthOfAlbumArt As Long = sizeOfImage + idOfImage - startPictureCount + 9
                    ' A negative offset, or one reaching past the last index of id3detail, raises
                    ' InvalidDataException; the outer Catch turns this into a Nothing result.
                    If lengthOfAlbumArt < 0 OrElse startPictureCount + lengthOfAlbumArt > UBound(id3detail) Then
                        Throw New InvalidDataException("APIC frame length exceeds the tag.")
                    End If
                    ' thisStuff, the 3-byte buffer used for the header check, is reused as the
                    ' picture array.
                    ReDim thisStuff(lengthOfAlbumArt)
                    Dim counter As Integer = 0

                    For intAll As Integer = startPictureCount To startPictureCount + lengthOfAlbumArt
                        thisStuff(counter) = id3detail(intAll)
                        counter += 1
                    Next

                    thisId3(3) = thisStuff
                End If
            Next


            'closing

            fs.Close()

            GetInfo = thisId3

        Catch ex As Exception
            ' Closes the stream if it is open and ignores any error; the result stays Nothing
            ' because the array assignment above was skipped.
            Try
                If Not IsNothing(fs) Then
                    fs.Close()
                End If
            Catch
            End Try
        End Try

    End Function
    ''' <summary>
    ''' Turns an image into JPEG bytes for embedding. It copies the image, scales the longer side to
    ''' 500 pixels, sets 72 dpi, round-trips it through a 24-bit JPEG encode and saves it as JPEG.
    ''' The stream's position is left at the end of the data. Exceptions are shown in a message box,
    ''' and the result is Nothing if the failure comes before the stream is created.
    ''' </summary>
    Public Function GetStreamFromPicture(ByVal imgPicture As Image) As MemoryStream
        Dim thisStream As MemoryStream = Nothing

        Try

            Dim imgGeneric As New Bitmap(imgPicture)
            imgGeneric = ReduceLongestDimension(imgGeneric)
            imgGeneric = SetResolution(imgGeneric)
            imgGeneric = SetColorDepth(imgGeneric)


            thisStream = New MemoryStream
            imgGeneric.Save(thisStream, ImageFormat.Jpeg)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return thisStream

    End Function
    ''' <summary>
    ''' Pads the picture-type text to two characters ("3" becomes "03") and maps it to a
    ''' description; codes with no match return Nothing.
    ''' </summary>
    Private Function PicType(thisCode As String) As Object
        PicType = Nothing
        If Len(thisCode) = 1 Then
            thisCode = "0" & thisCode
        End If
        Select Case thisCode
            Case "00"
                PicType = "Other"
            Case "01"
                PicType = "32x32 pixels 'file icon' (PNG only) "
            Case "02"
                PicType = "Other file icon "
            Case "03"
                PicType = "Cover (front) "
            Case "04"
                PicType = "Cover (back)"
            Case "05"
                PicType = "Leaflet page"
            Case "06"
                PicType = "Media (e.g. lable side of CD) "
            Case "07"
                PicType = "Lead artist/lead performer/soloist"
            Case "08"
                PicType = "Artist/performer"
            Case "09"
                PicType = "Conductor "
            Case "0A"
                PicType = "Band/Orchestra"
            Case "0B"
                PicType = "Composer"
            Case "0C"
                PicType = "Lyricist/text writer"
            Case "0D"
                PicType = "Recording Location"
            Case "0E"
                PicType = "During recording"
            Case "0F"
                PicType = "During performance"
            Case "10"
                PicType = "Movie/video screen capture"
            Case "11"
                PicType = "A bright coloured fish"
            Case "12"
                PicType = "Illustration"
            Case "13"
                PicType = "Band/artist logotype"
            Case "14"
                PicType = "Publisher/Studio logotype"
        End Select
    End Function

    ''' <summary>
    ''' Both branches pick the smaller of the height and width ratios, so the image is scaled to fit
    ''' within both limits, and smaller images are enlarged. A 1000×500 image with limits 300×300
    ''' uses 0.3 and becomes 300×150. Exceptions return Nothing.
    ''' </summary>
    Public Function ChangeImageDimensions(ByVal imgIn As Bitmap, ByVal maxHeight As Integer, ByVal maxWidth As Integer) As Bitmap

        Dim newImage As Bitmap = Nothing

        Try
            Dim change As Single

            If imgIn.Height > maxHeight And imgIn.Width > maxWidth Then

                change = IIf((maxHeight / imgIn.Height) < (maxWidth / imgIn.Width), maxHeight / imgIn.Height, maxWidth / imgIn.Width)

            Else

                change = IIf((maxHeight / imgIn.Height) < (maxWidth / imgIn.Width), maxHeight / imgIn.Height, maxWidth / imgIn.Width)

            End If

            newImage = New Bitmap(imgIn, CInt(imgIn.Width * change), CInt(imgIn.Height * change))
        Catch ex As Exception
        End Try

        Return newImage



    End Function

    ''' <summary>
    ''' Returns the first codec in the GDI+ decoder list whose format GUID matches, or Nothing if
    ''' none matches.
    ''' </summary>
    Private Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo

        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageDecoders()

        Dim codec As ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Scales so the longer side becomes 500 pixels, enlarging smaller images too; a square image
    ''' uses the width. A 1000×800 image scales by 0.5 to 500×400. Exceptions return Nothing.
    ''' </summary>
    Public Function ReduceLongestDimension(ByVal imgIn As Bitmap) As Bitmap

        Dim newImage As Bitmap = Nothing

        Try
            '500 pixels

            Dim change As Single

            If imgIn.Height > imgIn.Width Then
                change = CSng(500 / imgIn.Height)
            Else
                change = CSng(500 / imgIn.Width)
            End If


            newImage = New Bitmap(imgIn, CInt(imgIn.Width * change), CInt(imgIn.Height * change))
        Catch ex As Exception
        End Try

        Return newImage

    End Function
    ''' <summary>
    ''' Encodes the bitmap as JPEG with a 24-bit color-depth parameter into memory and reloads it as
    ''' a new Bitmap. Errors are not caught here and reach GetStreamFromPicture's handler.
    ''' </summary>
    Public Function SetColorDepth(ByVal imgIn As Bitmap) As Bitmap

        Dim thisCodec As ImageCodecInfo
        Dim thisEncoder As System.Drawing.Imaging.Encoder
        Dim thisParameter As EncoderParameter
        Dim thisParameters As EncoderParameters
        Dim memory As System.IO.MemoryStream

        Dim newImage As Bitmap = Nothing


        thisCodec = GetEncoder(ImageFormat.Jpeg)
        thisEncoder = System.Drawing.Imaging.Encoder.ColorDepth
        thisParameters = New EncoderParameters(1)

        '24 bit colour depth
        thisParameter = New EncoderParameter(thisEncoder, 24L)
        thisParameters.Param(0) = thisParameter


        memory = New System.IO.MemoryStream()
        imgIn.Save(memory, thisCodec,
           thisParameters)


        ' The memory stream is not disposed, since a Bitmap built from a stream needs that stream
        ' for its lifetime.
        newImage = New Bitmap(memory)

        Return newImage

    End Function

    ''' <summary>
    ''' Performs the same round trip as SetColorDepth, but passes intQuality as the JPEG quality
    ''' parameter.
    ''' </summary>
    Public Function SetQuality(ByVal imgIn As Bitmap, ByVal intQuality As Integer) As Bitmap

        Dim thisCodec As ImageCodecInfo
        Dim thisEncoder As System.Drawing.Imaging.Encoder
        Dim thisParameter As EncoderParameter
        Dim thisParameters As EncoderParameters
        Dim memory As System.IO.MemoryStream

        Dim newImage As Bitmap = Nothing


        thisCodec = GetEncoder(ImageFormat.Jpeg)
        thisEncoder = System.Drawing.Imaging.Encoder.Quality
        'qual from 1 to 100
        thisParameter = New EncoderParameter(thisEncoder, CLng(intQuality))
        thisParameters = New EncoderParameters(1)
        thisParameters.Param(0) = thisParameter


        memory = New System.IO.MemoryStream
        imgIn.Save(memory, thisCodec,
           thisParameters)


        newImage = New Bitmap(memory)

        Return newImage

    End Function
    ''' <summary>
    ''' Changes the resolution of imgIn itself and returns that same instance; exceptions return
    ''' Nothing.
    ''' </summary>
    Public Function SetResolution(ByVal imgIn As Bitmap) As Bitmap

        Dim newImage As Bitmap = Nothing

        Try
            imgIn.SetResolution(72, 72)
            newImage = imgIn
        Catch ex As Exception
        End Try

        Return newImage

    End Function

End Module
