Imports System.Text
Imports ScannerStub.ScannerStub

' The rules that capture, the reads and the rate change rest on, over the test's own end of a line.
Public Class RuleTests
    Implements IDisposable

    ''' <summary>
    ''' The port is closed before the main window so that the next test can open COM9 again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Main.PortOpenClose(False)
        CloseMain()
    End Sub

    ''' <summary>frmMain's Scanner, on COM9 as SetComPort sets the port up.</summary>
    Private Shared Function OpenScanner() As Scanner
        ' COM 9 reaches the FakeLine's link only when that line already exists in the working
        ' folder, so each test creates its line before calling this.
        Main.CurrentComSetting.SetDefaultValues()
        Main.CurrentComSetting.COMNumber = 9
        Assert.True(Main.PortOpenClose(True))
        Return Main.SC
    End Function

    <Fact>
    Public Sub QQSendsEachDigitAfterAQ()
        ' A Q goes before each digit. With a width given, the number is padded with zeros, so
        ' QQ(7, 3) sends 007.
        Assert.Equal("Q5Q0", QQ(50))
        Assert.Equal("Q0Q0Q7", QQ(7, 3))
        Assert.Equal("Q0Q0Q7", QQ("007"))
    End Sub

    <Fact>
    Public Sub ArToStrWritesZeros()
        Assert.Equal("1,0,2", ArToStr({1, 0, 2}))
    End Sub

    <Fact>
    Public Sub ImgInfReadsTheBinaryHeaderBigEndian()
        Dim b(256) As Byte
        b(2) = 1 : b(3) = &H11 : b(4) = &H70          ' 70000 bytes
        b(7) = 2 : b(8) = &H7E : b(9) = 1 : b(10) = &HE0  ' 638 x 480
        b(19) = 2 : b(20) = 4 : b(23) = 8 : b(24) = 3 : b(44) = 31
        Dim info As New ImgInf With {.All = b}
        Assert.Equal(70000L, info.ImageVolume)
        Assert.Equal(New Size(638, 480), info.Size)
        Assert.Equal(New Point(2, 4), info.SubSample)
        Assert.Equal({8, 31}, {info.BitPerPixel, info.RecNum})
        Assert.Equal(ImgInf.FileFormatType.BMP, info.FileFormat)
        b(24) = 2
        info.All = b
        Assert.Equal(ImgInf.FileFormatType.Err, info.FileFormat)
    End Sub

    ''' <summary>
    ''' A 4 x 1 BMP sent in part: the info record, whose first badSends sendings carry a wrong
    ''' checksum, and after the ACK one data record.
    ''' </summary>
    Private Shared Function PartTransfer(ByVal badSends As Integer) As FakeLine
        ' The info describes 4 x 1 pixels, 8 bits, BMP and 2 records, which are the info and one
        ' data record. Four pixels need no row padding. The data body's checksum is 10·1 + 20·2 +
        ' 30·3 + 40·4 = 300.
        Dim info(255) As Byte
        info(8) = 4 : info(10) = 1 : info(23) = 8 : info(24) = 3 : info(44) = 2
        Dim sent As Integer = 0
        Return New FakeLine(Function(got)
                                If got = ChrW(6) Then Return MakeRecord(1, {10, 20, 30, 40})
                                If got <> "[DE1" AndAlso got <> ChrW(21) Then Return Nothing
                                sent += 1
                                Dim rec() As Byte = MakeRecord(0, info)
                                ' rec(Length - 1) is the CR, so this flips the lowest bit of the
                                ' checksum's low byte. sent counts the answers to [DE1 and NAK, so
                                ' only the first badSends answers are corrupted.
                                If sent <= badSends Then rec(rec.Length - 2) = CByte(rec(rec.Length - 2) Xor 1)
                                Return rec
                            End Function)
    End Function

    ''' <summary>One shot through clsCapture as frmMain's Continuous Shoot sets it up, changed by setup.</summary>
    Private Shared Function Shoot(ByVal pb As PictureBox, Optional ByVal setup As Action(Of clsCapture) = Nothing) As Boolean
        ' Reading pb.Handle creates the box's window handle; with no box, a zero handle is passed
        ' instead.
        Dim h As IntPtr = If(pb Is Nothing, IntPtr.Zero, pb.Handle)
        Dim cap As New clsCapture(OpenScanner().Port, New ShootOption(AREA_WVGA_FULL, 1, False, -1, -1, True, 50, 0), pb, 1.0F, Nothing, 99999)
        cap.ShootOption.Flg_IsDE1Command = True
        ' setup runs after the defaults are set, so it can override any of them before the shot.
        If setup IsNot Nothing Then setup(cap)
        Return cap.Shoot()
    End Function

    <Fact>
    Public Sub AShotNeedsNoPictureBox()
        ' MessageCloser closes any message that shows, so a shot without a window cannot wait on
        ' one.
        Using line As FakeLine = PartTransfer(0), told As New MessageCloser()
            Assert.True(Shoot(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub ATurnedShotIsTurnedOnceWhateverTheRefreshes()
        Using line As FakeLine = PartTransfer(0)
            Dim pb As New PictureBox
            ' Turned once, the 4 x 1 picture becomes one column 4 pixels high, holding 10 to 40
            ' from the top. A second turn would leave it one row high, and the read down column 0
            ' would fail.
            Assert.True(Shoot(pb, Sub(c)
                                      c.RotateType = RotateFlipType.Rotate90FlipNone
                                      c.IntervalLinesOfUpdates = 1
                                  End Sub))
            Dim g(,) As Integer = GrayOf(pb.Image)
            Assert.Equal({10, 20, 30, 40}, Enumerable.Range(0, 4).Select(Function(y) g(y, 0)))
        End Using
    End Sub

    <Fact>
    Public Sub ADirectBufferShotTakesAllThePixelsAfterTheHeader()
        Dim pixels() As Integer = Enumerable.Range(0, 512).Select(Function(i) i Mod 251 + 1).ToArray()
        ' The 263 zero bytes are the header. The pixels run 1 to 251 and repeat, never 0, so a
        ' shift against the header would show. The assert reads pixel i at row i \ 32, column i
        ' Mod 32; for example i = 40 is row 1, column 8, value 41.
        Using line As New FakeLine(Function(got) If(got = "[DD0Q2Q7Q2", New Byte(262) {}.Concat(pixels.Select(Function(p) CByte(p))).ToArray(), Nothing))
            Dim pb As New PictureBox
            Assert.True(Shoot(pb, Sub(c)
                                      c.ShootOption.ShootArea = New Rectangle(0, 0, 32, 16)
                                      c.ShootOption.Flg_GetR3BufferImgData = True
                                  End Sub))
            Dim g(,) As Integer = GrayOf(pb.Image)
            Assert.Equal(pixels, Enumerable.Range(0, 512).Select(Function(i) g(i \ 32, i Mod 32)))
        End Using
    End Sub

    <Fact>
    Public Sub ARecordWithABadChecksumIsAnsweredByNakAndTakenAgain()
        Using line As FakeLine = PartTransfer(1)
            Dim pb As New PictureBox
            Assert.True(Shoot(pb))
            ' The one bad info record draws exactly one NAK. The resent record is good, so the
            ' pixels arrive as sent.
            Assert.Equal(1, line.Count(ChrW(21)))
            Assert.Equal({10, 20, 30, 40}, Enumerable.Range(0, 4).Select(Function(x) CInt(New Bitmap(pb.Image).GetPixel(x, 0).R)))
        End Using
    End Sub

    <Fact>
    Public Sub ARecordStillBadAfterTwoNaksEndsTheShot()
        ' The first answer to [DE1 and the answers to both NAKs are all bad. The shot gives up
        ' after two NAKs, shows a message and returns False. ok starts True so that the assert
        ' proves Shoot returned False.
        Using line As FakeLine = PartTransfer(3)
            Dim ok As Boolean = True
            Dim told As Func(Of Boolean) = ExpectMessage()
            ok = Shoot(New PictureBox)
            Pump(told)
            Assert.False(ok)
            Assert.Equal(2, line.Count(ChrW(21)))
        End Using
    End Sub

    ''' <summary>A scanner that answers Z1 with version, and the mode check with mode, which
    ''' [X.Z and the check turn into afterSwitch.</summary>
    Private Shared Function ModeScanner(ByVal version As String, ByVal mode As String, ByVal afterSwitch As String) As FakeLine
        ' mode is captured by the lambda, so a switch through [X.Z changes what every later mode
        ' check answers.
        Return New FakeLine(Function(got)
                                If got = "Z1" Then Return Encoding.ASCII.GetBytes(version & vbCr)
                                If got = "[E9H" OrElse got = "[ED8" Then Return Encoding.ASCII.GetBytes(mode & vbCr)
                                If got.StartsWith("[X.Z") Then mode = afterSwitch : Return Encoding.ASCII.GetBytes(mode & vbCr)
                                Return Nothing
                            End Function)
    End Function

    ''' <summary>What read returns on a thread of its own, or Nothing if it still runs after 10 s.</summary>
    Private Shared Function Within(ByVal read As Func(Of String)) As String
        ' If read never returns, result is still Nothing after 10 s, and the caller's assert fails
        ' instead of hanging. The background thread does not keep the process alive.
        Dim result As String = Nothing
        Dim th As New Threading.Thread(Sub() result = read()) With {.IsBackground = True}
        th.Start()
        th.Join(10000)
        Return result
    End Function

    <Fact>
    Public Sub RepliesLongerThanTheReadBufferAreReadWhole()
        ' The line answers every command with the whole 9003-character reply, so each Z1 gets a
        ' fresh copy for each of the three reads.
        Dim reply As String = New String("A"c, 9000) & "END"
        Using line As New FakeLine(Function(got) Encoding.ASCII.GetBytes(reply))
            Dim sc As Scanner = OpenScanner()
            sc.Send("Z1")
            Assert.Equal(reply, Within(Function() COMRead(sc.Port)))
            sc.Send("Z1")
            Assert.Equal(reply, Within(Function() COMReadS(sc.Port, 2000, 30, "END")))
            sc.Send("Z1")
            Assert.Equal(reply, Within(Function() sc.ReadS(2000, 30, "END")))
        End Using
    End Sub

    <Fact>
    Public Sub TargetBrightnessReportsItWasSet()
        ' The line never answers, yet setting the brightness must still report success.
        Using line As New FakeLine(Function(got) Nothing)
            Assert.True(OpenScanner().SetTargetBrightness(100, 10))
        End Using
    End Sub

    <Theory>
    <InlineData("BA01J07", "U", "F", "[E9H", True)>
    <InlineData("BA01J08", "F", "F", "[ED8", True)>
    <InlineData("BA01J08", "U", "U", "[ED8", False)>
    Public Sub RaisingTheRatePicksTheModeCheckByVersionAndGoesThroughFactoryMode(ByVal version As String, ByVal mode As String, ByVal afterSwitch As String, ByVal check As String, ByVal raised As Boolean)
        Using line As FakeLine = ModeScanner(version, mode, afterSwitch)
            Dim sc As Scanner = OpenScanner()
            Assert.Equal(raised, sc.ChangeBaudRateTemporarily(True, 9600, 0))
            Assert.Equal(If(raised, 115200, 9600), sc.Port.BaudRate)
            Assert.True(line.Count(check) > 0)
            Assert.Equal(mode = "U", line.Count("[X.Z" & check) > 0)
            Assert.Equal(If(raised, 1, 0), line.Count("[F3DQ0Q9"))
        End Using
    End Sub

    <Fact>
    Public Sub TheRateGoesBackWithF3CAndIsLeftAloneWhenAlreadySet()
        ' With the port already at 115200, the call returns True, sets errNum to 2 and sends
        ' nothing. Going back sends [F3C once, and the port returns to 9600 without a factory
        ' switch.
        Using line As FakeLine = ModeScanner("BA01J08", "F", "U")
            Dim sc As Scanner = OpenScanner()
            Dim errNum As Integer = 0
            sc.Port.BaudRate = 115200
            Assert.True(sc.ChangeBaudRateTemporarily(True, 9600, errNum))
            Assert.Equal(2, errNum)
            Assert.Empty(line.Received)
            Assert.True(sc.ChangeBaudRateTemporarily(False, 9600, 0))
            Assert.Equal(9600, sc.Port.BaudRate)
            Assert.Equal({0, 1}, {line.Count("[X.Z[ED8"), line.Count("[F3C")})
        End Using
    End Sub
End Class
