' Reads, strips and writes ID3 tags in MP3 files, and re-encodes or rescales bitmaps through GDI+.
' GetInfo parses the ID3v2 header and scans the tag bytes for the artist, title, album and picture
' frames, returning them in a six-slot object array whose slot 5 holds the tag size. RemoveID3
' relies on that size to cut the header and tag off the front of the file, and it also drops a
' trailing TAG block. WriteID3 calls RemoveID3 first, builds a fresh tag in memory, puts it in
' front of the remaining audio bytes, appends a 128-byte trailer and overwrites the file. CBin and
' ConvertBinaryToDecimal turn sizes into and out of binary digit strings for both the plain and
' the 7-bit-per-byte size fields.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Public Module ID3Module


    ''' <summary>
    ''' Returns Number as a 32-character string of binary digits and splits it into four big-endian
    ''' bytes, given as decimal text in strA (high) through strD (low). Number is ByVal, so the
    ''' subtraction below does not reach the caller.
    ''' </summary>
    Private Function CBin(ByVal Number As Integer, ByRef strA As String, ByRef strB As String, ByRef strC As String, ByRef strD As String) As String
        'Converts a number into a 32 digit binary
        Dim i As Integer 
        Dim Base As Object 
        Dim Temp As String 
        Dim StartB As Integer 

        Temp = Nothing
        Try
            Base = 1

            ' Finds the first power of two above Number, so the first digit emitted is always "0".
            ' For Number = 0 the loop does not run and Base stays 1.
            Do Until Base > Number

                Base = Base * 2

            Loop

            ' Base is an Object, so Base / 2 becomes a Double, and the loop ends once it falls
            ' below 1. Number = 5: Base ends at 8 and the digits come out as "0101".
            Do Until Base < 1

                If Number >= Base Then

                    Temp = Temp & "1"

                    Number = Number - Base

                Else

                    Temp = Temp & "0"

                End If

                Base = Base / 2

            Loop


            'Pad the binary number to 32 digits

            StartB = 32 - Len(Temp)

            ' Left-pads to 32 digits. If Number needs more than 32 digits, StartB is negative,
            ' this loop does nothing and Temp stays longer.
            For i = 1 To StartB

                Temp = "0" & Temp

            Next

            ' Each 8-digit slice passes through Int and Format and then is read as binary. For 5
            ' this gives "0", "0", "0", "5". For 4096 it gives "0", "0", "16", "0".
            strA = ConvertBinaryToDecimal(Format(Int(Mid((Temp), 1, 8)), "00000000"))
            strB = ConvertBinaryToDecimal(Format(Int(Mid((Temp), 9, 8)), "00000000"))
            strC = ConvertBinaryToDecimal(Format(Int(Mid((Temp), 17, 8)), "00000000"))
            strD = ConvertBinaryToDecimal(Format(Int(Mid((Temp), 25)), "00000000"))

        Catch

        End Try

        ' Any error is swallowed, and the partly built string is returned with the ByRef outputs
        ' possibly left unset.
        Return Temp

    End Function

    ''' <summary>
    ''' Sums digit × 2^position from the rightmost character and returns an Object holding a
    ''' Decimal. With an empty string the loop does not run and Nothing is returned.
    ''' </summary>
    Private Function ConvertBinaryToDecimal(ByVal BinaryString As String)
        ConvertBinaryToDecimal = Nothing
        Dim i As Integer
        Try
            ConvertBinaryToDecimal = Nothing

            For i = 0 To Len(BinaryString) - 1

                ' CDec(Nothing) is 0, so the first pass starts from zero. For "0101": i=0 adds 1,
                ' i=2 adds 4, and the result is 5.
                ConvertBinaryToDecimal = CDec(ConvertBinaryToDecimal) + (Val(Mid(BinaryString, Len(BinaryString) - i, 1)) * 2 ^ i)

            Next i

            Return ConvertBinaryToDecimal

        Catch

        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when the file is missing, has no ID3 header, has an out-of-range size, or
    ''' hits any error while parsing. Otherwise it returns arrData: 0 artist text, 1 title text, 2
    ''' album text, 3 picture bytes, 5 tag size. Slot 4 is left empty.
    ''' </summary>
    Public Function GetInfo(ByVal strFileIn As String)

        ' Slots start as Nothing. Text frames append onto them with +=, so a frame ID found twice
        ' gives concatenated text.
        Dim arrData(5) As Object
        Dim strTag As String
        Dim thisFile As FileInfo
        Dim fs As System.IO.FileStream = Nothing
        Dim intTagSize As Integer
        Dim bytData(9) as Byte
        Dim arrheader(2) As Byte
        Dim arrImageData() As Byte
        Dim strDescription As String
        Dim strType As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        GetInfo = nothing

        '"ID3" is the header to ID3 info.

        Try
            thisFile = New FileInfo(strFileIn)

            If thisFile.Exists = True Then

                ' Opened with FileMode.Open, and closed on every path that returns data, before
                ' the caller reopens the same file.
                fs = System.IO.File.Open(strFileIn, IO.FileMode.Open)

            Else
                GetInfo = Nothing

                Exit Function
            End If
            fs.Read (arrHeader,0,3)

            ' Only the first three bytes are compared. The version and flag bytes that follow are
            ' never checked.
            If Not Chr(arrHeader(0)) = "I" Or Not Chr(arrHeader(1)) = "D" Or Not Chr(arrHeader(2)) = "3" Then

                fs.Close()

                 GetInfo = Nothing
                Exit Function

            End If

            ' The three bytes already read are copied back so that bytData holds the full 10-byte
            ' header at its usual offsets before the other seven are read.
            bytData(0) = 73
            bytData(1) = 68
            bytData(2) = 51

            'Fill the first 10 bytes to get the size of the tag
            fs.read(bytData,3,7)
            ' Size bytes 6 to 9 each keep only their low 7 bits, giving a 28-digit string. Bytes
            ' 00 00 02 01 become 0000000 0000000 0000010 0000001, which is 2×128 + 1 = 257.
            intTagSize = ConvertBinaryToDecimal(mid(Convert.ToString(bytData(6), 2).PadLeft(8, "0"),2) & Mid(Convert.ToString(bytData(7), 2).PadLeft(8, "0"),2) & Mid(Convert.ToString(bytData(8), 2).PadLeft(8, "0"),2) & Mid(Convert.ToString(bytData(9), 2).PadLeft(8, "0"),2))

            ' Rejects sizes larger than what follows the 10-byte header, so the array and read
            ' below stay within the file.
            If intTagSize < 0 Or intTagSize > thisFile.Length - 10 Then

                fs.Close()

                GetInfo = Nothing
                Exit Function

            End If

            ' RemoveID3 reads this slot to know how many bytes to skip after the 10-byte header.
            arrData(5) = intTagSize

            'Resize the byte array
            ReDim Preserve bytData(intTagSize + 10)

            'Fill the rest of the bytes to make the file data byte array decoded.
            fs.Read(bytData, 10, intTagsize)
            fs.close()

            strTag = "    "
            ' strTag is a four-character sliding window. Each byte is appended and the oldest
            ' character dropped, so a frame ID is recognised when its fourth byte is at i.
            For i = 10 to UBound(bytData)

            strTag = Mid(strTag,2) & chr(bytData(i))

            ' Matching happens wherever the four bytes occur in the tag, including inside another
            ' frame's data. An index past the array end throws and makes the whole call return
            ' Nothing.
            Select Case strTag

                Case "TPE1"

                    ' Here i is the last character of the ID. Bytes i+1 to i+4 hold the size, read
                    ' here as a plain 32-bit big-endian number.
                    intTagSize = ConvertBinaryToDecimal(Convert.ToString(bytData(i + 1), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 2), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 3), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 4), 2).PadLeft(8, "0"))

                    ' Frame data begins at i + 7, after the four size bytes and two flag bytes.
                    ' The printable-ASCII filter (32 to 126) drops the leading encoding byte,
                    ' terminators and any non-ASCII bytes.
                    For j = (i + 7) To (i + 7 + intTagsize - 1)

                    If bytData(j) <> 0 and bytData(j) > 31 and bytData(j) < 127 then 

                        arrData(0) += Chr(bytData(j))
                    End If

                    Next

                    arrData(0) = Replace(arrData(0), Chr(0), "")

                Case "TIT2"

                    intTagSize = ConvertBinaryToDecimal(Convert.ToString(bytData(i + 1), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 2), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 3), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 4), 2).PadLeft(8, "0"))

                    ' Same layout and filter as the artist frame, with the text collected into
                    ' slot 1.
                    For j = (i + 7) To (i + 7 + intTagsize - 1)

                        If bytData(j) > 31 and bytData(j) < 127 then

                            arrData(1) += chr(bytData(j))

                        End If

                    Next

                    arrData(1) = Replace(arrData(1), chr(0), "")

                Case "TALB"

                    intTagSize = ConvertBinaryToDecimal(Convert.ToString(bytData(i + 1), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 2), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 3), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 4), 2).PadLeft(8, "0"))

                    For j = (i + 7) To (i + 7 + intTagSize - 1)

                    If bytData(j) <> 0 and bytData(j) > 31 and bytData(j) < 127 then

                        arrData(2) += Chr(bytData(j))

                    End If

                    Next

                arrData(2) = Replace(arrData(2), Chr(0), "")

                Case "APIC"

                    Dim intFrameStart as integer

                    ' intFrameStart is the first byte of the frame ID, where the frame begins.
                    intFrameStart = i - 3

                    intTagSize = ConvertBinaryToDecimal(Convert.ToString(bytData(i + 1), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 2), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 3), 2).PadLeft(8, "0") & Convert.ToString(bytData(i + 4), 2).PadLeft(8, "0"))

                    ' i + 7 is the text-encoding byte, so the MIME type string starts at i + 8 and
                    ' runs up to a zero byte.
                    j = i + 8

                    strType = Nothing

                    While bytData(j) <> 0

                        strType += (chr(bytData(j)))

                        j += 1

                    End while

                    ' Steps over the MIME terminator to the one-byte picture type.
                    j = j + 1

                    strDescription = PicType(bytData(j))

                    strDescription = Nothing

                    ' j now points at the description, whose end is found by searching for the
                    ' image's own signature instead of its terminator.
                    j = j + 1

                    If strType = "image/jpeg" Or strType = "image/jpg" Then

                        ' Stops at FF D8, the JPEG start-of-image marker. Any printable bytes
                        ' passed over are gathered as description text.
                        While (Not (bytData(j) = 255 And bytData(j+1) = 216))
                            If bytData(j) > 31 And bytData(j) < 127

                                strDescription += Chr(bytData(j))

                            End If

                            J += 1

                        End While

                    ElseIf strType = "image/png" Then 

                    ' Stops at the first four bytes of the PNG signature. For other MIME types no
                    ' scan happens and j stays at the description start.
                    While (Not (bytData(j) = 137 And bytData(j+1) = 80 And bytData(j+2) = 78 And bytData(j+3)= 71))
                            If bytData(j) > 31 And bytData(j) < 127

                                strDescription += Chr(bytData(j))

                            End If

                            J += 1

                        End While

                        End If

                    Dim lonImageLength as Long 

                    ' The frame's last byte sits at intFrameStart + 9 + intTagSize, so this is the
                    ' last index minus j. With intFrameStart = 100, size 1000 and j = 140, the
                    ' last index is 1109, the value is 969, and bytes 140 to 1109 are copied.
                    lonImageLength=intTagSize - j + intFrameStart + 9

                    ' Skips the copy when the computed span would run backwards or past the tag
                    ' buffer, leaving slot 3 as it was.
                    If lonImageLength < 0 Or lonImageLength > UBound(bytData) - j Then

                        Exit Select

                    End If

                    ReDim arrImageData(lonImageLength)

                    k = 0

                    ' The loop is inclusive, so it copies lonImageLength + 1 bytes, which fills
                    ' arrImageData exactly.
                    for j = j to j + lonImageLength 

                    arrImageData(k) = bytData(j)
                    k += 1

                    next

                    arrData(3) = arrImageData

                End Select
                Next

            fs.Close()

            GetInfo = arrData

        Catch ex As Exception

            Try
                fs.Close()

            Catch

            End Try

        End Try

    End Function

    ''' <summary>
    ''' Maps a picture-type code, given as text, to a label. A single character is padded, so a byte
    ''' value 3 arrives as "3", becomes "03" and yields "Cover (front) ". Codes not listed return
    ''' Nothing.
    ''' </summary>
    Private Function PicType(ByVal thisCode As String)

        PicType = Nothing

        If Len(thisCode) = 1 Then thisCode = "0" & thisCode
        Select Case thisCode
            Case "00"

                PicType = "Other"

            Case "01"

                PicType="32x32 pixels 'file icon' (PNG only) "

            Case "02"

                PicType="Other file icon "

            Case "03"

                PicType="Cover (front) "

            Case "04"

                PicType="Cover (back)"

            Case "05"

                PicType="Leaflet page"

            Case "06"

                PicType="Media (e.g. lable side of CD) "

            Case "07"

                PicType="Lead artist/lead performer/soloist"

            Case "08"

                PicType="Artist/performer"

            Case "09"

                PicType="Conductor "

            Case "0A"

                PicType="Band/Orchestra"

            Case "0B"

                PicType="Composer"

            Case "0C"

                PicType="Lyricist/text writer"

            Case "0D"

                PicType="Recording Location"

            Case "0E"

                PicType="During recording"

            Case "0F"

                PicType="During performance"

            Case "10"

                PicType="Movie/video screen capture"

            Case "11"

                PicType="A bright coloured fish"

            Case "12"

                PicType="Illustration"

            Case "13"

                PicType="Band/artist logotype"

            Case "14"

                PicType="Publisher/Studio logotype"

            End Select

    End Function

    ''' <summary>
    ''' songStuff(0) is the artist, (2) the album, (3) the picture bytes and (4) a flag. The file
    ''' name without its extension is also written as a frame.
    ''' </summary>
    Public sub WriteID3 (mp3FileIn as String, songStuff() as Object)

        Dim arrHeader() As Byte
        'Below are the tags in the ID3 header which identify songs as various tags. TIT2 is the name of the song. TPE1 is the artist name/group. TALB is the album name.
        'APIC is the album cover.
        Dim strSizeA as String
        Dim strSizeB as string
        Dim strSizeC as String
        Dim strSizeD as String

        Dim i As Integer

        Dim thisFile As fileInfo = New fileInfo(mp3FileIn)

        Dim bytesIn() As Byte

        ' Runs before the Try, so any existing tag and trailer are stripped first and its errors
        ' reach the caller directly. The later file read therefore sees only the remaining audio
        ' bytes.
        RemoveID3(mp3FileIn)

        Try

        ReDim arrHeader(9)

        arrHeader(0) = 73
        arrHeader(1) = 68
        arrHeader(2) = 51

        ' The String "3" is converted to the byte value 3 when stored. Bytes 4 and 5 stay zero.
        arrHeader(3) = "3"

        ' Placeholders only. Bytes 6 to 9 are overwritten with the real tag size once the full
        ' length is known.
        arrHeader(6) = 57
        arrHeader(7) = 57
        arrHeader(8) = 57
        arrHeader(9) = 57

        Dim strAlbumName as String
         strAlbumName = songStuff(2)

         Dim lonStart as Integer

        If Not strAlbumName = "" Then
             ' Each text frame takes 11 + length bytes: 4 ID, 4 size, 2 flags, a zero encoding
             ' byte, then the text. The size is length + 1 to include that encoding byte. For
             ' "Abc", CBin(4) gives size bytes 0, 0, 0, 4, and the text lands at offsets 11 to 13.
             CBin(Len(strAlbumName) + 1,strSizeA,strSizeB,strSizeC,strSizeD)

            lonStart = UBound(arrHeader) + 1

        ReDim Preserve arrHeader(uBound(arrHeader) + 11 + Len (strAlbumName))


            arrHeader(lonStart) = 84
            arrHeader(lonStart + 1) = 65
            arrHeader(lonStart + 2) = 76
            arrHeader(lonStart + 3) = 66
            arrHeader(lonStart + 4) = strSizeA
            arrHeader(lonStart + 5) = strSizeB
            arrHeader(lonStart+ 6) = strSizeC
            arrHeader(lonStart + 7) = strSizeD

            ' Skips the size, the two flag bytes and the encoding byte, which ReDim Preserve
            ' leaves as zero.
            lonStart += 11
            For i = 1 to Len(strAlbumName)

                arrHeader(lonStart) = Asc(Mid(strAlbumName,i,1))
                lonStart +=1

                Next

        End If

        Dim strSongArtist As String
        strSongArtist = songStuff(0)


        If Not strSongArtist = "" Then
        CBin(Len(strSongArtist) + 1, strSizeA,strSizeB,strSizeC,strSizeD)

        lonStart = UBound(arrHeader) + 1

        ReDim preserve arrHeader(uBound(arrHeader) + 11 + Len(strSongArtist))


            arrHeader(lonStart) = 84
            arrHeader(lonStart + 1) = 80
            arrHeader(lonStart + 2) = 69
            arrHeader(lonStart + 3) = 49

            arrHeader(lonStart + 4) = strSizeA

            arrHeader(lonStart + 5) = strSizeB
            arrHeader(lonStart+ 6) = strSizeC
            arrHeader(lonStart+ 7) = strSizeD

            lonStart += 11
            For i = 1 to Len(strSongArtist)

                arrHeader(lonStart) = Asc(Mid(strSongArtist,i,1))
                lonStart +=1

                Next
        End If

        Dim strAlbumArtist As String

        ' The same songStuff(0) text is written a second time, under a different four-byte ID.
        strAlbumArtist = songStuff(0)

        If Not strAlbumArtist = "" Then
        CBin(Len(strAlbumArtist) + 1, strSizeA,strSizeB, strSizeC,strSizeD)

        lonStart = UBound(arrHeader) + 1

        ReDim Preserve arrHeader(uBound(arrHeader) + 11 + Len(strAlbumArtist))

            arrHeader(lonStart) = 84
            arrHeader(lonStart + 1) = 80
            arrHeader(lonStart + 2) = 69
            arrHeader(lonStart + 3) = 50

            arrHeader(lonStart + 4) = strSizeA

            arrHeader(lonStart + 5) = strSizeB
            arrHeader(lonStart+ 6) = strSizeC
            arrHeader(lonStart+ 7) = strSizeD

             lonStart += 11

            For i = 1 to Len(strAlbumArtist)

                arrHeader(lonStart) = Asc(Mid(strAlbumArtist,i,1))
                lonStart +=1

                Next
            End If

        Dim strFileName as string
        ' Replace removes every occurrence of the extension text, so "song.mp3" becomes "song".
        ' This name is used both as a frame and in the trailer.
        strFileName = Replace(thisFile.Name, thisFile.Extension, "")

        If Not strFileName = "" Then

            CBin(Len(strFileName) + 1, strSizeA,strSizeB,strSizeC,strSizeD)

            lonStart = UBound(arrHeader) + 1

        ReDim Preserve arrHeader(uBound(arrHeader) + 11 + Len(strFileName))

            arrHeader(lonStart) = 84
            arrHeader(lonStart + 1) = 73
            arrHeader(lonStart + 2) = 84
            arrHeader(lonStart + 3) = 50

            arrHeader(lonStart + 4) = strSizeA

            arrHeader(lonStart + 5) = strSizeB
            arrHeader(lonStart+ 6) = strSizeC
            arrHeader(lonStart+ 7) = strSizeD

             lonStart += 11

            For i = 1 to Len(strFileName)

                arrHeader(lonStart) = Asc(Mid(strFileName,i,1))

                lonStart +=1

                Next
            End If

        'Add a cover picture to the tag.
        If not songStuff.GetUpperBound(0) < 4 AndAlso songStuff(4) then

        ' Adds one fixed 31-byte frame: its size byte at offset 7 is 21, plus the 10-byte frame
        ' header. After a text frame, lonStart already points at the first new byte.
        Redim Preserve arrHeader(UBound(arrHeader) + 31)
        arrHeader(lonStart) = 84
        arrHeader(lonStart + 1) = 67
        arrHeader(lonStart + 2) = 79
        arrHeader(lonStart + 3) = 78
        arrHeader(lonStart + 7) = 21
        arrHeader(lonStart + 10) = 1
        arrHeader(lonStart + 11) = 255
        arrHeader(lonStart + 12) = 254
        arrHeader(lonStart + 13) = 65
        arrHeader(lonStart + 15) = 117
        arrHeader(lonStart + 17) = 100
        arrHeader(lonStart + 19) = 105
        arrHeader(lonStart + 21) = 111
        arrHeader(lonStart + 23) = 98
        arrHeader(lonStart + 25) = 111
        arrHeader(lonStart + 27) = 111
        arrHeader(lonStart + 29) = 107

        End If

        If not IsNothing(songStuff(3)) then

            lonStart = UBound(arrHeader) + 1
            ' Layout: 10-byte header, encoding byte, the 10-character MIME text and its zero
            ' terminator, a type byte, an empty description terminator, then the image. That is 14
            ' + n bytes of data and 24 + n in total, so a 1000-byte image gives size 1014 and 1024
            ' added bytes. The MIME text is always "image/jpeg".
            CBin(songStuff(3).Length + 14, strSizeA, strSizeB, strSizeC, strSizeD)
            Redim Preserve arrHeader(UBound(arrHeader) + 24 + songStuff(3).Length)

            arrHeader(lonStart) = 65
            arrHeader(lonStart + 1) = 80
            arrHeader(lonStart + 2) = 73
            arrHeader(lonStart + 3) = 67

            arrHeader(lonStart + 4) = strSizeA
            arrHeader(lonStart + 5) = strSizeB
            arrHeader(lonStart+ 6) = strSizeC
            arrHeader(lonStart+ 7) = strSizeD

            lonStart += 11

            For i = 1 to Len("image/jpeg")

            arrHeader(lonStart) = Asc(Mid("image/jpeg", i, 1))
            lonStart +=1

            Next

            ' lonStart is past the MIME text, so + 1 skips its terminator and stores type 3, which
            ' PicType labels as the front cover.
            arrHeader(lonStart + 1) = 3

            'picture

            lonStart += 3

            ' songStuff(3) is late-bound, so it must be an array with Length and CopyTo, such as
            ' the Byte() that GetInfo returns in slot 3.
            songStuff(3).CopyTo(arrHeader, lonStart)

        End If


        'Resize the byte array by 2kb free space for tag data


        Redim Preserve arrHeader(arrHeader.Length + 2048)

        Dim strTagSize as String


      ' The new upper bound above is the old length plus 2048, so 2049 zero bytes were added. The
      ' size excludes the 10-byte header. The 32 digits are cut into 7-digit groups after the
      ' first four, each prefixed with "0". Size 257 gives bytes 0, 0, 2, 1, which is the form
      ' GetInfo decodes.
      strTagSize = CBin(arrHeader.Length - 10, strSizeA, strSizeB, strSizeC, strSizeD)

        'Write the size of the tag
            arrHeader(6) = ConvertBinaryToDecimal("0" & Mid(strTagSize, 5, 7))
            arrHeader(7) = ConvertBinaryToDecimal("0" & Mid(strTagSize, 12, 7))
            arrHeader(8) = ConvertBinaryToDecimal("0" & Mid(strTagSize, 19, 7))
            arrHeader(9) = ConvertBinaryToDecimal("0" & Mid(strTagSize, 26))


        ' Sized to the file length after RemoveID3 has rewritten the file, so it holds only the
        ' audio bytes.
        bytesIn = new Byte((thisFile.Length - 1)) {}

        'Read the current mp3 file
        Dim fs As FileStream = System.IO.File.Open(thisFile.FullName(), System.IO.FileMode.Open)

        fs.Read(bytesIn, 0, thisFile.Length)

        fs.Close()

        ' Records where the audio begins before the array grows, so CopyTo places the old bytes
        ' right after the tag and padding.
        Dim intTagLength As Integer = arrHeader.Length


        'resize the original array to accomodate the new and old data
        Redim Preserve arrHeader(intTagLength + bytesIn.Length - 1)

        'Join the arrays.
        bytesIn.CopyTo(arrHeader,intTagLength)

        'Write additional header info at the end for file identification
        'TAG
        lonStart = UBound(arrHeader) + 1
        ' Adds 128 bytes, since the new upper bound is the old length plus 127. The layout is 3 ID
        ' bytes, three 30-byte fields, then 34 more bytes.
        Redim Preserve arrHeader(arrHeader.Length + 127)

            arrHeader(lonStart) = 84
            arrHeader(lonStart + 1) = 65
            arrHeader(lonStart + 2) = 71

            ' The fields hold the file name, artist and album, each truncated to 30
            ' characters and zero-padded.
            lonstart +=3

            'Track name

            If Not IsNothing(strFileName) Then

                ' Longer values are cut to 30 characters, and shorter ones leave zero bytes after
                ' them because lonStart still advances by the full 30.
                If strFileName.Length > 30 Then

                    strFileName = Mid(strFileName,1,30)

                End If

                For i = 1 to Len(strFileName)
                    arrHeader(lonStart) = Asc(Mid(strFileName, i, 1))

                    lonstart += 1

                Next

                lonstart += (30 - strFileName.Length)

            Else

                lonstart += 30

            End If
            'Artist Name

            If Not IsNothing(strSongArtist) Then

                If strSongArtist.Length > 30 Then

                    strSongArtist = Mid (strSongArtist,1,30)

                End If

                For i = 1 to Len(strSongArtist)

                    arrHeader(lonStart) = Asc(Mid(strSongArtist, i, 1))
                    lonstart += 1

                Next

                lonstart += (30 - strSongArtist.Length)

            Else

                lonstart += 30

            End If

            'Album Name
            If Not IsNothing(strAlbumName) Then

                If strAlbumName.Length > 30 Then

                    strAlbumName = Mid (strAlbumName,1,30)

                End If

                For i = 1 to Len(strAlbumName)

                    arrHeader(lonStart) = Asc(Mid(strAlbumName, i, 1))
                    lonstart += 1

                Next

                lonstart += (30 - strAlbumName.Length)

            Else

                lonstart += 30

            End If

            ' After 3 + 90 bytes this skip lands on offset 127, the last byte of the trailer,
            ' which is set from the songStuff(4) flag.
            lonstart += 34

            If Not songStuff.GetUpperBound(0) < 4 AndAlso songStuff(4) then

            arrHeader(lonStart) = &H65

            Else

                arrHeader(lonStart) = 255
            End If

        'Write all bytes to the output file.

            Try

                ' The file is overwritten in place. Errors here and in the outer Try are passed on
                ' to the caller.
                My.Computer.FileSystem.WriteAllBytes(thisFile.FullName(), arrHeader, False)

                FileClose()

            Catch
                Throw
            End Try

        Catch
            Throw

        End Try

End Sub

    ''' <summary>
    ''' Strips the ID3v2 header and tag, plus a trailing block that starts with "TAG", by rewriting
    ''' the file without them. When GetInfo returns Nothing or a zero size, the file is left
    ''' untouched, including any trailer.
    ''' </summary>
    Public Sub RemoveID3(ByVal mp3filein As String)
    'Removes any ID3 tags in mp3 files
        Dim arrInfo as object
        arrInfo = GetInfo(mp3filein)
        Dim thisFile As FileInfo = New FileInfo(mp3filein)

        Dim FileStream As FileStream = Nothing
        Dim bytesIn() as Byte

        If Not IsNothing(arrInfo) Then
            If arrInfo(5) > 0 Then

            ' This first buffer only consumes the 10-byte header plus the tag, moving the stream
            ' to where the audio begins.
            ReDim bytesIn(arrInfo(5) + 9)

            FileStream = System.IO.File.Open(thisFile.FullName(), System.IO.FileMode.Open)

            FileStream.Read(bytesIn, 0, arrInfo(5) + 10)

            ' Reallocates to hold exactly the rest of the file. A 5000-byte file with tag size
            ' 1000 leaves 3990 bytes, upper bound 3989.
            ReDim bytesIn(thisFile.Length - arrInfo(5) - 11)

            FileStream.Read(bytesIn,0, thisFile.Length - arrInfo(5) - 10)

            FileStream.close()

            Dim i As Integer


            ' Searches backwards through roughly the last 150 bytes for "TAG", then truncates just
            ' before it. In the example, a 128-byte trailer starts at 3862, which falls inside the
            ' scan from 3987 down to 3839. Fewer than 150 remaining bytes make the index negative
            ' and throw.
            For i = (bytesIn.getUpperBound(0)  - 2) To bytesIn.getUpperBound(0) - 150 step - 1

                If Chr(bytesIn(i)) = "T" And Chr (bytesIn(i + 1)) = "A" And Chr (bytesIn(i + 2)) = "G" Then

                    Redim Preserve bytesIn (i - 1)
                    Exit for

                End If

                Next

            ' Overwrites the file, since append is False.
            My.Computer.FileSystem.WriteAllBytes(thisFile.FullName, bytesIn, False)

        End If

        End If
    End Sub

    ''' <summary>
    ''' Walks the installed GDI+ decoder list for an entry whose FormatID matches the format's GUID,
    ''' and returns Nothing if none does.
    ''' </summary>
    Private Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo

        For Each codec As ImageCodecInfo In ImageCodecInfo.GetImageDecoders()
            If codec.FormatID = format.Guid Then
                Return codec
            End If
            Next
        Return Nothing

        End Function
    ''' <summary>
    ''' Scales both sides by one factor so that the longer side becomes 500 pixels, which also
    ''' enlarges smaller images. Any error yields Nothing.
    ''' </summary>
    Public Function ReduceLongestDimension(ByVal imgIn As Bitmap) As Bitmap

    ReduceLongestDimension = Nothing

    Try

        Dim sngScaleFactor as Single

        If imgIn.Height > imgIn.Width then

            sngScaleFactor = 500 / imgIn.Height

        Else

            sngScaleFactor = 500 / imgIn.Width

        End If

        ' A 1000×800 image gives factor 0.5 and 500×400. A 300×200 image gives about 1.667, and
        ' the height of about 333.3 is converted to a whole number.
        ReduceLongestDimension = new Bitmap(imgIn, (imgIn.Width * sngScaleFactor),(imgIn.Height * sngScaleFactor))

    Catch ex As Exception

    End Try

End Function

    ''' <summary>
    ''' Re-encodes the image as JPEG with a ColorDepth parameter of 24 and decodes the result into a
    ''' new Bitmap. No error is caught here, so a Nothing codec or a failed save reaches the caller.
    ''' </summary>
    Public Function SetColorDepth(imgIn as Bitmap) As Bitmap

            Dim thisEncoder As ImageCodecInfo = GetEncoder(ImageFormat.Jpeg)

            Dim thisEncoderPara As Encoder = Encoder.ColorDepth

            Dim myEncoderParameter As EncoderParameter
            Dim myEncoderParameters As EncoderParameters

            myEncoderParameters = New EncoderParameters(1)

            myEncoderParameter = New EncoderParameter(thisEncoderPara, 24)

            myEncoderParameters.Param(0) = myEncoderParameter

        Dim memstream As New MemoryStream

            imgIn.Save(memstream, thisEncoder, myEncoderParameters)

        ' memstream is not disposed here. A Bitmap created from a stream relies on that stream
        ' staying open for as long as it is used.
        SetColorDepth = New Bitmap(memstream)

    End Function

    ''' <summary>
    ''' Re-encodes as JPEG at the given Quality parameter, which GDI+ reads on a 0 to 100 scale, and
    ''' returns a new Bitmap decoded from the in-memory result.
    ''' </summary>
    Public Function SetQuality(ByVal imgIn As Drawing.Bitmap, ByVal intQuality as Integer) As Bitmap


            Dim thisEncoder As ImageCodecInfo = GetEncoder(ImageFormat.Jpeg)


            Dim Encoder As Encoder = Encoder.Quality

            Dim imgPara As EncoderParameter = New EncoderParameter(Encoder, intQuality)

            Dim myEncoderParameters As EncoderParameters

            myEncoderParameters = New EncoderParameters(1)
            myEncoderParameters.Param(0) = imgPara

        Dim memstream As New MemoryStream

            imgIn.Save(memstream, thisEncoder, myEncoderParameters)

        SetQuality = New Bitmap(memstream)

    End Function

    ''' <summary>
    ''' Changes the DPI of the bitmap passed in and returns that same object rather than a copy. Any
    ''' error yields Nothing.
    ''' </summary>
    Public Function SetResolution(ByVal imgIn as Bitmap) As Bitmap

        SetResolution = Nothing

        Try

            imgIn.SetResolution(72,72)

            SetResolution = imgIn

        Catch ex As Exception


        End Try


    End Function

End Module
