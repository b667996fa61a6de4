''' <summary>
''' Makes the test's media files at run time and waits, bounded, for a condition.
''' </summary>
Module MediaFiles
    ''' <summary>
    ''' The folder is created once, when the module is first used, and is shared by all tests;
    ''' CreateDirectory does nothing if it already exists, and a file of the same name is
    ''' overwritten.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ngMediaTests")).FullName

    ''' <summary>
    ''' A PCM WAVE file: 8000 Hz, 8 bits, mono.
    ''' </summary>
    Function MakeWav(ByVal name As String, ByVal seconds As Double) As String
        Dim file As String = Path.Combine(Folder, name)
        ' At 8000 Hz, 8 bits and mono one second is 8000 bytes: 1.5 s gives 12000 bytes and 0.3 s
        ' gives 2400.
        Dim dataSize As Integer = CInt(8000 * seconds)
        Using writer As New BinaryWriter(System.IO.File.Create(file))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            ' The RIFF size counts everything after it: "WAVE" (4) + fmt header (8) + fmt body
            ' (16) + data header (8) = 36, plus the data.
            writer.Write(36 + dataSize)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(1))
            ' Sample rate, then byte rate; the stub reads the byte rate at offset 8 of the fmt
            ' chunk, so its duration is dataSize / 8000, the seconds asked for.
            writer.Write(8000)
            writer.Write(8000)
            writer.Write(CShort(1))
            writer.Write(CShort(8))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(dataSize)
            ' New Byte(dataSize - 1) holds dataSize zero bytes, and none when dataSize is 0.
            writer.Write(New Byte(dataSize - 1) {})
        End Using
        Return file
    End Function

    Function MakePng(ByVal name As String, ByVal width As Integer, ByVal height As Integer, ByVal fill As Color) As String
        Dim file As String = Path.Combine(Folder, name)
        Using image As Bitmap = Filled(width, height, fill)
            image.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' The caller owns the returned bitmap and must dispose it.
    ''' </summary>
    Function Filled(ByVal width As Integer, ByVal height As Integer, ByVal fill As Color) As Bitmap
        Dim image As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(image)
            g.Clear(fill)
        End Using
        Return image
    End Function

    ''' <summary>
    ''' Pumps the form's messages until the condition holds, for at most the given seconds.
    ''' </summary>
    Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Double) As Boolean
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > limit Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function
End Module
