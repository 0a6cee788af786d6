Imports System.IO.Ports

Public Class ComSetting

    '所定のBoxから選択された値を，指定されたポートにセットする．
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Parity and handshake are cast from the list index, so the item order must match the enum
        ' values. Stop bits are cast from the item text, where "1" and "2" equal StopBits.One and
        ' Two. The COM box is editable, so typed text that is not a number keeps the dialog open.
        Dim comNumber As Integer
        If Not Integer.TryParse(cboCOMNum.Text, comNumber) Then
            MsgBox(Bi("COM番号を数字で入力してください", "Enter the COM number as a number!"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        frmMain.CurrentComSetting.SetValues( _
        rbtUSBCOM.Checked, _
        comNumber, _
        CInt(cboBaudrate.SelectedItem), _
        CInt(cboDataBits.SelectedItem), _
        CType(CInt(cboStopBits.SelectedItem), System.IO.Ports.StopBits), _
        CType(cboParity.SelectedIndex, System.IO.Ports.Parity), _
        CType(cboHandShake.SelectedIndex, System.IO.Ports.Handshake))

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    '初期設定
    Public Sub New()
        Me.InitializeComponent()

        'set ComboBox (cboBaudrate)
        Dim i As Integer
        For i = 0 To UBound(Define.BAUD_ARRAY)
            Me.cboBaudrate.Items.Add(Define.BAUD_ARRAY(i).ToString)
        Next i

        'set ComboBox (cboDataBits)
        Me.cboDataBits.Items.AddRange(New String() {"7", "8"})

        'set ComboBox (cboStopBit)
        Me.cboStopBits.Items.AddRange(New String() {"1", "2"})

        'set ComboBox (cboParity)
        Me.cboParity.Items.AddRange(New String() {"None", "Odd", "Even"})

        'set ComboBox (cboHandshake)
        For i = 0 To 3
            ' Items are added in enum order 0 to 3, so each index equals its Handshake value.
            Me.cboHandShake.Items.Add(CType(i, Handshake).ToString)
        Next i
    End Sub



    'メインフォームの値をコントロールに反応させる．
    Private Sub ComSetting_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        With frmMain
            ' Text is set rather than SelectedItem because the COM box also accepts typed numbers.
            Me.cboCOMNum.Text = CStr(.CurrentComSetting.COMNumber)
            Me.cboBaudrate.SelectedItem = .CurrentComSetting.Baudrate.ToString
            Me.cboDataBits.SelectedItem = .CurrentComSetting.Databits.ToString
            Me.cboStopBits.SelectedItem = (CInt(.CurrentComSetting.Stopbits)).ToString
            ' The Parity name is matched against the item text. Mark and Space have no item, so
            ' they match nothing.
            Me.cboParity.SelectedItem = (.CurrentComSetting.Parity).ToString
            Me.cboHandShake.SelectedIndex = CInt(.CurrentComSetting.HandShake)
            Me.rbtUSBCOM.Checked = .CurrentComSetting.FlgIsUSBCOM
        End With
    End Sub

    'cboCOMNumでの取得
    Private Sub cboCOMNum_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cboCOMNum.Click
        COM_SetPortName(Me.cboCOMNum)
    End Sub

End Class
