Imports ContinuousShootTest.Define

Public Class StartTests
    <Fact>
    Public Sub StartMakesTheWindowWithItsIconAndFallsBackToDefaults()
        Global.ContinuousShootTest.My.Settings.Default.Reset()
        Try
            Dim f As frmMain = ShowMain(Sub(d) d.Cancel_Button.PerformClick())
            Assert.NotNull(f.Icon)
            Dim port As iPortSettings = f.CurrentComSetting
            Assert.Equal({1, 9600, 8}, {port.COMNumber, port.Baudrate, port.Databits})
            Assert.Equal(IO.Ports.StopBits.One, port.Stopbits)
            Assert.Equal(IO.Ports.Parity.None, port.Parity)
            Assert.Equal(IO.Ports.Handshake.None, port.HandShake)
            Assert.False(port.FlgIsUSBCOM)
            Dim img As iImageSettings = f.CurrentImageSettings
            Assert.True(img.FlgIsJpeg And img.FlgBatchTrans)
            Assert.Equal({75, 1}, {img.JpegQuality, img.SubSample})
        Finally
            CloseMain()
        End Try
    End Sub
End Class
