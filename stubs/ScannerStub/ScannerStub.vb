' Stand-in for the code scanner, so that ContinuousShootTest runs here without the device.
'   mono ScannerStub.exe picture [n]
' It opens a pseudo-terminal, keeps the slave end open itself and links COM<n> (n is 1 unless
' given) in the working directory to it. Then it answers on the line what the program sends: the
' version (Z1), the mode check and factory mode ([ED8, [X.Z), rate changes ([F3D, [F3C), the image
' settings ([DE7), capture ([DE0) and the picture ([DE1), taken from the image file as 8-bit gray.
' Each command it takes is printed on standard output.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Public Module ScannerStub
    Const VERSION As String = "BA01J08"
    Const MODE_CHECK As String = "[ED8"
    Const ESC As Byte = 27, CR As Byte = 13, ACK As Byte = 6, NAK As Byte = 21, ETB As Byte = 23
    ReadOnly BAUDS() As Integer = {300, 600, 1200, 2400, 4800, 9600, 19200, 38400, 57600, 115200, 230400, 460800, 921600}

    Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Declare Function open Lib "libc" (ByVal path As String, ByVal flags As Integer) As Integer
    Declare Function tcgetattr Lib "libc" (ByVal fd As Integer, ByVal termios() As Byte) As Integer
    Declare Sub cfmakeraw Lib "libc" (ByVal termios() As Byte)
    Declare Function tcsetattr Lib "libc" (ByVal fd As Integer, ByVal action As Integer, ByVal termios() As Byte) As Integer
    Declare Function symlink Lib "libc" (ByVal target As String, ByVal link As String) As Integer
    Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr

    Private master As Integer
    ' Full-size gray levels of the picture, row by row.
    Private gray(,) As Byte
    Private factoryMode As Boolean
    ' [DE7 codes: 50 format (1 JPEG, 3 BMP), 40 JPEG quality, 60 transfer (1 all, 0 part), 20 and
    ' 21 sub-sampling across and down.
    Private settings As New Dictionary(Of Integer, Integer) From {{50, 1}, {40, 75}, {60, 1}, {20, 2}, {21, 2}}
    Private records As New List(Of Byte())
    Private nextRecord As Integer

    Sub Main(ByVal args() As String)
        LoadPicture(args(0))
        Dim link As String = "COM" & If(args.Length > 1, args(1), "1")
        master = OpenLine(link)
        Console.WriteLine("ready " & link)

        Do
            Dim token As String = NextToken(master)
            If token = ChrW(ACK) Then
                SendNextRecord()
            ElseIf token = ChrW(NAK) Then
                If nextRecord > 0 Then
                    Console.WriteLine("NAK")
                    nextRecord -= 1
                    SendNextRecord()
                End If
            ElseIf token = ChrW(ETB) Then
                records.Clear()
            Else
                Handle(token)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Opens a pseudo-terminal, keeps its slave end open in raw mode, so that the program can
    ''' close and reopen the port, links link to the slave and returns the master.
    ''' </summary>
    Public Function OpenLine(ByVal link As String) As Integer
        Dim fd As Integer = posix_openpt(&H102)        ' O_RDWR | O_NOCTTY
        grantpt(fd)
        unlockpt(fd)
        Dim slavePath As String = Marshal.PtrToStringAnsi(ptsname(fd))
        Dim slave As Integer = open(slavePath, &H102)
        Dim termios(255) As Byte
        tcgetattr(slave, termios)
        cfmakeraw(termios)
        tcsetattr(slave, 0, termios)
        File.Delete(link)
        symlink(slavePath, link)
        Return fd
    End Function

    Private Sub LoadPicture(ByVal path As String)
        Using bmp As New Bitmap(path)
            ReDim gray(bmp.Height - 1, bmp.Width - 1)
            For y As Integer = 0 To bmp.Height - 1
                For x As Integer = 0 To bmp.Width - 1
                    Dim c As Color = bmp.GetPixel(x, y)
                    gray(y, x) = CByte((c.R * 299 + c.G * 587 + c.B * 114) \ 1000)
                Next
            Next
        End Using
    End Sub

    Private Sub Handle(ByVal line As String)
        Console.WriteLine("< " & line)
        If line = MODE_CHECK Then
            Reply(If(factoryMode, "F", "U"))
        ElseIf line = "[X.Z" & MODE_CHECK Then
            factoryMode = Not factoryMode
            Reply(If(factoryMode, "F", "U"))
        Else
            ' One line may carry several commands, and a version request at its end.
            Dim askedVersion As Boolean = line.EndsWith("Z1")
            If askedVersion Then line = line.Substring(0, line.Length - 2)
            For Each cmd As String In line.Split({"["c}, StringSplitOptions.RemoveEmptyEntries)
                Dim digits As String = cmd.Substring(Math.Min(3, cmd.Length)).Replace("Q", "")
                Select Case cmd.Substring(0, Math.Min(3, cmd.Length))
                    Case "DE7"
                        settings(CInt(digits.Substring(0, 2))) = CInt(digits.Substring(2))
                    Case "F3D"
                        Console.WriteLine("rate " & BAUDS(CInt(digits)))
                    Case "F3C"
                        Console.WriteLine("rate 9600")
                    Case "DE0"
                        Reply("OK Capture")
                    Case "DE1"
                        SendPicture()
                End Select
            Next
            If askedVersion Then Reply(VERSION)
        End If
    End Sub

    Private Sub Reply(ByVal answer As String)
        Send(master, System.Text.Encoding.ASCII.GetBytes(answer & ChrW(CR)))
    End Sub

    ''' <summary>
    ''' Queues the picture as records and sends the first. Transfer all sends one record, the
    ''' 256-byte info and then the data; transfer part sends the info alone and then the data in
    ''' pieces of 16 rows, each after the program's ACK.
    ''' </summary>
    Private Sub SendPicture()
        Dim ssX As Integer = settings(20), ssY As Integer = settings(21)
        Dim w As Integer = (gray.GetLength(1)) \ ssX, h As Integer = gray.GetLength(0) \ ssY
        Dim stride As Integer = ((w + 3) \ 4) * 4
        Dim pixels(stride * h - 1) As Byte
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                pixels(y * stride + x) = gray(y * ssY, x * ssX)
            Next
        Next
        Dim data() As Byte = If(settings(50) = 1, Jpeg(pixels, w, h, stride), pixels)

        Dim piece As Integer = stride * 16
        Dim pieces As Integer = If(settings(60) = 1, 0, (data.Length + piece - 1) \ piece)
        Dim info(255) As Byte
        PutNumber(info, 1, 4, data.Length)
        PutNumber(info, 5, 2, 1)
        PutNumber(info, 7, 2, w)
        PutNumber(info, 9, 2, h)
        info(19) = CByte(ssX)
        info(20) = CByte(ssY)
        info(23) = 8
        info(24) = CByte(settings(50))
        PutNumber(info, 29, 2, gray.GetLength(1) - 1)
        PutNumber(info, 31, 2, gray.GetLength(0) - 1)
        info(33) = 1
        info(34) = 1
        PutNumber(info, 43, 2, pieces + 1)

        records.Clear()
        If pieces = 0 Then
            records.Add(MakeRecord(0, info.Concat(data).ToArray()))
        Else
            records.Add(MakeRecord(0, info))
            For i As Integer = 0 To pieces - 1
                records.Add(MakeRecord(i + 1, data.Skip(i * piece).Take(piece).ToArray()))
            Next
        End If
        nextRecord = 0
        Console.WriteLine("picture " & w & "x" & h & " " & data.Length & " bytes in " & records.Count & " records")
        SendNextRecord()
    End Sub

    Private Function Jpeg(ByVal pixels() As Byte, ByVal w As Integer, ByVal h As Integer, ByVal stride As Integer) As Byte()
        Using bmp As New Bitmap(w, h, PixelFormat.Format24bppRgb), ms As New MemoryStream
            Dim lock As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
            Dim rgb(lock.Stride * h - 1) As Byte
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    For c As Integer = 0 To 2
                        rgb(y * lock.Stride + x * 3 + c) = pixels(y * stride + x)
                    Next
                Next
            Next
            Marshal.Copy(rgb, 0, lock.Scan0, rgb.Length)
            bmp.UnlockBits(lock)
            Dim params As New EncoderParameters(1)
            params.Param(0) = New EncoderParameter(Encoder.Quality, CLng(settings(40)))
            bmp.Save(ms, ImageCodecInfo.GetImageEncoders().First(Function(e) e.MimeType = "image/jpeg"), params)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' '!', the line number in 2 bytes and the body length in 4, the body, then the checksum in 2
    ''' bytes and CR. The checksum adds each body byte times its 1-based position, modulo 65536.
    ''' </summary>
    Public Function MakeRecord(ByVal lineNumber As Integer, ByVal body() As Byte) As Byte()
        Dim rec(7 + body.Length + 3 - 1) As Byte
        rec(0) = AscW("!"c)
        PutNumber(rec, 1, 2, lineNumber)
        PutNumber(rec, 3, 4, body.Length)
        body.CopyTo(rec, 7)
        Dim sum As Integer = 0
        For i As Integer = 0 To body.Length - 1
            sum = (sum + body(i) * (i + 1)) And &HFFFF
        Next
        PutNumber(rec, 7 + body.Length, 2, sum)
        rec(rec.Length - 1) = CR
        Return rec
    End Function

    Public Sub PutNumber(ByVal buf() As Byte, ByVal index As Integer, ByVal length As Integer, ByVal value As Integer)
        For i As Integer = length - 1 To 0 Step -1
            buf(index + i) = CByte(value And &HFF)
            value >>= 8
        Next
    End Sub

    Private Sub SendNextRecord()
        If nextRecord >= records.Count Then Return
        Send(master, records(nextRecord))
        nextRecord += 1
    End Sub

    Public Sub Send(ByVal fd As Integer, ByVal bytes() As Byte)
        Do While bytes.Length > 0
            Dim n As Integer = write(fd, bytes, New IntPtr(bytes.Length)).ToInt32()
            If n < 0 Then Throw New IOException("write to the pseudo-terminal failed")
            bytes = bytes.Skip(n).ToArray()
        Loop
    End Sub

    ''' <summary>
    ''' Reads the next command from the line, without its ESC and CR, or an ACK, NAK or ETB that
    ''' stands alone. Other bytes outside a command are skipped.
    ''' </summary>
    Public Function NextToken(ByVal fd As Integer) As String
        Dim line As String = Nothing
        Dim buf(0) As Byte
        Do
            If read(fd, buf, New IntPtr(1)).ToInt32() <> 1 Then Throw New IOException("read from the pseudo-terminal failed")
            Dim b As Byte = buf(0)
            If b = ESC Then
                line = ""
            ElseIf line IsNot Nothing Then
                If b = CR Then Return line
                line &= ChrW(b)
            ElseIf b = ACK OrElse b = NAK OrElse b = ETB Then
                Return ChrW(b)
            End If
        Loop
    End Function
End Module
