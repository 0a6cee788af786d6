Imports System.IO
Imports ContinuousShootTest.Define

' One test for each job of the program, run as a user runs it, against the scanner stand-in.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test starts from reset
    ''' settings, and Dispose calls CloseMain before the next test starts its own window.
    ''' </summary>
    Public Sub New()
        Settings.Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseMain()
    End Sub

    ''' <summary>A 30 x 20 gray gradient: 30 is no multiple of 4, so BMP rows are padded.</summary>
    Private Shared Function Picture() As Bitmap
        Dim bmp As New Bitmap(30, 20)
        For y As Integer = 0 To 19
            For x As Integer = 0 To 29
                bmp.SetPixel(x, y, Color.FromArgb(40 + x * 4 + y * 3, 40 + x * 4 + y * 3, 40 + x * 4 + y * 3))
            Next
        Next
        Return bmp
    End Function

    ''' <summary>
    ''' Index 1 of the format box is JPEG and index 1 of the transmission box is transfer all.
    ''' Sub-sample index 0 keeps full size, which the 20 x 30 check on the shown picture relies on.
    ''' </summary>
    Private Shared Sub Configure(ByVal d As ImageSetting, ByVal jpeg As Boolean, ByVal all As Boolean)
        d.cboImageFormat.SelectedIndex = If(jpeg, 1, 0)
        d.cboSubSample.SelectedIndex = 0
        d.cboTransmissionMode.SelectedIndex = If(all, 1, 0)
        d.OK_Button.PerformClick()
    End Sub

    ''' <summary>
    ''' Presses Continuous Shoot and releases it once the stand-in sent shots pictures, or a
    ''' message showed, which fails the test.
    ''' </summary>
    Private Shared Sub Shoot(ByVal f As frmMain, ByVal scanner As StandIn, ByVal shots As Integer)
        Using told As New MessageCloser()
            f.chkContinuousShoot.Checked = True
            Try
                Pump(Function() told.Count > 0 OrElse (scanner.Log.Count(Function(l) l.StartsWith("picture")) >= shots AndAlso f.PictureBox1.Image IsNot Nothing))
            Finally
                f.chkContinuousShoot.Checked = False
            End Try
            Assert.Equal(0, told.Count)
        End Using
    End Sub

    <Fact>
    Public Sub StartMakesTheWindowWithItsIconAndFallsBackToDefaults()
        ' Only the Port Config handler is given. Cancelling it leaves the reset settings in place,
        ' and the asserts read those settings back as the defaults.
        Dim f As frmMain = Start(Sub(d) d.Cancel_Button.PerformClick())
        Assert.NotNull(f.Icon)
        Dim port As iPortSettings = f.CurrentComSetting
        Assert.Equal({1, 9600, 8}, {port.COMNumber, port.Baudrate, port.Databits})
        Assert.Equal({IO.Ports.StopBits.One, IO.Ports.Parity.None, IO.Ports.Handshake.None}, {port.Stopbits, port.Parity, port.HandShake})
        Assert.False(port.FlgIsUSBCOM)
        Dim img As iImageSettings = f.CurrentImageSettings
        Assert.True(img.FlgIsJpeg AndAlso img.FlgBatchTrans)
        Assert.Equal({75, 1}, {img.JpegQuality, img.SubSample})
    End Sub

    ''' <summary>
    ''' Starts the program as its Main does, on a thread of its own, cancels Port Config and closes
    ''' the main window; the program must then end.
    ''' </summary>
    <Fact>
    Public Sub ClosingTheMainWindowEndsTheProgram()
        ' The program gets a thread of its own because app.Run blocks until the program ends.
        ' IsBackground keeps a program that never ends from holding the test process, and Join
        ' gives it 20 s.
        Dim program As New Threading.Thread(
            Sub()
                ' The timer polls every 50 ms. It cancels Port Config while that dialog is open,
                ' and once the dialog is gone it closes the main window. The answered flag keeps
                ' the timer from closing the window before Port Config has shown.
                Dim tm As New Timer With {.Interval = 50}, answered As Boolean = False
                AddHandler tm.Tick, Sub()
                                        Dim port As ComSetting = Application.OpenForms.OfType(Of ComSetting)().FirstOrDefault()
                                        If port IsNot Nothing Then
                                            answered = True
                                            port.Cancel_Button.PerformClick()
                                        ElseIf answered Then
                                            tm.Dispose()
                                            Main.Close()
                                        End If
                                    End Sub
                tm.Start()
                Dim app As New Global.ContinuousShootTest.My.MyApplication()
                app.Run({})
            End Sub) With {.IsBackground = True}
        ' Windows Forms needs a single-threaded apartment, and the apartment state has to be set
        ' before the thread starts.
        program.SetApartmentState(Threading.ApartmentState.STA)
        program.Start()
        Assert.True(program.Join(20000), "the program still runs")
    End Sub

    <Fact>
    Public Sub PortConfigShowsTheSettingsSavesThemOnOkAndKeepsThemOnCancel()
        ' The stored values differ from every default, so the shown texts prove the dialog reads
        ' the saved settings. Stop bits Two appears in the box as "2".
        Dim saved As New iPortSettings
        saved.SetValues(True, 3, 19200, 7, IO.Ports.StopBits.Two, IO.Ports.Parity.Even, IO.Ports.Handshake.RequestToSend)
        Settings.PortSettingParams = saved
        Settings.Save()
        Dim shown() As String = Nothing, keptOpen As Boolean = False
        Start(Sub(d)
                  shown = {d.rbtUSBCOM.Checked.ToString(), d.cboCOMNum.Text, d.cboBaudrate.Text, d.cboDataBits.Text, d.cboStopBits.Text, d.cboParity.Text, d.cboHandShake.Text}
                  ' A COM number typed as text is told and leaves the dialog open; caught here, a
                  ' failed conversion would stop the message loop with a dialog of its own.
                  Dim told As Func(Of Boolean) = ExpectMessage()
                  d.cboCOMNum.Text = "COM2"
                  Try
                      d.OK_Button.PerformClick()
                      ' If the conversion throws, the Catch leaves keptOpen False, and the assert
                      ' below fails instead of the message loop stopping.
                      keptOpen = told() AndAlso d.Visible
                  Catch ex As InvalidCastException
                  End Try
                  ' These valid choices are what the saved port settings must equal later.
                  ' Handshake index 1 corresponds to XOnXOff in chosen.
                  d.rbtRS232C.Checked = True
                  d.cboCOMNum.Text = "2"
                  d.cboBaudrate.SelectedItem = "38400"
                  d.cboDataBits.SelectedItem = "8"
                  d.cboStopBits.SelectedItem = "1"
                  d.cboParity.SelectedItem = "Odd"
                  d.cboHandShake.SelectedIndex = 1
                  d.OK_Button.PerformClick()
              End Sub, Sub(d) d.Cancel_Button.PerformClick())
        Assert.Equal({"True", "3", "19200", "7", "2", "Even", "RequestToSend"}, shown)
        Assert.True(keptOpen)

        Dim chosen As New iPortSettings
        chosen.SetValues(False, 2, 38400, 8, IO.Ports.StopBits.One, IO.Ports.Parity.Odd, IO.Ports.Handshake.XOnXOff)
        ' CloseMain and Reload make the second start read the stored settings back. That start
        ' picks 300 baud and then cancels, so the assert checks both that OK saved the settings
        ' and that Cancel kept them.
        CloseMain()
        Settings.Reload()
        Dim f As frmMain = Start(Sub(d)
                                     d.cboBaudrate.SelectedItem = "300"
                                     d.Cancel_Button.PerformClick()
                                 End Sub)
        Assert.Equal(chosen, f.CurrentComSetting)
    End Sub

    <Fact>
    Public Sub ImageConfigOkSavesAndSendsTheSettingsAndReportsAFailedSend()
        Using scanner As New StandIn(Picture())
            Start(Sub(d) d.OK_Button.PerformClick(), Sub(d)
                                                         d.cboImageFormat.SelectedIndex = 0
                                                         d.nudJpegQuality.Value = 50
                                                         d.cboSubSample.SelectedIndex = 2
                                                         d.cboTransmissionMode.SelectedIndex = 0
                                                         d.OK_Button.PerformClick()
                                                     End Sub)
            Assert.Contains("< [DE7Q5Q0Q0Q0Q0Q3[DE7Q4Q0Q0Q0Q5Q0[DE7Q6Q0Q0Q0Q0Q0[DE7Q2Q0Q0Q0Q0Q4[DE7Q2Q1Q0Q0Q0Q4Z1", scanner.Log)
        End Using
        Settings.Reload()
        Dim img As iImageSettings = Settings.ImageSettingParams
        Assert.False(img.FlgIsJpeg OrElse img.FlgBatchTrans)
        Assert.Equal({50, 2}, {img.JpegQuality, img.SubSample})

        Dim failed As Func(Of Boolean) = ExpectMessage()
        Dim answered As Func(Of Boolean) = Expect(Of ImageSetting)(Sub(d) d.OK_Button.PerformClick())
        Main.cmdOpenOutputSettings.PerformClick()
        Pump(Function() answered() AndAlso failed())
    End Sub

    <Theory>
    <InlineData(False, True)>
    <InlineData(False, False)>
    <InlineData(True, True)>
    <InlineData(True, False)>
    Public Sub ContinuousShootShowsTheScannersPictureAndStoppingClosesThePort(ByVal jpeg As Boolean, ByVal all As Boolean)
        Using scanner As New StandIn(Picture())
            ' Two shots make Continuous Shoot repeat, and after it stops the port must be closed.
            Dim f As frmMain = Start(Sub(d) d.OK_Button.PerformClick(), Sub(d) Configure(d, jpeg, all))
            Shoot(f, scanner, 2)
            Assert.False(f.SC.Port.IsOpen)
            Dim shown(,) As Integer = GrayOf(f.PictureBox1.Image), sent(,) As Integer = GrayOf(Picture())
            Assert.Equal({20, 30}, {shown.GetLength(0), shown.GetLength(1)})
            ' diff sums the absolute differences over all 600 pixels. The JPEG bound of 1800
            ' allows an average of 3 gray levels per pixel.
            Dim diff As Integer = 0
            For y As Integer = 0 To 19
                For x As Integer = 0 To 29
                    diff += Math.Abs(shown(y, x) - sent(y, x))
                Next
            Next
            ' JPEG loses a little; BMP is exact.
            Assert.InRange(diff, 0, If(jpeg, 600 * 3, 0))
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ContinuousShootRaisesTheRateThroughFactoryModeOnlyOnRs232c(ByVal usb As Boolean)
        Using scanner As New StandIn(Picture())
            Dim f As frmMain = Start(Sub(d)
                                         d.rbtUSBCOM.Checked = usb
                                         d.OK_Button.PerformClick()
                                     End Sub, Sub(d) d.Cancel_Button.PerformClick())
            Shoot(f, scanner, 1)
            Dim log As List(Of String) = scanner.Log.ToList()
            If usb Then
                Assert.DoesNotContain(log, Function(l) l.StartsWith("< [X.Z") OrElse l.StartsWith("rate"))
            Else
                Dim factory As Integer = log.IndexOf("< [X.Z[ED8"), up As Integer = log.IndexOf("rate 115200")
                Assert.InRange(factory, 0, up)
                Assert.InRange(up, 0, log.IndexOf("< [DE1"))
                ' The last line printed must be the return to 9600, sent after shooting stops.
                Assert.Equal("rate 9600", log.Last())
            End If
        End Using
    End Sub

    <Fact>
    Public Sub SaveImageWritesTheShownPictureAddingAMissingExtension()
        Dim f As frmMain
        Using scanner As New StandIn(Picture())
            f = Start(Sub(d) d.OK_Button.PerformClick(), Sub(d) Configure(d, False, True))
            Shoot(f, scanner, 1)
        End Using
        ' Type 1 with the bare name "shot" must produce shot.bmp. With type 2, the name that
        ' already ends in .jpg is kept, and the file must be JPEG.
        SaveAs(f, "shot", 1)
        SaveAs(f, "shot2.jpg", 2)
        Using bmp As Image = Image.FromFile(Path.Combine(Work, "shot.bmp")), jpg As Image = Image.FromFile(Path.Combine(Work, "shot2.jpg"))
            Assert.Equal(Imaging.ImageFormat.Bmp, bmp.RawFormat)
            Assert.Equal(GrayOf(f.PictureBox1.Image), GrayOf(bmp))
            Assert.Equal(Imaging.ImageFormat.Jpeg, jpg.RawFormat)
        End Using
    End Sub

    ''' <summary>Presses Save Image and answers the file dialog with a name and a type.</summary>
    Private Shared Sub SaveAs(ByVal f As frmMain, ByVal name As String, ByVal type As Integer)
        ' The dialog is found as any form other than the main window. Its type box is the
        ' drop-down list and its name box is the editable combo. type counts from 1, the combo
        ' from 0.
        Dim answered As Func(Of Boolean) = Expect(Of Form)(
            Sub(d)
                Dim boxes As List(Of ComboBox) = Controls(d).OfType(Of ComboBox)().ToList()
                boxes.First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDownList).SelectedIndex = type - 1
                boxes.First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Path.Combine(Work, name)
                Controls(d).OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
            End Sub, Function(d) TypeOf d IsNot frmMain)
        f.cmdSaveImage.PerformClick()
        Pump(answered)
    End Sub

    ''' <summary>
    ''' c.Controls holds only direct children, so recursion collects every nested control, each
    ''' parent before its own children; c itself is not included.
    ''' </summary>
    Private Shared Function Controls(ByVal c As Control) As List(Of Control)
        Dim all As New List(Of Control)
        For Each child As Control In c.Controls
            all.Add(child)
            all.AddRange(Controls(child))
        Next
        Return all
    End Function
End Class
