''' <summary>
''' Command-line front end that can write an ID3 tag into an MP3 file and then reads the tag back
''' and prints it. A picture path is first turned into image bytes by GetStreamFromPicture. If
''' GetInfo returns Nothing, the run stops before anything is printed.
''' </summary>
Module Program

    'Example.exe FILE.mp3 [ARTIST TITLE ALBUM [PICTURE]]: writes the tag when given, then prints it
    Sub Main(args As String())
        If args.Length <> 1 And args.Length <> 4 And args.Length <> 5 Then
            Console.WriteLine("usage: Example.exe FILE.mp3 [ARTIST TITLE ALBUM [PICTURE]]")
            Return
        End If

        If args.Length > 1 Then
            Dim cover As Byte() = Nothing
            If args.Length = 5 Then cover = GetStreamFromPicture(Image.FromFile(args(4))).ToArray()
            ' The array order is artist, title, album, cover, audiobook flag, Nothing, track
            ' number; False leaves out the Audiobook genre frame.
            WriteID3(args(0), New Object() {args(1), args(2), args(3), cover, False, Nothing, 0})
        End If

        Dim info = GetInfo(args(0))
        If info Is Nothing Then
            Console.WriteLine(args(0) & " has no ID3 tag")
            Return
        End If
        Console.WriteLine("Artist: " & info(0))
        Console.WriteLine("Title: " & info(1))
        Console.WriteLine("Album: " & info(2))
        Console.WriteLine("Cover: " & If(info(3) Is Nothing, 0, info(3).Length) & " bytes")
        ' The size counts the tag without its 10-byte header.
        Console.WriteLine("Tag size: " & info(5) & " bytes")
    End Sub

End Module
