' Captures one image from a device over a serial port and shows it in a PictureBox while it
' arrives. Shoot sizes ShotImage and ImagePixel, disables the listed controls, then runs one of
' two receive loops: GetImgData sends a shoot command and reads framed records with NAK, ACK and
' checksum handling, while GetR3BufferImgData reads one raw block. Both loops append serial input
' to ReadBuffer at PreviousReadBufferLength, poll the cancel flags and the timeout flag set by the
' timer tick, and copy pixel bytes into ImagePixel. MakeImageBitmap or MakeJpeg then rebuild
' ShotImage, which is shown through an Invoke on the PictureBox. Shoot's Finally block sends
' gcom_ETB, drains the port, restores the saved baud rate and re-enables controls, whatever the
' outcome.
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Text
Imports System.IO.Ports


Public Class clsCapture
    ''全てのシリアルポート
    Public ShootPort As SerialPort

    ''画像取得用バッファ
    Private ReadBuffer(4096) As Byte

    ''1回のRead()で読み込んだバイト数
    Private PreviousReadBufferLength As Integer

    ''Shootの結果を表示するTextbox
    Public REF_ImageInfoTextBox As TextBox = Nothing

    ''メインフレームのPictureBox
    Public REF_DisplayPictureBox As PictureBox
    ''表示倍率
    Public DisplayRatio As Single = 1.0!

    ''Shoot中に無効化するコントロールの配列
    Public DisableCotrolsDuringShooting() As Control = Nothing

    ''Shoot中に有効化するコントロールの配列
    Public EnableCotrolsDuringShooting() As Control = Nothing

    ''' <summary>
    ''' Polled together with gFlg_Cancel by both receive loops; when set, the loop returns 1. Shoot
    ''' resets it to False at its start and again in its Finally block.
    ''' </summary>
    Public Flg_CancelShoot As Boolean

    ''PortはROMの関係上シリアルポートを4つまでしか開くことができず、
    ''関数終了後オープン状態を維持できません。
    ''同じポートを装置の切替などでオープンし直すと、エラー(既に開かれている)
    ''となりますのでソフトで保持します。

    ''FirePort(ShootPort)がNAK信号を受信したか
    Public Flg_PortNAK As Boolean

    ''NAK カウンタ
    Public Cnt_PortNAK As Integer

    ''1枚分の画像全体のピクセル値
    Public ImagePixel() As Byte

    ''画像の表示と保存用
    Public ShotImage As Image

    ''画像サイズを保持
    Private ShotImageSize As Size

    ''画素数を4の倍数にするための加算数を保持
    Private ShotImageWidthAddition As Integer

    ''画像データを取得中に更新を行うラインの間隔
    Public IntervalLinesOfUpdates As Integer = 16

    ''取得した画像データを時計回りに回転する方向
    Public RotateType As RotateFlipType = Nothing

    ''' <summary>
    ''' Supplies the shoot area, subsample, format, speed and command flavour that Shoot and
    ''' SendShootCommand read.
    ''' </summary>
    Public ShootOption As ShootOption ''frmMainから取得

    ''Shoot中に変化しうる設定のフィールド
    Public Info As ImgInf = Nothing

    ''1行のヘッダ長
    Private Const LINE_HEADHER_LENGTH As Integer = 7

    ''1行のフッダ長
    Private Const LINE_FOOTER_LENGTH As Integer = 3

    ''イメージオプション情報長
    Private Const IMAGE_INFO_LENGTH As Integer = 256


    ''Timeout handling
    Friend WithEvents Timer_CaptureTimeOut As New Timer
    ''Port timeout boolean flag
    Private Flg_CaptureTimeOut As Boolean = False
    ''Timeout
    Public TimeOutValue As Integer
    ''Tick time count
    Private StartTickTime As Integer
    ''' <summary>
    ''' Runs every 500 ms, as set in the constructor, and compares the milliseconds since the last
    ''' TimerStart with TimeOutValue. With TimeOutValue 3000, the first tick after 3 s of silence
    ''' stops the timer. If Cnt_PortNAK is below zero, or if the user answers Yes, the timer
    ''' restarts and Flg_PortNAK is raised, so GetImgData sends a NAK on its next pass. Otherwise
    ''' Flg_CaptureTimeOut is set, and the read loops return -11.
    ''' </summary>
    Private Sub Timer_CaptureTimeOut_Tick(ByVal sender As Object, _
 ByVal e As System.EventArgs) Handles Timer_CaptureTimeOut.Tick

        ''if tick count is greater than specified time throw error
        If (Environment.TickCount - StartTickTime > Me.TimeOutValue) Then
            ''Stop timer
            Me.Timer_CaptureTimeOut.Stop()

            If Not Me.Cnt_PortNAK > -1 OrElse MsgBox(Bi("画像取得に時間がかかっています。待ち続けますか？", "It is taking longer time to transfer image. Do you still wait?"), _
MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ''Return to wait
                TimerStart()
                Me.Flg_PortNAK = True
            Else
                ''Set timeout class flag
                Me.Flg_CaptureTimeOut = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each received chunk calls this, so the timeout counts time since the last data, not since
    ''' the capture began.
    ''' </summary>
    Private Sub TimerStart()
        Me.Timer_CaptureTimeOut.Enabled = True
        Me.Flg_CaptureTimeOut = False
        Me.StartTickTime = Environment.TickCount
        Me.Timer_CaptureTimeOut.Start()
    End Sub
    ''' <summary>
    ''' Clearing Flg_CaptureTimeOut here keeps a timeout left from an earlier shot from ending the
    ''' next read loop at once.
    ''' </summary>
    Private Sub TimerStop()
        Me.Timer_CaptureTimeOut.Stop()
        Me.Timer_CaptureTimeOut.Enabled = False
        Me.Flg_CaptureTimeOut = False
    End Sub

    ''コンストラクタ
    Public Sub New(ByRef objPort As IO.Ports.SerialPort, _
                    ByRef shootOption As ShootOption, _
                    ByRef objPictureBox As PictureBox, _
                    ratio As Single, _
                    ByRef objImageInfoTextBox As TextBox, _
                    Optional ByVal intervalLines As Integer = 16)
        ' The port is kept open by the caller, and this class only reads and writes it.
        ShootPort = objPort
        Me.ShootOption = shootOption
        If objPictureBox IsNot Nothing Then Me.REF_DisplayPictureBox = objPictureBox
        If objImageInfoTextBox IsNot Nothing Then Me.REF_ImageInfoTextBox = objImageInfoTextBox
        Me.DisplayRatio = ratio
        ''描画スピード向上のため、（スピードは落ちるが）隔行表示
        Me.IntervalLinesOfUpdates = intervalLines
        ''9600Bps程度は要注意

        ''Timer properties
        Me.Timer_CaptureTimeOut.Interval = 500
    End Sub
    ''' <summary>
    ''' Returns True only when the chosen receive routine returns 0; every other code becomes a
    ''' message box shown from the Finally block. The image size is the shoot area divided by the
    ''' subsample and truncated; a 1280 by 960 area with SubSample 2 gives 640 by 480.
    ''' </summary>
    Public Function Shoot() As Boolean

        ''出力画像サイズを元に、イメージを用意する
        SetupImageSize(New Size(Truncate(Me.ShootOption.ShootArea.Width / Me.ShootOption.SubSample), _
                                Truncate(Me.ShootOption.ShootArea.Height / Me.ShootOption.SubSample)))
        Dim errMsg As String = ""
        ' Saved before SendShootCommand can raise the baud rate, so the Finally block can put the
        ' port back to its earlier speed.
        Dim _ShootPrtBaudRate As Integer = 0
        Try
            Application.UseWaitCursor = True
            TimerStop()
            Me.Flg_CancelShoot = False

            _ShootPrtBaudRate = Me.ShootPort.BaudRate
            Call Me.ChangeEnabled(False)
            If Me.REF_ImageInfoTextBox IsNot Nothing Then Me.REF_ImageInfoTextBox.Text = ""
            Application.DoEvents()
            Call Me.Clear_PortBuffer()
            ' Starts at a nonzero value so that only an explicit 0 from a receive routine counts
            ' as success.
            Dim ret As Integer = -64 ''コマンドの復帰コードは0x0以外に
            If Me.ShootOption.Flg_GetR3BufferImgData Then
                ' The buffer must hold the whole image, because the loop reads until the count
                ' reaches the 263 header bytes plus the ImagePixel length.
                ReDim Me.ReadBuffer((Me.ShootOption.ShootArea.Width * Me.ShootOption.ShootArea.Height) + 4096)
                ' The R3 path waits up to 8 s between chunks; the command path uses 3 s, unless
                ' SendShootCommand raises it for a trigger shoot.
                Me.TimeOutValue = 8000
                ret = GetR3BufferImgData()

            Else
                ''バッファを確保
                ReDim Me.ReadBuffer(1400000)
                Me.TimeOutValue = 3000
                ret = GetImgData()

            End If
            If ret = 0 Then
                ''1枚のみ
                Return True
            Else
                TimerStop()
                Me.Flg_PortNAK = False
                ' Codes not listed here, such as the -1 that GetImgData starts with, still return
                ' False but leave errMsg empty, so no message box appears.
                Select Case ret
                    Case 1  ''キャンセルボタンが押された
                        errMsg = Bi("処理がキャンセルされました。", "The process has been canceled.")
                        ''the queued overlay happen got by last time and the photo though the buffer did write it in,
                        ''occurred of going to the screen because I didn't cancel and clear when cancel was pressed.
                        ''I didn't find a way to delete that memory on the buffer.
                    Case -3, -2 ''Port Timeout
                        errMsg = Bi("タイムアウトです。", "Timeout!") & "(" & ret & ")"
                    Case -4
                        errMsg = Bi("受信データエラー", "Received Data Error!")
                    Case -11 ''Class timeout
                        errMsg = Bi("タイムアウト！", "Timeout!")
                    Case -7
                        errMsg = Bi("出力可能な画像が存在しません！", "There is no image to output")
                End Select
                Return False
            End If
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        Finally
            ' The Finally block runs on success too, so gcom_ETB is always written and the port
            ' drained after a shot.
            TimerStop()
            System.Threading.Thread.Sleep(0)
            COMWrite(Me.ShootPort, gcom_ETB)

            Call Me.Clear_PortBuffer()
            If _ShootPrtBaudRate > 0 Then Me.ShootPort.BaudRate = _ShootPrtBaudRate
            If Not errMsg = "" Then MsgBox(errMsg, MsgBoxStyle.Information)
            Call Me.ChangeEnabled(True)
            Application.UseWaitCursor = False
            Me.Flg_CancelShoot = False
        End Try
    End Function
    ''' <summary>
    ''' Allocates ImagePixel with each row padded to a multiple of 4 bytes, which matches the stride
    ''' GDI+ uses for 8bpp bitmaps, so MakeImageBitmap can copy the whole array straight to Scan0.
    ''' For example, width 638 and height 480 give (638 + 2) × 480 = 307200 bytes. When Info already
    ''' reports 10 bits per pixel, the array is doubled to hold two bytes per pixel.
    ''' </summary>
    Private Sub SetupImageSize(imageSize As Size)
        ''イメージがずれる場合はW/4の余り分1〜3ピクセルずつ加算
        Me.ShotImageSize = imageSize
        Me.ShotImage = MakeBlankBitmap(Me.ShotImageSize)
        Me.ShotImageWidthAddition = CalcWidthAddition(Me.ShotImageSize.Width)
        ReDim Me.ImagePixel((Me.ShotImageSize.Width + Me.ShotImageWidthAddition) * Me.ShotImageSize.Height - 1)

        ''画像のインフォを調べずに行数指定して表示しないと裏の残像が残るので
        ''インフォ受信後すぐに画像を初期化したり、上書きするとなんか遅くなる

        If Info.All <> "" AndAlso Info.BitPerPixel = 10 Then ReDim Me.ImagePixel((Me.ImagePixel.Length * 2) - 1)

        ''PictureBoxのサイズモードを合わせる
        If Me.REF_DisplayPictureBox IsNot Nothing Then Me.REF_DisplayPictureBox.SizeMode = PictureBoxSizeMode.Zoom
    End Sub
    ''' <summary>
    ''' When DisableCotrolsDuringShooting is Nothing, the method exits before
    ''' EnableCotrolsDuringShooting is touched, so that second list takes effect only when the first
    ''' one is set.
    ''' </summary>
    Private Sub ChangeEnabled(ByVal bool As Boolean)
        If Me.DisableCotrolsDuringShooting Is Nothing Then Exit Sub
        For Each cntrl As Control In Me.DisableCotrolsDuringShooting
            cntrl.Enabled = bool
        Next
        If Me.EnableCotrolsDuringShooting Is Nothing Then Exit Sub
        For Each cntrl As Control In Me.EnableCotrolsDuringShooting
            cntrl.Enabled = Not bool
        Next
    End Sub
    ''' <summary>
    ''' Width 1278 gives 1278 Mod 4 = 2, so 2 padding bytes are added per row; width 1280 gives 0.
    ''' </summary>
    Private Function CalcWidthAddition(ByVal width As Integer) As Integer
        ''横を4の倍数にするボーダーを付与。1枚のみ対応
        ''4の倍数のときは0を返す
        Dim remainder As Integer = width Mod 4
        If remainder = 0 Then Return 0
        Return (4 - remainder)
    End Function
    Private Sub SendShootCommand()
        ''リクエスト
        ''{ESC}|1@OPTO,0000,X1,Y1,X2,Y2,ss,jj,i,f,p,c,wfg,s,t >>{CR}
        Dim shootRequest As String = ""
        ''Create a command for the DE-1 application
        If Me.ShootOption.Flg_IsDE1Command Then
            'ESC[DE100600
            shootRequest = gcom_ESC

            If Me.ShootOption.Flg_TriggerShoot Then
                shootRequest = shootRequest & "[DE8" & QQ(8, 3)
                ' A trigger shoot overrides the 3000 ms that Shoot set just before calling
                ' GetImgData, because this runs inside GetImgData.
                Me.TimeOutValue = 8100
            ElseIf Me.ShootOption.MemoryOrder >= 0 AndAlso Me.ShootOption.MemoryOrder <= ShootOption.MEMORY_MAX_NUMBER Then   ''MemoryOrder = -1,0〜ShootOption.MEMORY_MAX_NUMBER
                shootRequest = shootRequest & "[DE1" & QQ(Me.ShootOption.MemoryOrder, 2)
            Else
                If Me.ShootOption.MemoryOrder = -1 Then ''カスタム
                    shootRequest &= "[DE1"
                Else ''ライブビデオ
                    shootRequest = shootRequest & "[DE1" & QQ(10, -1)
                End If
            End If
            shootRequest = shootRequest & vbCr
        Else ''nsのコマンド
            ''ESC|1@OPTO,0000,0000,1279,0959,08,05,0,1,0,8,0,1,1,2,00,1234#{CR}
            ''The speed command is sent before the shoot command.
            shootRequest = gcom_ESC & IIf(Me.ShootOption.IsFix, "{4", IIf(Me.ShootOption.HighSpeed, "{{", "(("))
            shootRequest &= gcom_CR
            shootRequest = shootRequest & "@OPTO" & ","
            shootRequest = shootRequest & Me.ShootOption.ShootArea.Left.ToString("0000") & ","
            shootRequest = shootRequest & Me.ShootOption.ShootArea.Top.ToString("0000") & ","
            shootRequest = shootRequest & (Me.ShootOption.ShootArea.Right - 1).ToString("0000") & ","
            shootRequest = shootRequest & (Me.ShootOption.ShootArea.Bottom - 1).ToString("0000") & ","
            Dim subSample As Integer = Me.ShootOption.WritingSubSample
            shootRequest = shootRequest & subSample.ToString("0") & ","
            shootRequest = shootRequest & "8" & "," ''回転 0,2,4,6,8
            shootRequest = shootRequest & "0" & "," ''IntensityLevel(強度) 0未満は輝度調整モード
            shootRequest = shootRequest & Me.ShootOption.JpegQ.ToString("000") & "," ''JPEG品質
            shootRequest = shootRequest & "0" & "," ''マスク有り0無し4(4はオプションと連動)
            shootRequest = shootRequest & IIf(Me.ShootOption.IsJpeg, "1", "3") & "," ''形式 1:JPEG 3:BMP
            shootRequest = shootRequest & "0" & "," ''ハーフトーン 0:オリジン 1:ErrorDiffusion 2:Cleared
            shootRequest = shootRequest & IIf(Me.ShootOption.FlgBatchTrans, "1", "0")
            shootRequest = shootRequest & IIf(Me.ShootOption.IsFix, "," & Me.ShootOption.FixG.ToString("00") & "," & Me.ShootOption.FixS.ToString("0000"), "")
            shootRequest = shootRequest & "#" & gcom_CR
        End If
        COMWrite(Me.ShootPort, shootRequest) ''送信
        ''Wait for the transfer is completed.
        Do While Me.ShootPort.BytesToWrite > 0
            Application.DoEvents()
        Loop

        ''Set the baud rate
        If Not Me.ShootOption.Flg_IsDE1Command AndAlso Me.ShootPort.BaudRate <> 115200 AndAlso (Not frmMain.CurrentComSetting.FlgIsUSBCOM) Then
            System.Threading.Thread.Sleep(10) ''必要
            ''Shootコマンド発行されれば速度アップ
            Me.ShootPort.BaudRate = IIf(Me.ShootOption.HighSpeed, 921600, 115200)
        End If
    End Sub
    ''' <summary>
    ''' Has no declared return type, so it returns Object: a String of 85 characters taken after the
    ''' 7-byte header when byte 0 is ':', or a byte array when byte 0 is '!'. That array has 257
    ''' elements, of which 256 are copied and the last stays zero. Any other first byte returns an
    ''' empty string. GetImgData calls it only after more than 263 bytes have arrived.
    ''' </summary>
    Private Function ExtractImageInfoString(ByRef bufferWithImageInfo() As Byte)
        ''read back the header of the data.
        ''In this program, the program get the data only the correspondings with the Info of the images.
        Select Case bufferWithImageInfo(0)
            Case Asc(":") ''.nsファイル
                ''Ascii キャラクタ
                Dim asciiCharList() As Char = Array.ConvertAll(Of Byte, Char)(bufferWithImageInfo, New Converter(Of Byte, Char)(AddressOf ByteToChar))
                Dim asciiInfo() As Char = New Char(84) {}
                Array.ConstrainedCopy(asciiCharList, LINE_HEADHER_LENGTH, asciiInfo, 0, 85)
                Dim infoStr As String = ""
                For i = 0 To 84
                    infoStr &= asciiInfo(i)
                Next
                Return infoStr
            Case Asc("!"c) ''.bmp, .jpgファイル
                ''ByteArrayを返す
                Dim infoInBytes(IMAGE_INFO_LENGTH) As Byte
                Array.ConstrainedCopy(bufferWithImageInfo, LINE_HEADHER_LENGTH, infoInBytes, 0, IMAGE_INFO_LENGTH)
                Return infoInBytes ''{&H21&, &H42&, &H4D, ...
            Case Else  ''Unknown
                Return ""
        End Select
    End Function
    ''JPG/BMP用
    Private Function GetImgData() As Object
        ''ReturnValues={0:Success|1:Canceled|-4:例外エラー}
        Dim FlgSet As Boolean = False
        ' Return codes are 0 for success, 1 for cancel, -2 for too many NAKs, -4 for a bad header,
        ' -7 for no image and -11 for a timeout. The -1 start value is returned only if the
        ' receive loop is left without setting ret.
        Dim ret As Object = -1 ''コマンドの復帰コードは0x0以外に

        Call Me.SendShootCommand()
        ''撮影する画像の総バイト
        Dim ImgPixelLength As Long = 0 ''ブロックの格納先である全体バッファのオフセット
        ' Cleared so the info text of a previous shot cannot pass the header check before the new
        ' header is parsed.
        Me.Info.All = "" ''<-InfoGetFrom_ExtractImageInfoString
        ''最終行の行番号
        Dim lastLineNumber As UInteger
        Try
            ''画像受信開始
            Do  ''複数レコードに対応
                ' Each pass of the outer loop receives one record; for multi-record transfers that
                ' is one line, and for RecNum 1 it is the whole image.
                TimerStart()
                Me.Flg_PortNAK = False
                Me.Cnt_PortNAK = 0
                ''RecNo{ 1 4 5 2 3}  64行ずつ送ってくる場合に、なぜか5番目がおかしい
                ''RecNum はその回に送ってきた行数、TotalLengthOfImage はSync手前まで
                Dim RecBodyLength As Integer = -1 ''End Fromのバイトを 示す
                Do
                    If gFlg_Cancel OrElse Me.Flg_CancelShoot Then Return (1)
                    ' Flg_PortNAK comes from the timer tick or from a failed checksum. The port is
                    ' drained, the record length is forgotten and a NAK asks for a resend. The
                    ' third request returns -2 instead, because Cnt_PortNAK is reset to 0 only per
                    ' record.
                    If Me.Flg_PortNAK Then ''Sendされると(NAK後で１行を送ってくる場合)
                        Me.Flg_PortNAK = False
                        If Me.Cnt_PortNAK >= 2 Then Return (-2)
                        Me.Clear_PortBuffer()
                        RecBodyLength = -1 ''初期化
                        COMWrite(Me.ShootPort, gcom_NAK)
                        System.Threading.Thread.Sleep(10)
                        Me.Cnt_PortNAK += 1
                    End If
                    ''set timeout return
                    If Me.Flg_CaptureTimeOut Then Return -11
                    ''FirePort(ShootPort)にレコード長（250バイト)送られるまで待機
                    ''出力可能な画像がない場合はタイムアウトせずに終了する
                    If Me.ShootPort.BytesToRead > 0 Then
                        Call TryReadBuffer(Me.ReadBuffer, Me.PreviousReadBufferLength)
                        Call TimerStart()
                    End If
                    ''バッファにRecBodyLengthが与えられていなければ
                    If RecBodyLength = -1 AndAlso Me.PreviousReadBufferLength >= LINE_HEADHER_LENGTH Then
                        ' Header bytes 3 to 6 hold the body length, most significant byte first;
                        ' bytes 00 00 01 00 give 256.
                        RecBodyLength = Me.ReadBuffer(3) * 16777216 + Me.ReadBuffer(4) * 65536 + Me.ReadBuffer(5) * 256 + Me.ReadBuffer(6)
                        ''１行のデータバイト数が１未満であればエラー-7
                        ''１行のデータバイト数が+2で、データバイト数のバイトまでヌルであればエラー-7
                        If RecBodyLength < 1 OrElse (RecBodyLength = 2 AndAlso Me.ReadBuffer(8) = &H0) Then Return (-7) ''無画像
                    End If

                    ' Runs once per shot, after the 7 header bytes and 256 info bytes have
                    ' arrived. Without the DE1 command, the info must start with "img" or the call
                    ' returns -4.
                    If Not FlgSet AndAlso Me.PreviousReadBufferLength > (LINE_HEADHER_LENGTH + IMAGE_INFO_LENGTH) Then
                        Me.Info.All = Me.ExtractImageInfoString(Me.ReadBuffer)
                        ''Return -4 if the data header of transferred data is not correspond.
                        If Not Me.ShootOption.Flg_IsDE1Command AndAlso Not Mid(Me.Info.All, 1, 3) = "img" Then Return (-4)
                        If Me.REF_ImageInfoTextBox IsNot Nothing Then Me.REF_ImageInfoTextBox.Text = Me.Info.All

                        ' The last record is numbered RecNum - 1, and the outer loop ends when a
                        ' record number reaches it.
                        lastLineNumber = CUInt(Me.Info.RecNum - 1)
                        ''if bmp, jpg then do it at once.
                        If Me.ShootOption.Flg_IsDE1Command AndAlso Me.Info.FileFormat = ImgInf.FileFormatType.BMP Then
                            Call SetupImageSize(Me.Info.Size)
                        End If

                        FlgSet = True

                    End If
                    ' In single-record mode the picture is redrawn each time more than 50000 bytes
                    ' have arrived beyond what ImagePixel already holds. The copy runs to the end
                    ' of the body, and the part not yet received is still zero from the earlier
                    ' buffer clear. ImgPixelLength then moves to the number of body bytes received
                    ' so far.
                    If FlgSet AndAlso Me.Info.RecNum = 1 AndAlso (Me.PreviousReadBufferLength - ImgPixelLength) > 50000 Then
                        ''50000バイトずつエコー画面にイメージ表示
                        Dim next50000Bytes As Integer = RecBodyLength - IMAGE_INFO_LENGTH - ImgPixelLength
                        If next50000Bytes > 0 Then Array.ConstrainedCopy(Me.ReadBuffer, LINE_HEADHER_LENGTH + IMAGE_INFO_LENGTH + ImgPixelLength, Me.ImagePixel, ImgPixelLength, next50000Bytes)
                        ImgPixelLength = Me.PreviousReadBufferLength - LINE_HEADHER_LENGTH - IMAGE_INFO_LENGTH
                        ''イメージ作成
                        Select Case Me.Info.FileFormat
                            Case ImgInf.FileFormatType.JPEG
                                ' The JPEG is decoded from a copy trimmed to the bytes received so
                                ' far, so the full ImagePixel array is not resized during
                                ' reception.
                                Dim refImage() As Byte = Me.ImagePixel.Clone()
                                ''読み込んだデータでサイズをRedim
                                ReDim Preserve refImage(ImgPixelLength - 1)
                                Call Me.MakeJpeg(Me.ShotImage, refImage)
                            Case ImgInf.FileFormatType.BMP
                                Call Me.MakeImageBitmap(Me.ShotImage, Me.ImagePixel)
                        End Select
                        ''表示
                        Call Me.PicShow_SetImageData(Me.ShotImage)
                    End If
                    ' Lets the form repaint and handle the cancel button, because this loop runs
                    ' on the UI thread.
                    System.Windows.Forms.Application.DoEvents() ''<-これが重要!
                    ''１行分のデータが取得し終わっていれば
                    If Me.PreviousReadBufferLength >= LINE_HEADHER_LENGTH + RecBodyLength + LINE_FOOTER_LENGTH Then
                        If Info.RecNum = 1 Then
                            Exit Do ''ReadBufferOffset中にもうデータがあるのはエラーでない
                        Else
                            If CheckCheckSum(RecBodyLength) Then ''データチェックOK
                                Exit Do
                            Else
                                Me.Flg_PortNAK = True ''リード繰り返し
                            End If
                        End If
                    End If
                Loop

                ''End of processing of one record.
                Call TimerStop()

                ' A single record carries the whole image, so the rest of the body is copied and
                ' the outer loop ends without sending an ACK.
                If Info.RecNum = 1 Then ''一括読み込み
                    ''受信したブロックの終わりまでのサイズとセット開始位置をImagePixelに格納
                    Dim next50000Bytes As Integer = RecBodyLength - IMAGE_INFO_LENGTH - ImgPixelLength
                    If next50000Bytes > 0 Then Array.ConstrainedCopy(Me.ReadBuffer, LINE_HEADHER_LENGTH + IMAGE_INFO_LENGTH + ImgPixelLength, Me.ImagePixel, ImgPixelLength, next50000Bytes)
                    ImgPixelLength = RecBodyLength - IMAGE_INFO_LENGTH
                    Call Clear_readBuffer()
                    Exit Do
                End If

                ''Create the image from the data up to linenum.
                Dim recBodyArray() As Byte = Me.Copy_readBuffer(Me.ReadBuffer, Me.PreviousReadBufferLength)
                Call Me.Clear_readBuffer()

                Dim lineNum As Short = recBodyArray(1) * 256 + recBodyArray(2) ''Current line number.
                If lineNum >= 1 Then
                    ''受信したブロックの終わりまでのサイズとセット開始位置をImagePixelに格納
                    Array.ConstrainedCopy(recBodyArray, LINE_HEADHER_LENGTH, Me.ImagePixel, ImgPixelLength, RecBodyLength)
                    ImgPixelLength = ImgPixelLength + RecBodyLength

                    ''隔行数ラインごとに新たなブロックを書き込む
                    If Me.IntervalLinesOfUpdates > 0 AndAlso lineNum Mod Me.IntervalLinesOfUpdates = 0 Then
                        Select Case Me.Info.FileFormat
                            Case ImgInf.FileFormatType.JPEG
                                Dim refImage() As Byte = Me.ImagePixel.Clone()
                                ''読み込んだデータでサイズをRedim
                                ReDim Preserve refImage(ImgPixelLength - 1)
                                Call Me.MakeJpeg(Me.ShotImage, refImage)
                            Case ImgInf.FileFormatType.BMP
                                Call Me.MakeImageBitmap(Me.ShotImage, Me.ImagePixel)
                        End Select
                        Call Me.PicShow_SetImageData(Me.ShotImage)
                    End If
                End If
                ''Check with image height
                If lastLineNumber <= lineNum Then Exit Do
                ''3行ずつ送ってくる場合に最終行の処理を行いつつも正常数以上は取得を停止。以降、部分データは捨てる
                Call COMWrite(Me.ShootPort, gcom_ACK)
            Loop

            ''転送を打ち切る（6で十分）
            Call COMWrite(Me.ShootPort, gcom_ETB)

            ' Builds the final picture. A JPEG is trimmed to the bytes actually received before
            ' decoding; a bitmap is written from the whole padded array.
            Select Case Info.FileFormat
                Case ImgInf.FileFormatType.JPEG
                    ''読み込んだデータでサイズをRedim
                    ReDim Preserve Me.ImagePixel(ImgPixelLength - 1)
                    Call MakeJpeg(Me.ShotImage, Me.ImagePixel)
                Case ImgInf.FileFormatType.BMP
                    Call MakeImageBitmap(Me.ShotImage, Me.ImagePixel)
            End Select
            Call Me.PicShow_SetImageData(Me.ShotImage)
            ret = 0 ''Success !


        Finally '' If finished, CleanUp by the Function "Shoot()"
            ''失敗の場合は取得した画像を表示(要望によりNG)
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' The expected sum is stored as two bytes right after the body, most significant first. The
    ''' computed sum weights each body byte by its 1-based position and keeps 16 bits. For a body of
    ''' 02 03, the sum is 2 × 1 + 3 × 2 = 8, so the stored bytes must be 00 08.
    ''' </summary>
    Private Function CheckCheckSum(ByVal dataLength As Integer) As Boolean
        ''チェックサムバイトの読み込み
        Dim ChkSumActual As Integer = ReadBuffer(LINE_HEADHER_LENGTH + dataLength) * 256 + ReadBuffer(LINE_HEADHER_LENGTH + dataLength + 1)
        Dim ChkSumCalc As Integer = 0
        For i = 0 To dataLength - 1
            ChkSumCalc = (ChkSumCalc + ReadBuffer(LINE_HEADHER_LENGTH + i) * (i + 1)) And &HFFFF
        Next
        Return (ChkSumCalc = ChkSumActual)
    End Function

    ''R3 Direct Buffer
    Private Function GetR3BufferImgData() As Object
        ''R3 BufferDirect

        CommandSend(("[DD0" & QQ(272, -1)), Me.ShootPort)

        ''Start the TimerClass
        TimerStart()
        ' This path has no NAK handling, so the flag is only cleared here.
        Me.Flg_PortNAK = False
        Dim imageSize As Integer = Me.ImagePixel.Length
        Dim imgpixelLength As Long = 0
        Dim counter As Integer = 0
        Me.Info.All = ""
        Do
            If gFlg_Cancel OrElse Me.Flg_CancelShoot Then Return (1)
            If Me.Flg_CaptureTimeOut Then Return -11
            If Me.ShootPort.BytesToRead > 0 Then
                Me.TryReadBuffer(Me.ReadBuffer, Me.PreviousReadBufferLength)
                Call TimerStart()
            End If
            ''if there is data, read out while the amount of the data is slightly less than one 1/20 of the amount of bytes from the image in the buffer.
            If counter > 40000 AndAlso counter Mod 40000 = 0 Then
                ''50000バイトずつエコー画面にイメージ表示
                Dim next50000Bytes As Integer = imageSize - IMAGE_INFO_LENGTH - imgpixelLength
                Array.ConstrainedCopy(Me.ReadBuffer, LINE_HEADHER_LENGTH + IMAGE_INFO_LENGTH + imgpixelLength, Me.ImagePixel, imgpixelLength, next50000Bytes)
                Call Me.MakeImageBitmap(Me.ShotImage, Me.ImagePixel)
                Call Me.PicShow_SetImageData(Me.ShotImage)
                imgpixelLength = Me.PreviousReadBufferLength - LINE_HEADHER_LENGTH - IMAGE_INFO_LENGTH
                Application.DoEvents()
            End If
            counter += 1
        Loop While Me.PreviousReadBufferLength < LINE_HEADHER_LENGTH + IMAGE_INFO_LENGTH + Me.ImagePixel.Length

        ''TimerStop
        TimerStop()

        ''attach the rest of the image.
        Array.ConstrainedCopy(Me.ReadBuffer, LINE_HEADHER_LENGTH + IMAGE_INFO_LENGTH + imgpixelLength, Me.ImagePixel, imgpixelLength, imageSize - imgpixelLength)
        ''Create image
        Me.MakeImageBitmap(Me.ShotImage, Me.ImagePixel)
        Call Me.PicShow_SetImageData(Me.ShotImage)
        Application.DoEvents()
        Call Clear_readBuffer()
        COMWrite(Me.ShootPort, gcom_ETB)

        Return 0 ''Success !
    End Function

    ''' <summary>
    ''' Reads whatever the port holds into the free space after the offset and advances the offset
    ''' by the count read. PreviousReadBufferLength therefore holds the total received since the
    ''' last clear, not the size of one Read. Read errors are shown in a message box instead of
    ''' being raised.
    ''' </summary>
    Private Sub TryReadBuffer(ByRef refReadBuffer() As Byte, ByRef refPasteOffsetOfReadBuffer As Integer)
        Try
            ''Avaliable bytes for read out from the buffer on FirePort now.
            Dim readBytes As Integer = Me.ShootPort.Read(refReadBuffer, refPasteOffsetOfReadBuffer, refReadBuffer.Length - refPasteOffsetOfReadBuffer)
            If readBytes = 0 Then Exit Sub
            ''4セット信号で450行の時と64行の時があった
            refPasteOffsetOfReadBuffer += readBytes
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information)
        End Try
    End Sub
    Private Function Copy_readBuffer(ByRef refReadBuffer() As Byte, _
                                ByRef copyLength As Integer) As Byte()
        ''copy to a new array from the read buffer
        Dim copyReadBuffer(copyLength - 1) As Byte
        Array.Copy(refReadBuffer, copyReadBuffer, copyLength)
        Return copyReadBuffer
    End Function
    ''' <summary>
    ''' Format8bppIndexed has a 256-entry palette, and entry n is set to gray (n, n, n), so each
    ''' pixel byte is drawn as its own gray level.
    ''' </summary>
    Private Function MakeBlankBitmap(ByVal BitmapSize As Size) As Image
        ''グレースケールパレットのブランク画像
        Dim NewBitmap As New Bitmap(BitmapSize.Width, BitmapSize.Height, Imaging.PixelFormat.Format8bppIndexed)
        Dim MyColorPalette As Imaging.ColorPalette = NewBitmap.Palette
        Dim n As Integer
        For n = 0 To MyColorPalette.Entries.Length - 1
            MyColorPalette.Entries(n) = Color.FromArgb(n, n, n)
        Next
        NewBitmap.Palette = MyColorPalette
        Return NewBitmap
    End Function

    ''' <summary>
    ''' Always writes into ShotImage; refImage is not used. The whole array is copied to Scan0, so
    ''' its length must equal the bitmap's padded stride times its height, which SetupImageSize
    ''' provides. 10-bit data is first reduced to one byte per pixel.
    ''' </summary>
    Private Sub MakeImageBitmap(ByRef refImage As Image, ByRef PixelData() As Byte)
        ''First, you take a lock on a Pixel Data and create BitmapData.
        ''Lock an image
        Dim bmp As Bitmap = ShotImage
        Dim newBitmapData As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), _
                                                    Imaging.ImageLockMode.WriteOnly, _
                                                    Imaging.PixelFormat.Format8bppIndexed)
        ''write pixel data to newBitmapData.Scan0 pointer to replace bitmap source:
        Dim pixelDataFit As Byte() = Nothing
        If Me.Info.BitPerPixel = 10 Then
            ''pixel conversion 16bit to 8bit
            pixelDataFit = PixelConvert16bppTo8bpp(PixelData)
        Else
            pixelDataFit = PixelData
        End If
        System.Runtime.InteropServices.Marshal.Copy(pixelDataFit, 0, newBitmapData.Scan0, pixelDataFit.Length)
        ''When complete, you call UnlockBits() on the original Bitmap Object
        bmp.UnlockBits(newBitmapData)
    End Sub

    ''' <summary>
    ''' Keeps the second byte of each pair, so the pair 0x34 0x12 becomes 0x12, and the result is
    ''' half the length of the input.
    ''' </summary>
    Private Function PixelConvert16bppTo8bpp(ByRef pixeldata() As Byte) As Byte()
        Dim pixelByteArray8bpp(pixeldata.Length / 2 - 1) As Byte
        For i = 0 To pixelByteArray8bpp.Length - 1
            pixelByteArray8bpp(i) = pixeldata(i * 2 + 1)
        Next
        Return pixelByteArray8bpp
    End Function

    ''' <summary>
    ''' Passed Me.ShotImage ByRef, so the assignment replaces ShotImage itself. Copying into a new
    ''' Bitmap lets the decoded image be disposed and the stream closed without affecting the
    ''' result.
    ''' </summary>
    Private Sub MakeJpeg(ByRef refImage As Image, ByRef PixelData() As Byte)
        ''JPG
        Dim NewStream As New System.IO.MemoryStream
        NewStream.Write(PixelData, 0, PixelData.Length)
        Using decoded As Image = Bitmap.FromStream(NewStream)
            refImage = New Bitmap(decoded)
        End Using
        NewStream.Close()
    End Sub

    Delegate Sub PicShow_Delegate(ByRef objImg As Image)
    ''' <summary>
    ''' Built once per instance and reused for every refresh.
    ''' </summary>
    Private dlg As PicShow_Delegate = New PicShow_Delegate(AddressOf PicShow_SetImageData2)
    ''' <summary>
    ''' Invoke runs the update on the thread that owns the PictureBox and waits for it to finish.
    ''' </summary>
    Private Sub PicShow_SetImageData(ByRef objImg As Image)
        If Me.REF_DisplayPictureBox Is Nothing Then Exit Sub
        Me.REF_DisplayPictureBox.Invoke(Me.dlg, New Object() {objImg})
    End Sub
    Private Sub PicShow_SetImageData2(ByRef objImg As Image)
        If Me.REF_DisplayPictureBox Is Nothing Then Exit Sub
        ' A copy is turned, so ShotImage keeps its size and the next refresh does not turn it again.
        If Me.RotateType <> RotateFlipType.RotateNoneFlipNone Then objImg = objImg.Clone()
        ' With RotateNoneFlipNone this changes nothing, so no copy was needed above.
        objImg.RotateFlip(Me.RotateType)
        Me.REF_DisplayPictureBox.Image = objImg
        Me.REF_DisplayPictureBox.Refresh()

    End Sub
    ''' <summary>
    ''' Draws on a fresh copy of ShotImage placed in the PictureBox, so anything drawn through the
    ''' returned Graphics leaves ShotImage unchanged.
    ''' </summary>
    Public Function GetGraphics() As Graphics
        If Me.ShotImage Is Nothing Then
            MsgBox("イメージが取得されていません")
            Return (Nothing)
        End If
        If Me.REF_DisplayPictureBox Is Nothing Then
            MsgBox("ピクチャボックスが必要です")
            Return (Nothing)
        End If

        ''Clone the original
        Dim displayImage As Image = New Bitmap(Me.ShotImage)

        Me.REF_DisplayPictureBox.Image = displayImage
        Return (Graphics.FromImage(Me.REF_DisplayPictureBox.Image))
    End Function

    ''' <summary>
    ''' Discards the input buffer repeatedly, with 5 ms pauses, until no bytes remain, so that late
    ''' bytes from the device are also thrown away. It then resets ReadBuffer.
    ''' </summary>
    Private Sub Clear_PortBuffer()
        Try
            Do While Me.ShootPort.BytesToRead <> 0
                Me.ShootPort.DiscardInBuffer()
                System.Threading.Thread.Sleep(5)
            Loop
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Call Me.Clear_readBuffer()
    End Sub
    ''' <summary>
    ''' Zeroing the whole buffer means any region not yet filled reads as zero when it is copied
    ''' into ImagePixel.
    ''' </summary>
    Private Sub Clear_readBuffer()
        ''reset buffer offset
        Me.PreviousReadBufferLength = 0
        Array.Clear(Me.ReadBuffer, 0, ReadBuffer.Length)
    End Sub
    ''' <summary>
    ''' Always saves to the desktop folder, with ".bmp" added to the given name.
    ''' </summary>
    Public Sub SaveBMP(ByVal fileName As String)
        Dim filepath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & fileName & ".bmp"

        If Not CheckFolder(System.IO.Path.GetDirectoryName(filepath)) Then Exit Sub

        Me.ShotImage.Save(filepath, System.Drawing.Imaging.ImageFormat.Bmp)
    End Sub
    ''' <summary>
    ''' Saves what the PictureBox currently shows, including any rotation or drawing, not ShotImage.
    ''' </summary>
    Public Sub SavePictureBox(ByVal fileName As String)
        Dim filePath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & fileName & ".jpg"

        If Not CheckFolder(System.IO.Path.GetDirectoryName(filePath)) Then Exit Sub
        Me.REF_DisplayPictureBox.Image.Save(filePath, System.Drawing.Imaging.ImageFormat.Jpeg)
    End Sub
    ''' <summary>
    ''' Writes ImagePixel as it is, including the row padding and, for 10-bit data, both bytes of
    ''' each pixel. The file name is used as given, without a folder or extension added.
    ''' </summary>
    Public Sub SaveBinary(ByVal fileName As String)
        Try
            Using fileStrem As New System.IO.FileStream(fileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                fileStrem.Write(Me.ImagePixel, 0, Me.ImagePixel.Length)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
