' Example of the ID3Info library:
'   ID3Example FILE ARTIST ALBUM COVER_IMAGE   tags FILE with a prepared cover, then prints what is read back
'   ID3Example FILE                            prints the tag of FILE
'   ID3Example --remove FILE                   removes the tag of FILE
Module Program

    Function Main(args As String()) As Integer

        If args.Length = 2 AndAlso args(0) = "--remove" Then
            RemoveID3(args(1))
            Console.WriteLine("Removed the ID3 tag of " & args(1))
            Return 0
        End If

        If args.Length = 4 Then
            Dim cover As Bitmap = SetQuality(SetColorDepth(SetResolution(ReduceLongestDimension(New Bitmap(args(3))))), 90)
            Dim stream As New MemoryStream
            cover.Save(stream, ImageFormat.Jpeg)
            WriteID3(args(0), New Object() {args(1), Nothing, args(2), stream.ToArray()})
        ElseIf args.Length <> 1 Then
            Console.WriteLine("usage: ID3Example FILE [ARTIST ALBUM COVER_IMAGE] | --remove FILE")
            Return 2
        End If

        Dim info = GetInfo(args(0))
        If info Is Nothing Then
            Console.WriteLine(args(0) & " has no ID3 tag")
            Return 1
        End If
        Console.WriteLine("Artist: " & info(0))
        Console.WriteLine("Title:  " & info(1))
        Console.WriteLine("Album:  " & info(2))
        Console.WriteLine("Cover:  " & If(info(3) Is Nothing, 0, info(3).Length) & " bytes")
        Return 0

    End Function

End Module
