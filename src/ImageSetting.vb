''' <summary>
''' Edits image settings in a modal dialog. The caller assigns TempImageSettings before showing the
''' form, and the Shown handler copies it into the controls. OK reads the controls back into
''' TempImageSettings and returns DialogResult.OK. Cancel closes without changing TempImageSettings.
''' </summary>
Public Class ImageSetting
    Public TempImageSettings As ContinuousShootTest.Define.iImageSettings

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.TempImageSettings = Me.ImageSettingConrols
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Property ImageSettingConrols() As Define.iImageSettings
        Get
            Dim RetValue As New Define.iImageSettings
            With RetValue
                ' Index 1, the second item added in New, means True: "All", "有効" or "JPEG".
                .FlgBatchTrans = (Me.cboTransmissionMode.SelectedIndex = 1)
                .FlgExecABC = (Me.cboEnableABC.SelectedIndex = 1)
                .FlgIsJpeg = (Me.cboImageFormat.SelectedIndex = 1)
                .JpegQuality = Convert.ToInt32(Me.nudJpegQuality.Value)
                ' The raw index is stored: 0, 1 and 2 stand for 1/1, 1/2 and 1/4.
                .SubSample = Me.cboSubSample.SelectedIndex
            End With
            Return RetValue
        End Get
        Set(ByVal Value As Define.iImageSettings)
            Me.cboTransmissionMode.SelectedIndex = CInt(IIf(Value.FlgBatchTrans, 1, 0))
            Me.cboEnableABC.SelectedIndex = CInt(IIf(Value.FlgExecABC, 1, 0))
            Me.cboImageFormat.SelectedIndex = CInt(IIf(Value.FlgIsJpeg, 1, 0))
            ' NumericUpDown throws if JpegQuality lies outside its Minimum to Maximum range.
            Me.nudJpegQuality.Value = Value.JpegQuality
            Me.cboSubSample.SelectedIndex = Value.SubSample
        End Set
    End Property

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        With Me.cboEnableABC.Items
            ' The item order must match the indices the property reads and writes.
            .AddRange(New String() {"無効", "有効"})
        End With
        With Me.cboImageFormat.Items
            .AddRange(New String() {"BMP", "JPEG"})
        End With
        With Me.cboSubSample.Items
            .AddRange(New String() {"1/1 × 1/1", "1/2 × 1/2", "1/4 × 1/4"})
        End With
        With Me.cboTransmissionMode.Items
            .AddRange(New String() {"Part", "All"})
        End With
    End Sub

    Private Sub ImageSetting_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Running in Shown picks up a TempImageSettings value assigned after New.
        Me.ImageSettingConrols = Me.TempImageSettings
    End Sub
End Class
