' Drives a serially connected scanner from a Windows form. It opens the port with persisted
' settings, sends a start request, and hands the port to a clsCapture object that draws the
' captured image in PictureBox1. A single shot opens and closes the port within one click.
' Continuous shooting runs a worker thread that keeps the port open and loops until the checkbox
' is cleared or Cap.Flg_CancelShoot is set. Port and image settings are loaded on Load, offered in
' dialogs on Shown, and saved to My.Settings whenever a dialog returns OK.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Configuration
Public Class frmMain
    Public SC As New Scanner
    ''' <summary>
    ''' Replaced by a new clsCapture on every shot and read by the cancel, save and closing
    ''' handlers; it stays Nothing until the first shot starts.
    ''' </summary>
    Private Cap As clsCapture
    Private ShootThread As Thread
    Public CurrentComSetting As iPortSettings
    Public CurrentImageSettings As iImageSettings
    ''' <summary>
    ''' Records whether the port dialog returned OK, so frmMain_Shown opens the image dialog only
    ''' after port settings were accepted.
    ''' </summary>
    Private m_ComSettingOK_Pushed As Boolean = False
    Private m_InitializeConfig As Boolean = False
#Region "SmartCodeDLL"
    '======================================================================
    '   Connect or Disconnect to Scanner via Serialport.
    '======================================================================
    Public Function PortOpenClose(ByVal connect As Boolean) As Boolean
        ' Returns False only when the connect attempt fails; disconnecting always reports True.
        If (connect) Then
            ' The current settings are applied to the port on every connect, so settings saved
            ' from the port dialog take effect at the next shot without a restart.
            SetComPort(SC.Port, True)
            If (SC.Connect = False) Then Return False
        Else
            Call SC.Disconnect()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Enables shooting controls and disables the port-settings button while connected, so the port
    ''' cannot be reconfigured while it is in use.
    ''' </summary>
    Private Sub EnableConnectLinkButtons(ByVal connected As Boolean)
        cmdShoot.Enabled = connected
        chkContinuousShoot.Enabled = connected
        cmdOpenOutputSettings.Enabled = connected
        cmdOpenComSettings.Enabled = Not connected
    End Sub

    '======================================================================
    '   Com-Port-Setting Button Click Event.
    '   ・Open Port-Settings form
    '======================================================================
    Private Sub cmdOpenComSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpenComSettings.Click
        Dim objFrmComSettings As New ComSetting
        Dim result As DialogResult = objFrmComSettings.ShowDialog()
        ' On OK, CurrentComSetting is persisted as it stands, and the outcome is kept for
        ' frmMain_Shown.
        If result = Windows.Forms.DialogResult.OK Then Call SavePortSettings()
        m_ComSettingOK_Pushed = (result = Windows.Forms.DialogResult.OK)
    End Sub

    ''' <summary>
    ''' blnUSB is ByRef and is overwritten from FlgIsUSBCOM, so the passed value is ignored and the
    ''' caller receives the stored setting. The port name is built as "COM" plus the number, e.g. 3
    ''' gives "COM3". The same port object is returned typed as Object.
    ''' </summary>
    Public Function SetComPort(ByRef objPort As System.IO.Ports.SerialPort, Optional ByRef blnUSB As Boolean = True) As Object
        With objPort
            blnUSB = Me.CurrentComSetting.FlgIsUSBCOM
            .PortName = "COM" & Me.CurrentComSetting.COMNumber
            .BaudRate = Me.CurrentComSetting.Baudrate
            .Parity = Me.CurrentComSetting.Parity
            .DataBits = Me.CurrentComSetting.Databits
            .StopBits = Me.CurrentComSetting.Stopbits
            .RtsEnable = False
            .DtrEnable = True
            .NewLine = vbCr                         'Carriage return.
            .Handshake = Me.CurrentComSetting.HandShake
        End With
        Return objPort
    End Function
#End Region
#Region "SingleShoot"

    '======================================================================
    '   Simple Shoot Button Click Event.
    '   ・Disconnect and Connect Serial Port for each shooting.
    '======================================================================
    Private Sub cmdShoot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShoot.Click
        Dim flg_ChangeBaudrate As Boolean
        Dim sRec As String

        Try
            If Not (PortOpenClose(True)) Then Exit Sub
            ' The request argument depends on FlgExecABC: 1 when it is set, otherwise 2.
            SC.Send("[DE0" & QQ(IIf(CurrentImageSettings.FlgExecABC, 1, 2), 1))
            sRec = SC.ReadS(5000, 0, vbCr, 0, False)

            ' A capture starts only if the reply contains "OK"; otherwise the click ends without a
            ' message and Finally closes the port.
            If sRec.Contains("OK") Then
                Cap = New clsCapture(SC.Port, New ShootOption(AREA_WVGA_FULL, 1, False, -1, -1, True, 50, 0), PictureBox1, 1.0F, Nothing, 16)
                ' During the shot only Cancel stays usable, and every button that could start
                ' another shot or change settings is disabled.
                Cap.EnableCotrolsDuringShooting = {cmdCancel}
                Cap.DisableCotrolsDuringShooting = {cmdShoot, chkContinuousShoot, cmdOpenOutputSettings, cmdOpenComSettings, cmdSaveImage}
                Cap.ShootOption.Flg_IsDE1Command = True
                ' If CheckFlgAutoSpeedUp returns True, the port is switched to 9600 for the
                ' capture. If that switch fails, the flag is already True, so Finally still
                ' attempts to restore the configured rate.
                flg_ChangeBaudrate = CheckFlgAutoSpeedUp(SC.Port)
                If (flg_ChangeBaudrate) Then
                    If Not (SC.ChangeBaudRateTemporarily(True, 9600, 0)) Then
                        MsgBox(Bi("ボーレートの自動変更に失敗しました", "Failed to change baudrate!"))
                        Exit Sub
                    End If
                End If
                Cap.Shoot()
            End If
        Finally
            ' The nested Try ensures the port is closed even if restoring the baud rate throws.
            Try
                If flg_ChangeBaudrate Then
                    SC.ChangeBaudRateTemporarily(False, Me.CurrentComSetting.Baudrate, 0)
                End If
            Finally
                Call PortOpenClose(False)
            End Try
        End Try
    End Sub
#End Region

#Region "Continuous Shoot"
    '======================================================================
    '   Continuous Shoot CheckBox Click Event.
    '   ・Keep Connection to the Scanner
    '======================================================================

    Private Sub chkContinuousShoot_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkContinuousShoot.CheckedChanged
        ' While continuous shooting is checked, Cancel is the only enabled control among these, so
        ' no single shot or settings change can touch the open port.
        For Each ctrl As Control In New Control() {cmdShoot, cmdOpenOutputSettings, cmdOpenComSettings, cmdSaveImage}
            ctrl.Enabled = Not chkContinuousShoot.Checked
        Next
        For Each ctrl As Control In New Control() {cmdCancel}
            ctrl.Enabled = chkContinuousShoot.Checked
        Next
        If chkContinuousShoot.Checked Then
            ' The worker owns the port from open to close, and the UI thread only signals it
            ' through the checkbox and Cap.Flg_CancelShoot.
            ShootThread = New Thread(AddressOf ContinuousShoot)
            ShootThread.Start()
        Else
            ' Unchecking only tells the worker to stop. The button stays disabled, and messages
            ' are pumped, until the worker has ended and its Finally has closed the port, so
            ' shooting can't restart on a port that is still open or not yet opened.
            chkContinuousShoot.Enabled = False
            Do
                Application.DoEvents()
            Loop While (ShootThread.IsAlive)
            chkContinuousShoot.Enabled = True
            chkContinuousShoot.Select()
        End If
        Application.DoEvents()
    End Sub
    '======================================================================
    '   Release Serial Port.
    '   ・Release port when stop continous shooting.
    '======================================================================
    Private Sub ContinuousShoot()
        Dim flg_ChangeBaudrate As Boolean
        Try
            ' Cap is created before the port is opened, so Cancel always finds an object once the
            ' worker has started.
            Cap = New clsCapture(SC.Port, New ShootOption(AREA_WVGA_FULL, 1, False, -1, -1, True, 50, 0), PictureBox1, 1.0F, Nothing, 99999)
            Cap.ShootOption.Flg_IsDE1Command = True

            If Not (PortOpenClose(True)) Then Exit Sub
            ' Stale bytes are discarded, with a 5 ms pause between passes, until none remain, so
            ' the first reply read is a response to this session's request.
            Do While (SC.Port.BytesToRead <> 0)
                SC.Port.DiscardInBuffer()
                Thread.Sleep(5)
            Loop
            flg_ChangeBaudrate = CheckFlgAutoSpeedUp(SC.Port)
            If (flg_ChangeBaudrate) Then
                If Not (SC.ChangeBaudRateTemporarily(True, 9600, 0)) Then
                    MsgBox(Bi("ボーレートの自動変更に失敗しました", "Failed to change baudrate!"))
                    Exit Sub
                End If
            End If
            ' One pass per frame. A missing "OK" or a failed Shoot ends the thread, and Finally
            ' restores the rate and closes the port.
            While True
                Dim sRec As String
                SC.Send("[DE0" & QQ(IIf(CurrentImageSettings.FlgExecABC, 1, 2), 1))
                sRec = SC.ReadS(5000, 0, vbCr, 0, False)
                If Not (sRec.Contains("OK")) Then Exit Sub

                If Not Cap.Shoot() Then Exit Sub
                ' Stop requests are checked only after a frame completes, so unchecking or
                ' cancelling takes effect between frames.
                If Not chkContinuousShoot.Checked OrElse Cap.Flg_CancelShoot Then Exit While
            End While
        Catch ex As Exception
            ' Exceptions from the worker are shown in a message box, and Finally still restores
            ' the baud rate and closes the port.
            MsgBox(ex.Message)
            Exit Sub
        Finally
            Try
                If (flg_ChangeBaudrate) Then
                    SC.ChangeBaudRateTemporarily(False, Me.CurrentComSetting.Baudrate, 0)
                End If
            Finally
                Call PortOpenClose(False)
            End Try
        End Try
    End Sub

    '======================================================================
    '   Cancel Button Click Event.
    '   ・Stop continuous shooting.
    '======================================================================
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Reaches whichever capture was created last; ContinuousShoot reads this flag after each
        ' frame.
        Cap.Flg_CancelShoot = True
    End Sub

    '======================================================================
    '   Save Button Click Event.
    '   ・Save current picture to files.
    '======================================================================
    Private Sub cmdSaveImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSaveImage.Click
        Dim dlg As New SaveFileDialog()
        dlg.Filter = "Bitmap Image(*.bmp)|*.bmp|JPEG Image(*.jpg)|*.jpg"
        ' Preselects the filter that matches the last capture's format; with no capture yet, the
        ' BMP filter stays selected.
        If Cap IsNot Nothing Then dlg.FilterIndex = IIf(Cap.ShootOption.IsJpeg, 2, 1)
        dlg.Title = Bi("名前をつけて保存", "Save Image As...")
        dlg.RestoreDirectory = False
        dlg.OverwritePrompt = True
        dlg.CheckPathExists = True
        dlg.AddExtension = True

        If (dlg.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            Dim fmt As System.Drawing.Imaging.ImageFormat = Nothing
            Select Case dlg.FilterIndex
                Case 1
                    fmt = System.Drawing.Imaging.ImageFormat.Bmp
                    ' The last four characters are compared case-insensitively. For example,
                    ' "scan.BMP" is kept, while "scan" becomes "scan.bmp". In the JPEG case,
                    ' "a.jpeg" becomes "a.jpeg.jpg".
                    If (Microsoft.VisualBasic.Right(dlg.FileName, 4).ToUpper <> ".BMP") Then dlg.FileName &= ".bmp"
                Case 2
                    fmt = System.Drawing.Imaging.ImageFormat.Jpeg
                    If (Microsoft.VisualBasic.Right(dlg.FileName, 4).ToUpper <> ".JPG") Then dlg.FileName &= ".jpg"
            End Select
            ' Nothing is written when no image has been captured.
            If (PictureBox1.Image IsNot Nothing) Then PictureBox1.Image.Save(dlg.FileName, fmt)
        End If
    End Sub
#End Region

#Region "ImgSetting"
    Private Sub cmdOpenOutputSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpenOutputSettings.Click
        Dim objFrmImageSettings As New ImageSetting
        Dim result As DialogResult
        ' The dialog starts from the current settings, and its TempImageSettings is adopted only
        ' when it returns OK.
        objFrmImageSettings.TempImageSettings = CurrentImageSettings
        result = objFrmImageSettings.ShowDialog()
        If result = Windows.Forms.DialogResult.OK Then
            Me.CurrentImageSettings = objFrmImageSettings.TempImageSettings
            Call SaveImageSettings()
            ' The new settings are already saved locally, even if sending them to the scanner
            ' fails.
            If Not (SendImageSettings()) Then
                MsgBox(Bi("設定の送信に失敗しました", "Failed to send the image configuration to scanner!"), vbExclamation)
            End If
        End If
    End Sub

    Private Function SendImageSettings() As Boolean
        Dim sSnd As String = ""
        ' All five "[DE7" blocks are joined into one string and sent in a single write ending with
        ' "Z1".
        sSnd &= "[DE7" & QQ(50, -1) & QQ(IIf(Me.CurrentImageSettings.FlgIsJpeg, 1, 3), 4)
        sSnd &= "[DE7" & QQ(40, -1) & QQ(Me.CurrentImageSettings.JpegQuality, 4)
        sSnd &= "[DE7" & QQ(60, -1) & QQ(IIf(Me.CurrentImageSettings.FlgBatchTrans, 1, 0), 4)
        ' Both entries 20 and 21 get 2 raised to SubSample; for example, SubSample 2 sends 4.
        sSnd &= "[DE7" & QQ(20, -1) & QQ((2 ^ Me.CurrentImageSettings.SubSample), 4)
        sSnd &= "[DE7" & QQ(21, -1) & QQ((2 ^ Me.CurrentImageSettings.SubSample), 4)

        Try
            If (SC.Port Is Nothing) Then Return False
            If Not (PortOpenClose(True)) Then Return False
            Dim sRec As String
            SC.Send(sSnd & "Z1")
            ' Success requires only that the reply contains a carriage return; a timeout or an
            ' exception returns False, and Finally still closes the port.
            sRec = SC.ReadS(1000, 20, "", 0, False)
            If Not (sRec.Contains(vbCr)) Then Return False
        Catch ex As Exception
            Return False
        Finally
            Call PortOpenClose(False)
        End Try
        Return True
    End Function

#End Region

#Region "Configuration"
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Disabling maximize and using a fixed border keeps the form at its designed size.
        Me.MaximizeBox = False
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        Call LoadSettings()

    End Sub
    Private Sub frmMain_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' At startup, the port dialog always opens first. The image dialog follows only if it
        ' returned OK, because sending image settings needs a usable port configuration.
        Call Me.cmdOpenComSettings.PerformClick()
        If (m_ComSettingOK_Pushed) Then
            Call Me.cmdOpenOutputSettings.PerformClick()
        End If
    End Sub

    Private Sub SaveSettings()
        Call SavePortSettings()
        Call SaveImageSettings()
    End Sub

    Private Sub SavePortSettings()
        My.Settings.Default.PortSettingParams = Me.CurrentComSetting
        My.Settings.Default.Save()
    End Sub

    Private Sub SaveImageSettings()
        My.Settings.Default.ImageSettingParams = Me.CurrentImageSettings
        My.Settings.Default.Save()
    End Sub

    Private Sub LoadSettings()
        Me.CurrentComSetting = My.Settings.Default.PortSettingParams
        ' A COM number of 0 is taken to mean no settings were ever saved, so defaults are applied;
        ' a JPEG quality of 0 is treated the same way below.
        If (Me.CurrentComSetting.COMNumber = 0) Then Me.CurrentComSetting.SetDefaultValues()

        Me.CurrentImageSettings = My.Settings.Default.ImageSettingParams
        If (Me.CurrentImageSettings.JpegQuality = 0) Then Me.CurrentImageSettings.SetDefaultValues()
    End Sub

    ''' <summary>
    ''' Deletes the per-user settings file and exits. If opening the configuration throws, the file
    ''' path is taken from the exception message instead.
    ''' </summary>
    Private Sub InitializeConfig()
        Dim filePath As String = ""
        Try
            filePath = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal).FilePath
        Catch ex As Exception
            filePath = System.Text.RegularExpressions.Regex.Match(ex.Message, "C:\\.*user.config").Groups(0).Value
        End Try
        If File.Exists(filePath) Then File.Delete(filePath)
        Me.m_InitializeConfig = True
        Me.Close()
        Me.Dispose(True)
        Application.Exit()
    End Sub

#End Region

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Clearing the checkbox runs its handler, which waits for the worker to end. The loop then
        ' pumps messages until the capture's port reports closed, so the form never closes while
        ' the port is open.
        If (chkContinuousShoot.Checked) Then
            Application.DoEvents()
            chkContinuousShoot.Checked = False
            Application.DoEvents()
            Do
                Application.DoEvents()
            Loop While (Cap.ShootPort.IsOpen)
        End If

    End Sub

    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Disposing the form and then exiting ends the message loop and the application after the
        ' form closes.
        Me.Dispose(True)
        Application.ExitThread()
        Application.Exit()
    End Sub
End Class
