' Wraps a serial-port scanner device that captures and decodes images, so callers can work with it
' through typed methods instead of raw command text. Scanner extends SerialComm. Each operation
' sends one or more text commands through Send, reads the CR-terminated reply through ReadS, and
' turns that reply into an enum, a Boolean, points, rectangles or structures. Many setters read no
' reply at all. N_InitialComSettings fixes the line format and the command head character.
' ChangeFactory, CheckFactoryMode and ChangeBaudRateTemporarily each start from a Z1 version
' query, which picks the mode-check command. Module-level helpers encode microsecond times for the
' exposure commands and classify focus distances.
Imports System.IO.Ports

Public Module modScanner
    ''' <summary>
    ''' CR is both the port's NewLine and the separator that every reply parser here splits on or
    ''' matches against, so replies are treated as CR-terminated lines.
    ''' </summary>
    Const CR As Char = gcom_CR

    ''' <summary>
    ''' The value is sent as the argument of [DE0 by Shoot; PTG_SoftABC is the default for Shoot and
    ''' RepeatShoot.
    ''' </summary>
    Enum ShootMode
        PTG_SensorABC = 0
        PTG_SoftABC = 1
        PTG_NoABC = 2
        DEC_SensorABC = 3
        DEC_SoftABC = 4
        DEC_NoABC = 5
    End Enum

    ''' <summary>
    ''' Shoot derives these from reply text: positive values are successes, negative values are
    ''' reply-based failures, and Error (0) means an exception was caught.
    ''' </summary>
    Enum ShootResult
        OKCapture = 1
        OKResignation = 2
        NGConnection = -1
        NoResponse = -2
        [Error] = 0
    End Enum

    ''' <summary>
    ''' Also the type of DE2Param.Owner, which GetDE2 fills by casting the integer field of each
    ''' reply line.
    ''' </summary>
    Enum Owner
        Decoder = 0
        Camera = 1
        ABC = 2
        FocusDial = 3
        ImageProcessor = 4
        Photographer = 5
        NON = 6
        Setting = 7
    End Enum

    ''' <summary>
    ''' The numbering matches the list in the comment above SetShootConditionObject, which sends the
    ''' value as the argument of [DE5 9000.
    ''' </summary>
    Enum SettingObject
        Photograph = 0
        NomalDecode = 1
        LiquidCrystal = 2
        Moving = 3
        LiquidCrystal_Moving = 4
        Photometry = 5
        Ranging = 6
        DetectingAimer = 7
        DetectingAimer_Moving = 8
        DetectingPaper_Center = 9
        DetectingIllumination = 10
        DetectingIllumination_Moving = 11
        DetectingPaper_Whole = 12
    End Enum

    ''' <summary>
    ''' The values line up with the DA pair numbers listed above SetDAPair, although that method
    ''' takes a plain Integer.
    ''' </summary>
    Enum IA_Pair
        Normal = 0
        ExposureTimeMax = 1
        ExposureTimeMin = 2
        Mode3 = 3
    End Enum

    ''' <summary>
    ''' Cast to its integer and sent as the direction of each edge area by SetEdgeArea; ReadEdgeArea
    ''' casts field 4 of each reply line back to it.
    ''' </summary>
    Enum Direction
        TopToBottom = 0
        LeftToRight = 1
        BottomToTop = 2
        RightToLeft = 3
    End Enum

    ''' <summary>
    ''' GetSystemEEPROMParam fills this from the [F39 reply; allText keeps the whole trimmed reply
    ''' even when parsing then fails.
    ''' </summary>
    Structure SystemEEPROMParam
        Dim aimerArea
        Dim aimerWidth
        Dim aimerVerticalCenter
        Dim aimerTimeConstant
        Dim flashTimeConstant
        Dim ratioAimerFlash
        Dim aimerIntensity
        Dim flashIntensity
        Dim allText
    End Structure

    Enum FactoryResult
        ChangeOK = 0
        NG = 1
        ErrorComm = 2
        ErrorUnsupported = 3
        ErrorNoResponse = 4
        FactoryMode = 5
        UniversalMode = 6
    End Enum

    ''' <summary>
    ''' FocusDistanceToFocusModel produces these values and FocusModelToColor maps them to display
    ''' colours; Unknown covers the reserved and out-of-range distances.
    ''' </summary>
    Enum FocusType
        SR = 2
        HD = 1
        MF = 3
        Unknown = 0
    End Enum

    ''' <summary>
    ''' One record per line of a [DE2 reply; GetDE2 fills the fields in declaration order, with
    ''' Size, ShotArea and Binning each taking two or four consecutive fields.
    ''' </summary>
    Structure DE2Param
        Dim ImageNumber As Integer
        Dim Owner As Owner
        Dim Inverse As Boolean
        Dim Index As Integer
        Dim Quality As String

        Dim Size As Size
        Dim ShotArea As Rectangle
        Dim Binning As Size

        Dim FlipHorizontal As Boolean
        Dim FlipVertical As Boolean

        Dim GainAnalog As Decimal
        Dim GainDigital As Decimal

        Dim Integration As Integer
        Dim Flash As Integer
        Dim Brightness As Integer
        Dim BriProduct As Integer
    End Structure

    ''' <summary>
    ''' Scanner inherits its port, Send, ReadS and RichTextBox output from SerialComm and adds the
    ''' device command set on top; every method assumes the port is already open at the rate the
    ''' device expects.
    ''' </summary>
    Public Class Scanner
        Inherits Communication.SerialComm
        '************************************
        '*Member Declaration
        '************************************
        'stable version
        Public Const CORRECT_VERSION As String = "BA01J07"
        Public Const CORRECT_SUBCPU_VERSION As String = "BC01J03"

#Region "ReceiveEvent,RichTextBox"

        ''' <summary>
        ''' Parameterless form; nothing is configured here beyond what the base class's own
        ''' parameterless constructor does.
        ''' </summary>
        Sub New()
        End Sub

        '<コンストラクタ>
        'readText:出力先RichTextBox, FlgEventDriven:受信完了イベント有無
        Sub New(ByVal readText As RichTextBox, Optional ByVal FlgEventDriven As Boolean = True)
            ' Hands the output box and the event-driven flag straight to SerialComm, which owns
            ' both.
            MyBase.New(readText, FlgEventDriven)
        End Sub

#End Region

        ''' -----------------------------------
        '''     <<テスト:削除予定>> バージョン情報取得
        ''' -----------------------------------
        Public Function GetVersion() As String
            ' Sends the same Z1 query that CheckModeCheckVersion uses, but waits up to 500 ms and
            ' returns the raw reply without trimming it.
            Send("Z1")
            Return ReadS(500, 30)
        End Function

        ''' -----------------------------------
        '''     基本通信設定
        ''' -----------------------------------
        ''' <remarks>START前に必ず設定すること</remarks>
        Public Overrides Sub N_InitialComSettings()
            ' 9600 baud, 8 data bits, no parity, one stop bit and no handshake;
            ' ChangeBaudRateTemporarily later overwrites only BaudRate, so the other settings
            ' stay.
            With Me.Port
                .BaudRate = 9600
                .Parity = Parity.None
                .DataBits = 8
                .StopBits = IO.Ports.StopBits.One
                ' Setting NewLine to CR keeps line-based reads and writes on the same terminator
                ' that the reply parsers split on.
                .NewLine = CR
                .Handshake = IO.Ports.Handshake.None
                .WriteTimeout = 5000
            End With
            ' The command head character is kept on the object for the base class to use with
            ' commands.
            Me.CommandHeadChar = gcom_ESC
            Me.RichTextColor = System.Drawing.Color.Black
        End Sub

        ''' -----------------------------------
        '''     シュート(1枚)
        ''' -----------------------------------
        ''' <param name="shootmode">シュートモード（デフォルト：ソフトABCのみ)</param>
        ''' <param name="timeout">通信タイムアウト（デフォルト：5000msec)</param>
        ''' <returns>シュート結果</returns>
        Public Function Shoot(Optional ByVal shootmode As ShootMode = ShootMode.PTG_SoftABC, Optional ByVal timeout As Integer = 5000) As ShootResult
            Dim RecvMsg As String
            Try
                ' The shoot mode enum value is passed to QQ with 1 as its second argument and
                ' appended to [DE0.
                Send("[DE0" & QQ(shootmode, 1))
                ' The caller's timeout goes to ReadS, so a slow capture can be given more than the
                ' default 5000.
                RecvMsg = ReadS(timeout, 30)
                ' The checks run in this order, so a reply that holds more than one marker counts
                ' as the first match; an empty reply, or any other text, ends as NoResponse.
                If RecvMsg.Contains("OK Capture") Then
                    Return ShootResult.OKCapture
                ElseIf RecvMsg.Contains("OK Resignation") Then
                    Return ShootResult.OKResignation
                ElseIf RecvMsg.Contains("No Connection") Then
                    Return ShootResult.NGConnection
                Else
                    Return ShootResult.NoResponse
                End If
            Catch ex As Exception
                ' Any exception becomes Error (0), including the one raised when .Contains is
                ' called on a reply that is Nothing.
                Return ShootResult.Error
            End Try
        End Function

        ''' -----------------------------------
        '''     [未テスト]シュート(複数回)
        ''' -----------------------------------
        ''' <param name="shootmode">シュートモード（デフォルト：ソフトABCのみ)</param>
        ''' <param name="limitCount">シュートリトライ回数（デフォルト：3回)</param>
        ''' <param name="minimumCount">シュート成功回数（デフォルト：1回)</param>
        ''' <param name="timeout">通信タイムアウト（デフォルト：5000msec)</param>
        ''' <returns>シュート結果</returns>
        Public Function RepeatShoot(Optional ByVal shootmode As ShootMode = ShootMode.PTG_SoftABC, Optional ByVal limitCount As Integer = 3, Optional ByVal minimumCount As Integer = 1, Optional ByVal timeout As Integer = 5000) As ShootResult
            ' Error is what the caller gets back when limitCount is 0 or negative, because then no
            ' shot is ever taken.
            Dim result As ShootResult = ShootResult.Error

            ' The loop runs one pass beyond limitCount only to return the last result. For
            ' example, with limitCount = 3 and every shot giving OKResignation, passes 1 to 3
            ' shoot and pass 4 returns OKResignation.
            For i As Integer = 1 To limitCount + 1
                If i > limitCount Then
                    Return result
                End If

                result = Shoot(shootmode, timeout)
                Select Case result
                    Case ShootResult.OKCapture
                        ' A capture on an early pass is not enough. With minimumCount = 2, a
                        ' capture on pass 1 falls through and shoots again, and a capture on pass
                        ' 2 returns OKCapture.
                        If i >= minimumCount Then
                            Return ShootResult.OKCapture
                        End If
                    Case ShootResult.OKResignation
                        'continue
                    Case Else
                        ' NGConnection, NoResponse and Error stop the retries at once and are
                        ' passed straight through.
                        Return result
                End Select
            Next

            ' Reached only when limitCount is negative, because the For body then never runs.
            Return ShootResult.Error
        End Function

        ''' -----------------------------------
        '''     シュート設定
        ''' -----------------------------------
#Region "SetShootCondition"

        '---------------------------------------------------
        '■ シュート設定 (@印奥のFFは固定値)
        '[DE5 Nn vvvv@FF
        'Owner=9000
        '   0	Photograph
        '   1 	NomalDecode
        '   2	LiquidCrystal
        '   3	Moving
        '   4	LiquidCrystal + Moving
        '   5	Photometry
        '   6	Ranging
        '   7	Detecting Aimer
        '   8	Detecting Aimer + Moving
        '   9	Detecting Paper Center
        '   10	Detecting Illumination
        '   11	Detecting Illumination + Moving
        '   12	Detecting Paper Whole
        '---------------------------------------------------
        Public Function SetShootConditionObject(ByVal settingObject As SettingObject) As Boolean
            ' 9000 selects the owner field and the object number follows. No reply is read, so
            ' True means only that the command was handed to Send.
            Send("[DE5" & QQ(9000) & QQ(settingObject, 2))
            Return True
        End Function

        '---------------------------------------------------
        '***旧：未使用
        '■ シュート詳細設定
        '[EAV nnn.nn vvvv@FF
        ' Code単位で指定
        '---------------------------------------------------
        Public Function SetFineConditionObject(ByVal settingObject As SettingObject) As Boolean
            ' Sends item 0 of [EAV with the object number; as in the other setters, the result
            ' does not reflect any device reply.
            Send("[EAV" & QQ(0, 2) & QQ(settingObject, 4))
            Return True
        End Function

        '---------------------------------------------------
        '■ 露光エリア設定
        '[EAV 1 vvvv
        ' Code単位で指定
        '---------------------------------------------------
        Public Function SetExposureArea(ByVal area_IncludingRightBottom As Rectangle) As Boolean
            ' Comparing with Nothing compares with the default all-zero Rectangle. A zero
            ' rectangle therefore only sends item 54 with 0, and any other rectangle writes its
            ' edges and then item 54 with 1.
            If area_IncludingRightBottom = Nothing Then
                Send("[EAV" & QQ(54) & QQ(0, 4))
            Else
                '全エリア設定：未使用(補足：ABCUnitクラス側)
                Send("[EAV" & QQ(50) & QQ(area_IncludingRightBottom.Left, 4))
                Send("[EAV" & QQ(51) & QQ(area_IncludingRightBottom.Top, 4))
                Send("[EAV" & QQ(52) & QQ(area_IncludingRightBottom.Right, 4))
                Send("[EAV" & QQ(53) & QQ(area_IncludingRightBottom.Bottom, 4))
                ' Item 54 is sent after the four edges, so it is written only once all of them
                ' have been set.
                Send("[EAV" & QQ(54) & QQ(1, 4))
            End If
            Return True
        End Function

#End Region

        ''' -----------------------------------
        '''     露光設定
        ''' -----------------------------------
#Region "SetExposure"

        '---------------------------------------------------
        '■ デコード用照明時間設定 (uint)
        '[DE5 X YYYYYYY
        'X=6,Y=uint,uint の桁数関係なく可変
        '---------------------------------------------------
        Public Function SetExposure(ByVal lightingTimeMicroSecond As Integer, ByVal extraExposureTimeMicroSecond As Integer, ByVal lightingUpperThresholdTimeMicroSecond As Integer) As Boolean
            ' A negative argument skips only its own item (60, 61 or 62), so a caller can change
            ' one time and leave the others as they are.
            If lightingTimeMicroSecond >= 0 Then
                ' MicroSecondToQQ encodes the time. A value of 10,000,000 or more makes it show a
                ' message and return "", and the command then goes out with no value.
                Send("[DE5" & QQ(60) & MicroSecondToQQ(lightingTimeMicroSecond))
            End If
            If extraExposureTimeMicroSecond >= 0 Then
                Send("[DE5" & QQ(61) & MicroSecondToQQ(extraExposureTimeMicroSecond))
            End If
            If lightingUpperThresholdTimeMicroSecond >= 0 Then
                Send("[DE5" & QQ(62) & MicroSecondToQQ(lightingUpperThresholdTimeMicroSecond))
            End If
            ' [DE4 6 1 is sent on every call, even when all three times were negative and nothing
            ' was written.
            Send("[DE4" & QQ(6, 1) & QQ(1, 1))
            Return True
        End Function

        '---------------------------------------------------
        '■ ゲイン設定 (double 0.0～2.0 間隔0.05)
        '[DE5 X YYYY
        'X=5,Y=double 4桁
        '---------------------------------------------------
        Public Function SetGain(ByVal gainAnalog As Decimal, ByVal gainDigital As Decimal) As Boolean
            ' Each gain is scaled by 100 and rounded with CInt, so 1.25 becomes 125. CInt rounds
            ' halves to even, so 0.125 becomes 12.
            If gainAnalog > 0 AndAlso gainDigital > 0 Then
                ' When both gains are set, items 53 and 54 carry them; setting only one uses item
                ' 51 or 52 instead, so the item chosen depends on which gains are positive.
                Send("[DE5" & QQ(53) & QQ(CInt(gainAnalog * 100), 4))
                Send("[DE5" & QQ(54) & QQ(CInt(gainDigital * 100), 4))
                Send("[DE4" & QQ(5, 1) & QQ(1, 1))
            ElseIf gainAnalog > 0 AndAlso gainDigital <= 0 Then
                Send("[DE5" & QQ(51) & QQ(CInt(gainAnalog * 100), 4))
                Send("[DE4" & QQ(5, 1) & QQ(1, 1))
            ElseIf gainAnalog <= 0 AndAlso gainDigital > 0 Then
                Send("[DE5" & QQ(52) & QQ(CInt(gainDigital * 100), 4))
                Send("[DE4" & QQ(5, 1) & QQ(1, 1))
            Else
                ' Zero or negative for both gains writes no values and sends [DE4 5 with 0 instead
                ' of 1.
                Send("[DE4" & QQ(5, 1) & QQ(0, 1))
            End If
            Return True
        End Function

        '---------------------------------------------------
        '■ 目標輝度 (int 0-255)
        '[DE5 X YYYY
        'X=7,Y=int 4桁
        '---------------------------------------------------
        Public Function SetTargetBrightness(ByVal targetB As Integer, ByVal tolerance As Integer) As Boolean
            ' Item 70 gets the target and items 71 and 72 get target plus and minus tolerance. For
            ' target 128 and tolerance 10 these are 128, 138 and 118.
            If targetB >= 0 AndAlso tolerance >= 0 Then
                Send("[DE5" & QQ(70, 2) & QQ(targetB, 4))
                Send("[DE5" & QQ(71, 2) & QQ(targetB + tolerance, 4))
                ' Nothing clamps the lower bound, so target 5 with tolerance 10 sends -5 for item
                ' 72.
                Send("[DE5" & QQ(72, 2) & QQ(targetB - tolerance, 4))
                Send("[DE4" & QQ(7, 1) & QQ(1, 1))
            Else
                ' A negative target or tolerance writes no values and sends [DE4 7 with 0.
                Send("[DE4" & QQ(7, 1) & QQ(0, 1))
            End If
            Return True
        End Function

        '---------------------------------------------------
        '■ 製品露光時間上下限設定
        '[DE5 X YYYYYYY
        'X=8,Y=uint,uint の桁数関係なく可変
        'Y=0の時は機能OFF
        'uint=uint型(0x00000000 - 0xFFFFFFFF)
        '---------------------------------------------------
        Public Function SetLimitOfProductExposure(ByVal upperLimitMicroSecond As Integer, ByVal lowerLimitMicroSecond As Integer) As Boolean
            ' Both limits must be non-negative. If either is negative, neither is written and [DE4
            ' 8 is sent with 0.
            If upperLimitMicroSecond >= 0 AndAlso lowerLimitMicroSecond >= 0 Then
                Send("[DE5" & QQ(80) & MicroSecondToQQ(upperLimitMicroSecond))
                Send("[DE5" & QQ(81) & MicroSecondToQQ(lowerLimitMicroSecond))
                Send("[DE4" & QQ(8, 1) & QQ(1, 1))
            Else
                Send("[DE4" & QQ(8, 1) & QQ(0, 1))
            End If
            Return True
        End Function

        '---------------------------------------------------
        '■ DA Pairのセット
        '[EAV 12 : nnnnnnn (7桁固定)
        'nnn.nn=DAPair 
        '   0=Normal
        '   1=ExposureTime Max
        '   2=ExposureTime Min
        '   3=Mode 3
        'すぐ反映、保存無し
        '---------------------------------------------------
        Public Function SetDAPair(ByVal DAPairNumber As Integer) As Boolean
            ' The pair number is not checked against IA_Pair, and no reply is read.
            Send("[EAV" & QQ(12) & QQ(DAPairNumber, 4))
            Return True
        End Function

#End Region

        ''' -----------------------------------
        '''     エッジ領域検知
        ''' -----------------------------------
#Region "GetPos"

        '---------------------------------------------------
        '■ 画像座標当たり判定コマンド / レスポンス
        '■ 始点取得コマンド / レスポンス
        '[F33
        'OK,xxxx,yyyy
        '---------------------------------------------------
        '■ 4コーナー座標取得コマンド / レスポンス
        '[F34
        'OK,xxxx,yyyy,xxxx,yyyy,xxxx,yyyy,xxxx,yyyy
        'nnnn=16進文字列
        '---------------------------------------------------
        Public Function GetCorner(ByRef finderPos() As Point) As Boolean
            Dim replyStr As String
            Dim separatedStr() As String
            Dim result As Integer
            Dim cntr As Integer

            ' Clearing the ByRef array first means every False return leaves the caller with
            ' Nothing rather than points from an earlier call.
            finderPos = Nothing

            Send("[F34")
            ' In Visual Basic, comparing a string with Nothing is also true for "", so the test
            ' below covers both an empty reply and a Nothing reply.
            replyStr = ReadS(2100, 30, "", 0, True)
            If replyStr = Nothing Then Return False
            separatedStr = Split(replyStr, ",")

            ' The first comma field must convert to the integer 1; any other value returns False
            ' and leaves finderPos as Nothing.
            result = CInt(separatedStr(0))
            If result <> 1 Then
                Return False
            End If

            ' ReDim with 3 gives four points, indices 0 to 3.
            ReDim finderPos(3)
            cntr = 0
            Do
                ' Point k takes fields 2k+1 and 2k+2. For example, corner 2 reads fields 5 and 6,
                ' and the strings are converted to integers when they are assigned.
                finderPos(cntr).X = separatedStr((cntr * 2) + 1)
                finderPos(cntr).Y = separatedStr((cntr * 2) + 2)
                cntr = cntr + 1
            Loop While cntr <= 3

            Return True
        End Function

        Public Function GetCenter(ByRef finderCenter As Point) As Boolean
            Dim replyStr As String
            Dim separatedStr() As String
            Dim result As Integer

            ' Reset to the empty Point so that a False return does not leave an earlier centre in
            ' place.
            finderCenter = Nothing

            Send("[F33")
            replyStr = ReadS(2100, 30, "", 0, True)
            If replyStr = Nothing Then Return False
            separatedStr = Split(replyStr, ",")

            ' Same rule as GetCorner: field 0 must convert to 1, and fields 1 and 2 then become X
            ' and Y.
            result = CInt(separatedStr(0))
            If result <> 1 Then
                Return False
            End If

            finderCenter.X = separatedStr(1)
            finderCenter.Y = separatedStr(2)

            Return True
        End Function

        '---------------------------------------------------
        '■ 1つのエッジエリア探索 (int PaperFind_SetEdgeArea(int areaNum, size area, char dir))
        '[F35 Nn N vvvv
        'Nn=エッジエリア番号(0～4) Nn=0はエッジエリア位置、N=0 left、1 top、2 right、3 bottom
        'Nn=1はエッジエリアサイズ、N=0 width、1 height(いずれも今は1固定)
        'Nn=2は探索開始位置、N=0 x、1 y
        'Nn=3は予約、N=0 interval(1固定)
        'Nn=4は最低長さ(int 0～FFFE<ui>※エラー終了は0xFFFF, >※基本的に短期間o。上位区間でもよい)
        'Nnnは大きさ、vvvvはデータ
        'エッジ探索方向(char 0:top to bottom / 1:left to right / 2:bottom to top / 3:right to left)
        '例：[F35 00 0 0001 は area[0].x=1
        '例：[F35 01 0 0001 は area[0].width=1
        '---------------------------------------------------
        Private Function SetEdgeArea(ByVal areaNum As Integer, ByVal area As Rectangle, ByVal dir As Direction) As Boolean
            ' Writes five items for one area, numbered 0, 1, 4, 5 and 6 for X, Y, Width, Height
            ' and direction. No reply is read here; SetEdgeAreas reads all the replies for all the
            ' areas at once.
            Send("[F35" & QQ(areaNum, 2) & QQ(0) & QQ(area.X, 4))
            Send("[F35" & QQ(areaNum, 2) & QQ(1) & QQ(area.Y, 4))
            Send("[F35" & QQ(areaNum, 2) & QQ(4) & QQ(area.Width, 4))
            Send("[F35" & QQ(areaNum, 2) & QQ(5) & QQ(area.Height, 4))
            Send("[F35" & QQ(areaNum, 2) & QQ(6) & QQ(dir, 4))
            Return True
        End Function

        '---------------------------------------------------
        '■ 1到達方向の複数のエッジエリア探索 (int PaperFind_SetEdgeAreas(size *area, char *dir))
        '   ※エラーリカバリー未了
        'area.widthおよびarea.heightは常に1となる(1固定)
        'dirは常に同一方向
        'エッジエリア数は1～4の間
        '[F41 D vv...
        'D=エッジエリア数(1句)
        'vv=エッジ探索方向(char 0:top to bottom / 1:left to right / 2:bottom to top / 3 : right to left)
        'できれば1Socketで全エリア認識までを実施する後半のリサーチ結果を確認して動作すること
        '   ※オリジナル版では、以下2コマンド連続発行で動作できない場合オリジナル版は動作できない
        '   　　・[F35 00 0 0001
        '   　　・[F35 01 0 0001
        '   その場合代用処理として
        '       ・[F42 n =x,y,w,h,dir (32文字)
        '   1to1で対応してもらいたい。
        'a[0]=area[0].x,a[1]=area[0].y,a[2]=area[0].width,a[3]=area[0].height
        ' a[4]=dir,a[5]=size総エリア数、a[6]=エリア番号n
        '---------------------------------------------------
        Public Function SetEdgeAreas(ByVal area() As Rectangle, ByVal dir() As Direction, ByVal execVerify As Boolean) As Boolean
            Dim replyStr As String
            Dim checkStr As String
            Dim areaNum As Integer

            ' The two arrays must be the same length. Returning Nothing from a Boolean function
            ' gives False.
            If UBound(area) + 1 <> UBound(dir) + 1 Then Return Nothing

            checkStr = ""
            ' All areas are sent before anything is read, and each area is expected to answer with
            ' five "OK, EdgeAreaSingle" lines, one per item that SetEdgeArea sends.
            For areaNum = 0 To UBound(area)
                Call SetEdgeArea(areaNum, area(areaNum), dir(areaNum))

                ' The five lines here match the five commands that SetEdgeArea sends. If
                ' SetEdgeArea gains or loses a command, this count must change with it.
                For cntr As Integer = 0 To 4
                    checkStr += "OK, EdgeAreaSingle" & CR
                Next
            Next

            ' One read with a 6000 ms wait covers the replies for all areas. For example, two
            ' areas expect ten lines.
            replyStr = ReadS(6000, 30, checkStr, 0, True)
            ' Contains rather than equality, so extra text around the expected block does not fail
            ' the check.
            If replyStr.Contains(checkStr) = False Then Return Nothing

            If execVerify = True Then 'verify
                Dim resArea() As Rectangle = Nothing
                Dim resDir() As Direction = Nothing
                Dim result As Boolean

                ' Verification reads the areas back with [F42 and compares each one with what was
                ' sent; Rectangle.Equals compares all four fields.
                If ReadEdgeArea(resArea, resDir) = True Then
                    result = True
                    For num As Integer = 0 To UBound(area)
                        ' And, not AndAlso, so every area is compared even after a mismatch,
                        ' though one mismatch is enough for the result to stay False.
                        result = result And _
                            resArea(num).Equals(area(num)) And _
                            resDir(num).Equals(dir(num))
                    Next
                    Return result
                Else
                    Return False
                End If
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Reads back the edge areas with [F42. Each reply line is a[0] to a[6]: x, y, width,
        ''' height, direction, the number of areas and the area's own number.
        ''' </summary>
        Public Function ReadEdgeArea(ByRef area() As Rectangle, ByRef dir() As Direction) As Boolean
            Dim replyStr As String
            Dim separatedStr() As String

            ' Both outputs start as Nothing, so a False return gives the caller Nothing for both.
            area = Nothing
            dir = Nothing

            Send("[F42")
            replyStr = ReadS(2100, 30, "", 0, True)
            ' Any NG anywhere in the reply rejects the whole read, even when other lines are well
            ' formed.
            If replyStr = Nothing OrElse replyStr Like "*NG*" Then Return False

            For Each line As String In replyStr.Trim({CR}).Split(CR)
                separatedStr = Split(line, ",")
                ' The area count in field 5 of the first line sizes both arrays. A line such as
                ' "10,20,1,1,2,3,0" gives arrays of three and fills slot 0 with Rectangle(10, 20,
                ' 1, 1) and BottomToTop.
                If area Is Nothing Then
                    ReDim area(CInt(separatedStr(5)) - 1)
                    ReDim dir(CInt(separatedStr(5)) - 1)
                End If
                ' Lines are placed by their own area number in field 6, so they may come in any
                ' order. A slot that no line names keeps the default empty Rectangle and
                ' TopToBottom.
                area(CInt(separatedStr(6))) = New Rectangle(separatedStr(0), separatedStr(1), separatedStr(2), separatedStr(3))
                dir(CInt(separatedStr(6))) = CInt(separatedStr(4))
            Next

            Return True
        End Function

#End Region

        ''' -----------------------------------
        '''     ファクトリーモード切替及び確認
        ''' -----------------------------------
        '---------------------------------------------------
        '■ ファクトリーモード(ムーバ対応のため)
        'ファクトリーモードを行うには、まず、共通モードチェックコマンドの結果（5.FW メインバージョンチェック）を確認し、ファクトリーモード指令系を特定することが必要となります。
        'その後、ファクトリーモード指令コマンドを２段プッシュすることでモードチェンジを行います。
        ' '[EB0]'[ED8]'[E9H]'[X.Z]
        'For checkSum
        '[ED8 : symbol_versionCheck (紐糸構成のV/A/Fのファイルバージョン表示)
        '[E9H : symbol_COM_versionCheck_BootCodeForFw30 (mainCPU,TWOMの紐糸表示)
        '---------------------------------------------------
        Public Function ChangeFactory(ByVal flgFactoryMode As Boolean) As FactoryResult
            Dim modeCheckCommand As String
            Dim replyStr As String

            ' The Z1 version decides whether the mode check uses [ED8 or [E9H, and the mode-change
            ' command below is that check command prefixed with [X.Z.
            modeCheckCommand = CheckModeCheckVersion()
            ' CheckModeCheckVersion returns "" when no complete line came back, and in Visual
            ' Basic "" compares equal to Nothing, so no version reply means ErrorNoResponse.
            If modeCheckCommand = Nothing Then
                Return FactoryResult.ErrorNoResponse
            End If

            ChangeFactory = FactoryResult.NG

            If flgFactoryMode = False Then
                'factory to universal

                '[EDX　もしくは　[E9Hコマンドにより共通モードチェックを行い、Fの場合Uniに変更
                Send("[X.Z" & modeCheckCommand)
                replyStr = ReadS(300, 30)
                If InStr(replyStr, "U" & CR) <> 0 Then
                    Return FactoryResult.ChangeOK
                ElseIf InStr(replyStr, "F" & CR) <> 0 Then
                    '2段プッシュ　要確認
                    Send("[X.Z" & modeCheckCommand)
                    replyStr = ReadS(300, 30)
                    If InStr(replyStr, "U" & CR) <> 0 Then
                        Return FactoryResult.ChangeOK
                    Else
                        Return FactoryResult.ErrorUnsupported
                    End If
                Else
                    Return FactoryResult.ErrorNoResponse
                End If

            ElseIf flgFactoryMode = True Then
                'universal to factory

                '[EDX　もしくは　[E9Hコマンドにより共通モードチェックを行い、Uniの場合Fに変更
                Send("[X.Z" & modeCheckCommand)
                replyStr = ReadS(300, 30)
                If InStr(replyStr, "F" & CR) <> 0 Then
                    Return FactoryResult.ChangeOK
                ElseIf InStr(replyStr, "U" & CR) <> 0 Then
                    '2段プッシュ　要確認
                    Send("[X.Z" & modeCheckCommand)
                    replyStr = ReadS(300, 30)
                    If InStr(replyStr, "F" & CR) <> 0 Then
                        Return FactoryResult.ChangeOK
                    Else
                        Return FactoryResult.ErrorUnsupported
                    End If
                Else
                    Return FactoryResult.ErrorNoResponse
                End If
            Else
                'Internal error
                Return ChangeFactory
            End If
        End Function

        Public Function CheckFactoryMode() As FactoryResult
            Dim modeCheckCommand As String
            Dim replyStr As String

            CheckFactoryMode = FactoryResult.NG

            ' The mode-check command is sent bare here, without [X.Z, so this only reads the mode
            ' and does not change it.
            modeCheckCommand = CheckModeCheckVersion()

            Send(modeCheckCommand)
            replyStr = ReadS(300, 30)

            ' The reply is searched for F or U followed by CR, and F is checked first. An empty
            ' reply gives ErrorNoResponse, and any other text gives NG.
            If InStr(replyStr, "F" & CR) <> 0 Then
                Return FactoryResult.FactoryMode
            ElseIf InStr(replyStr, "U" & CR) <> 0 Then
                Return FactoryResult.UniversalMode
            ElseIf replyStr = "" Then
                Return FactoryResult.ErrorNoResponse
            Else
                Return FactoryResult.NG
            End If
        End Function

        Private Function CheckModeCheckVersion() As String
            Dim versionString As String
            ' Z1 is read with a 300 ms wait; only a reply that contains CR, that is at least one
            ' complete line, is used to choose a command.
            Send("Z1")
            versionString = ReadS(300, 30)

            If versionString.Contains(CR) Then
                Return VersionToModeCheckMenuID(versionString)
            Else
                Return ""
            End If
        End Function

        Private Function VersionToModeCheckMenuID(ByVal versionString As String) As String
            Dim ver As Integer

            versionString = versionString.Trim({CR})
            ' String.Compare orders the strings. "BA01J08" sorts after "BA01J07a" and picks [ED8,
            ' while "BA01J07" sorts before it as a shorter prefix and picks [E9H.
            ver = String.Compare(versionString, "BA01J07a") '"BA01J07a"と比べて大きい場合は、1以上が返る

            If 0 < ver Then
                Return "[ED8"
            Else
                Return "[E9H"
            End If
        End Function

        ''' -----------------------------------
        '''     スキャナボーレート変更
        ''' -----------------------------------
        '''<param name="flgEnterOrEscape">True::115200bps,False::nomalBaudrateで設定</param>
        '''<param name="nomalBaudrate">通常通信で使用するボーレートを指定</param>
        '''<param name="errNum">エラー戻り値に0を指定し使用する場合エラーNo(1～5)を格納。</param>
        '''<returns>正常:True,異常:False</returns>
        '''<remarks>
        '''       -出荷時設定へ戻すコマンド実行時、正常終了でもComポートがCloseになるので注意してください-
        '''       '''変更後、Portインスタンスをnothingにした場合Error発生する
        '''       変更後、[F2R 時間を置くとError発生する
        '''        ただし、これの確認中の動作不正を現在調査中(2009/12/15)
        '''                 </remarks>
        Public Function ChangeBaudRateTemporarily(ByRef flgEnterOrEscape As Boolean, _
                                                  Optional ByVal nomalBaudrate As Integer = 9600, _
                                               Optional ByRef errNum As Integer = 0) As Boolean
            If flgEnterOrEscape = True Then
                Dim ehBaudrate As Integer = 115200

                ' Already at 115200: errNum is set to 2 and the call reports success without
                ' sending anything.
                If Me.Port.BaudRate = ehBaudrate Then
                    errNum = 2
                    Return True ' 既に高速ボーレート設定済みの場合そのまま終了
                End If

                ' A device in universal mode is first switched to factory mode; if that switch
                ' fails, the rate is left alone and False is returned.
                If Me.CheckFactoryMode = FactoryResult.UniversalMode Then
                    If Me.ChangeFactory(True) <> FactoryResult.ChangeOK Then
                        Return False
                    End If
                End If

                ' The rate is sent as its position in Define.BAUD_ARRAY. Array.IndexOf returns -1
                ' when the rate is not in the array.
                Me.Send("[F3D" & QQ(Array.IndexOf(Define.BAUD_ARRAY, ehBaudrate), 2))
                ' The command is written at the current rate, and the host port is retuned only
                ' after the pause. Switching at once could change the rate while the command is
                ' still being sent or before the device has switched.
                Threading.Thread.Sleep(100)
                Me.Port.BaudRate = ehBaudrate

            Else
                ' Returning to the normal rate follows the same steps, including the switch to
                ' factory mode, but sends [F3C instead of a rate index.
                If Me.Port.BaudRate = nomalBaudrate Then
                    errNum = 2
                    Return True ' 既に通常ボーレート設定済みの場合そのまま終了
                End If

                If Me.CheckFactoryMode = FactoryResult.UniversalMode Then
                    If Me.ChangeFactory(True) <> FactoryResult.ChangeOK Then
                        Return False
                    End If
                End If

                Me.Send("[F3C")
                Threading.Thread.Sleep(100)
                ' The host switches to the caller's nomalBaudrate, which must match the rate the
                ' device returns to after [F3C.
                Me.Port.BaudRate = nomalBaudrate
            End If

            Return True
        End Function

        ''' -----------------------------------
        '''     デバイスの情報取得
        ''' -----------------------------------
        '---------------------------------------------------
        '■ デバイスの情報取得 ※未実装
        'Z0
        '(Link Device : 0 Relay Device : 1 Encrypt Device : 2  Apata:11)
        '0：ABCUnit
        '1：Cuboid
        '11：Aptina
        '2：Encrypt
        '---------------------------------------------------
        Public Function CheckDeviceManager() As Boolean

        End Function

        ''' -----------------------------------
        '''     通信接続確認
        ''' -----------------------------------
        '---------------------------------------------------
        '■ 接続確認 ※未実装
        'Z2
        '---------------------------------------------------
        Public Function CheckConnect() As Boolean

        End Function

        ''' -----------------------------------
        '''     メインCPUバージョン情報取得
        ''' -----------------------------------
        '---------------------------------------------------
        '■ メインCPUバージョン情報取得 ※未実装
        'Z1
        'のコマンド条件
        '1. BA01J07かそれより新しい1
        '---------------------------------------------------
        Public Function GetMainVersion() As Boolean

        End Function

        ''' -----------------------------------
        '''     メインCPUバージョンチェック
        ''' -----------------------------------
        '---------------------------------------------------
        '■ メインCPUバージョンチェック ※未実装
        '---------------------------------------------------
        Public Function CheckMainVersion() As Boolean

        End Function

        ''' -----------------------------------
        '''     サブCPUバージョン情報取得
        ''' -----------------------------------
        '---------------------------------------------------
        '■ サブCPUバージョン情報取得 ※未実装
        '[FZ1
        'のコマンド条件
        '1. BC01J03かそれより新しい1
        '---------------------------------------------------
        Public Function GetSubVersion() As Boolean

        End Function

        ''' -----------------------------------
        '''     サブCPUバージョンチェック
        ''' -----------------------------------
        '---------------------------------------------------
        '■ サブCPUバージョンチェック　※未実装
        '(S
        '---------------------------------------------------
        Public Function CheckSubVersion() As Boolean

        End Function

#Region "Aimer関連設定"

        ''' -----------------------------------
        '''     1. Aimer設定
        ''' -----------------------------------
        '************************************************
        ''' <summary>Aimerの垂直座標取得</summary>
        ''' <param name="rtnCenterY">
        '''   中心高さ
        '''   ※レンジは0～1023(0x0~0x3FF)の範囲.
        ''' </param>
        ''' <param name="rtnWidth">
        '''   幅.
        '''   ※レンジは0～1023(0x0~0x3FF)の範囲.
        ''' </param>
        ''' <returns>True:成功, False:失敗</returns>
        ''' <remarks>
        '''   1. ステータス"Device Acknowledge Frame" [0x06] は承知・受理します．
        '''   	ステータス"Negative Acknowledge Frame" [0x07] は承知・拒否します．
        '''   2. コマンドが失敗した場合，ステータス"Negative Acknowledge Frame"と
        '''     一緒にエラーコードを返します．
        ''' </remarks>
        '************************************************
        Public Function GetAimerPos_Vertical(ByRef rtnCenterY As Integer, ByRef rtnWidth As Integer) As Boolean
            ' Both outputs start at -1, a value outside the 0 to 1023 range, so a False return can
            ' be told apart from a real position.
            rtnCenterY = -1
            rtnWidth = -1

            ' Query 921 returns the aimer's vertical centre and width in one reply.
            Send("[F1U" + QQ(921))
            Dim replyStr As String = ReadS(2000, 30)
            ' The pattern needs exactly C, four characters, W, four characters and CR. For
            ' "C0512W0040" followed by CR, Mid at position 2 gives 512 and Mid at position 7 gives
            ' 40.
            If replyStr Like "C????W????" & CR Then
                rtnCenterY = CInt(Mid(replyStr, 2, 4))
                rtnWidth = CInt(Mid(replyStr, 7, 4))
                Return True
            ElseIf replyStr Like "NG" & CR Then
                Return False
            Else
                ' A reply that is neither the pattern nor NG also shows a message box, so this
                ' call can block on user input.
                MsgBox("Aimer垂直座標取得エラー")
                Return False
            End If

        End Function

        '!***********************************************
        '! Function Name: GetAimerPos_Horizontal 
        '! Input: 
        '! Output: Function name 
        '!***********************************************
        ''' <summary>Aimerの水平座標取得</summary>
        ''' <param name="rtnLeft">
        '''   左座標.
        '''   ※レンジは0～1023(0x0~0x3FF)の範囲.
        ''' </param>
        ''' <param name="rtnRight">
        '''   右座標.
        '''   ※レンジは0～1023(0x0~0x3FF)の範囲.
        ''' </param>
        ''' <returns>True:成功, False:失敗</returns>
        ''' <remarks>
        '''   1. ステータス"Device Acknowledge Frame" [0x06] は承知・受理します．
        '''   	ステータス"Negative Acknowledge Frame" [0x07] は承知・拒否します．
        '''   2. コマンドが失敗した場合，ステータス"Negative Acknowledge Frame"と
        '''     一緒にエラーコードを返します．
        ''' </remarks>
        Public Function GetAimerPos_Horizontal(ByRef rtnLeft As Integer, ByRef rtnRight As Integer) As Boolean

            rtnLeft = -1
            rtnRight = -1

            Send("[F1U" + QQ(923))
            Dim replyStr As String = ReadS(2000, 30)
            ' Same layout as the vertical query: "L0100R0900" followed by CR gives a left of 100
            ' and a right of 900.
            If replyStr Like "L????R????" & CR Then
                rtnLeft = CInt(Mid(replyStr, 2, 4))
                rtnRight = CInt(Mid(replyStr, 7, 4))
                Return True
            ElseIf replyStr Like "NG" & CR Then
                Return False
            Else
                MsgBox("Aimer水平座標取得エラー")
                Return False
            End If
        End Function

        '!***********************************************
        '! Function Name: SetAimerPos_CenterY 
        '! Input: 
        '! Output: Function name 
        '!***********************************************
        ''' <summary>Aimer垂直座標設定</summary>
        ''' <param name="centerY">
        '''   垂直方向中心
        '''   ※レンジは0～1023(0x0~0x3FF)の範囲.
        ''' </param>
        ''' <returns>True:成功, False:失敗</returns>
        ''' <remarks>
        '''   1. ステータス"Device Acknowledge Frame" [0x06] は承知・受理します．
        '''   	ステータス"Negative Acknowledge Frame" [0x07] は承知・拒否します．
        ''' </remarks>
        Public Function SetAimerPos_CenterY(ByVal centerY As Integer) As Boolean
            ' centerY,窓中心座標現在値のセット

            Send("[F1U" + QQ(922) + QQ(centerY, 5))
            ' Only an exact "OK" plus CR sets True. NG, or any other reply, leaves the function's
            ' default False in place.
            Dim replyStr As String = ReadS(300, 30)
            If replyStr Like "OK" & CR Then
                SetAimerPos_CenterY = True
            ElseIf replyStr Like "NG" & CR Then
                SetAimerPos_CenterY = False
            End If

            Return SetAimerPos_CenterY
        End Function

#End Region

#Region "回帰、回帰直線計算関連"
        ' プロトコル
        ' A.
        ' [F1U\t924,id\tX0 ＜CR＞
        ' [F1 U\t924,id\tX1 ＜CR＞
        ' [F1U\t924,id\tX2 ＜CR＞
        ' [F1U\t924,id\tXn ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        '	… n+1 lines.
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' X0=0000～1023(0x0000～0x03FF)の範囲
        ' X1=0000～1023(0x0000～0x03FF)の範囲
        ' X2=0000～1023(0x0000～0x03FF)の範囲
        ' Xn=0000～1023(0x0000～0x03FF)の範囲
        '
        ' B.
        ' [F1U\t925,id\tY0 ＜CR＞
        ' [F1 U\t925,id\tY1 ＜CR＞
        ' [F1U\t925,id\tY2 ＜CR＞
        ' [F1U\t925,id\tYn ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        '	… n+1 lines.
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' Y0=0000～1023(0x0000～0x03FF)の範囲
        ' Y1=0000～1023(0x0000～0x03FF)の範囲
        ' Y2=0000～1023(0x0000～0x03FF)の範囲
        ' Yn=0000～1023(0x0000～0x03FF)の範囲
        '
        ' C.
        ' [F1U\t926,id n ＜CR＞
        ' OK,a=±X.XXXXE±X,b=±X.XXXXE±X ＜CR＞
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' n=00～99
        ' a=定数、この数値は設定された範囲であり、
        '   x軸データの最大値、最小値により数値は推移する
        ' b=定数、この数値は設定された範囲であり、
        '   y軸データの最大値、最小値により数値は推移する
        '
        ' D.
        ' [F1U\t927,id 0 N  ＜CR＞
        ' OK,y=±XXXXXXX ＜CR＞
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' N=0000～1023(0x0000～0x03FF)の範囲
        ' y=定数、-511～+511の間
        '****仕様変更には関わらないと思いますが、x=をy=へ変更しました

        ' プロトコル
        ' A.
        ' [F1U\t924,id\tX0 ＜CR＞
        ' [F1 U\t924,id\tX1 ＜CR＞
        ' [F1U\t924,id\tX2 ＜CR＞
        ' [F1U\t924,id\tXn ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' 	… n+1 lines.
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' X0=0000～1023(0x0000～0x03FF)の範囲
        ' X1=0000～1023(0x0000～0x03FF)の範囲
        ' X2=0000～1023(0x0000～0x03FF)の範囲
        ' Xn=0000～1023(0x0000～0x03FF)の範囲
        ' 
        ' B.
        ' [F1U\t925,id\tY0 ＜CR＞
        ' [F1 U\t925,id\tY1 ＜CR＞
        ' [F1U\t925,id\tY2 ＜CR＞
        ' [F1U\t925,id\tYn ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' 	… n+1 lines.
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' Y0=0000～1023(0x0000～0x03FF)の範囲
        ' Y1=0000～1023(0x0000～0x03FF)の範囲
        ' Y2=0000～1023(0x0000～0x03FF)の範囲
        ' Yn=0000～1023(0x0000～0x03FF)の範囲
        ' 
        ' C.
        ' [F1U\t928,id n ＜CR＞
        ' OK,a=±X.XXXXE±X,b=±X.XXXXE±X ＜CR＞
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' n=00～99
        ' a=定数、この数値は設定された範囲であり、
        '   x軸データの最大値、最小値により数値は推移する
        ' b=定数、この数値は設定された範囲であり、
        '   y軸データの最大値、最小値により数値は推移する
        ' 
        ' D.
        ' [F1U\t929,id 0 N  ＜CR＞
        ' OK,y=±XXXXXXX ＜CR＞
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' N=0000～1023(0x0000～0x03FF)の範囲
        ' y=定数、-511～+511の間

        ' プロトコル
        ' A.
        ' [F1U\t924,id\tX0 ＜CR＞
        ' [F1 U\t924,id\tX1 ＜CR＞
        ' [F1U\t924,id\tX2 ＜CR＞
        ' [F1U\t924,id\tXn ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' 	… n+1 lines.
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' X0=0000～1023(0x0000～0x03FF)の範囲
        ' X1=0000～1023(0x0000～0x03FF)の範囲
        ' X2=0000～1023(0x0000～0x03FF)の範囲
        ' Xn=0000～1023(0x0000～0x03FF)の範囲
        ' 
        ' B.
        ' [F1U\t925,id\tY0 ＜CR＞
        ' [F1 U\t925,id\tY1 ＜CR＞
        ' [F1U\t925,id\tY2 ＜CR＞
        ' [F1U\t925,id\tYn ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' OK ＜CR＞
        ' 	… n+1 lines.
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' Y0=0000～1023(0x0000～0x03FF)の範囲
        ' Y1=0000～1023(0x0000～0x03FF)の範囲
        ' Y2=0000～1023(0x0000～0x03FF)の範囲
        ' Yn=0000～1023(0x0000～0x03FF)の範囲
        ' 
        ' C.
        ' [F1U\t930,id n ＜CR＞
        ' OK,a=±X.XXXXE±X,b=±X.XXXXE±X ＜CR＞
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' n=00～99
        ' a=定数、この数値は設定された範囲であり、
        '   x軸データの最大値、最小値により数値は推移する
        ' b=定数、この数値は設定された範囲であり、
        '   y軸データの最大値、最小値により数値は推移する
        ' 
        ' D.
        ' [F1U\t927,id 0 N  ＜CR＞
        ' OK,y=±XXXXXXX ＜CR＞
        ' ＜TB＞ = 0x09
        ' id = 00000～99999
        ' N=0000～1023(0x0000～0x03FF)の範囲
        ' y=定数、-511～+511の間
        ' ===========================================================================*/

#Region "回帰+回帰直線"

        Public Function SetRegressionX(ByVal x() As Integer) As Boolean
            ' Sends the X values with command 924. According to the remarks on
            ' SetRegressionY_AndCalcLine, these must be in place before the Y values and the line
            ' calculation are sent.
            Return SetRegression(x, True)
        End Function

        '!***********************************************
        '! Function Name: SetRegressionY_AndCalcLine 
        '! Input: 
        '! Output: Function name 
        '!***********************************************
        ''' <summary>回帰をセットした上で指定のX座標におけるY座標を取得。</summary>
        ''' <param name="y">
        '''     Y座標OF配列(0～1023(0x0000～0x03FF)の範囲)
        '''     ※n個設定
        ''' </param>
        ''' <param name="rtnA">
        '''     蹴り出し定数α(±X.XXXXE±X,α=任意の文字列)
        '''     ※x軸データの最大値、最小値により数値は推移する
        ''' </param>
        ''' <param name="rtnB">
        '''     蹴り出し定数β(±X.XXXXE±X,β=任意の文字列)
        '''     ※y軸データの最大値、最小値により数値は推移する
        ''' </param>
        ''' <returns>True:成功, False:失敗</returns>
        ''' <remarks>
        '''   1. 回帰直線は y=αX+β で示す.
        '''   2. x座標は所定の事情があり、「[F1U 924」で設定済みとする.
        '''     y座標を所定の順番(y[0]～y[n])に「[F1U 925」で設定する必要がある.
        '''   3. xとyの各数は一致させる必要がある.
        '''   4. 毎回設定する必要があり, 現在設定値を取得しているわけではない.
        ''' 
        '''   ▼使用例
        '''   Dim rtnA As Single
        '''   Dim rtnB As Single
        '''   If SetRegressionX(New Integer() {0, 1, 2, 3, 4}) = True Then
        '''     If sc.SetRegressionY_AndCalcLine(New Integer() {6, 7, 8, 9, 10}, rtnA, rtnB) = True Then
        '''       '      y = αX + β
        '''       LblRtnA.Text = rtnA.ToString
        '''       LblRtnB.Text = rtnB.ToString
        '''     End If
        '''   End If
        '''   
        '''   ▲結果
        '''   rtnA  1
        '''   rtnB  6
        ''' 
        ''' </remarks>
        '************************************************
        Public Function SetRegressionY_AndCalcLine(ByVal y() As Integer, ByRef rtnA As Single, ByRef rtnB As Single) As Boolean
            Dim replyStr As String
            Dim separatedStr() As String
            ' Single.MinValue marks outputs that were never filled, so a caller can tell a failed
            ' parse from a real coefficient.
            rtnA = Single.MinValue
            rtnB = Single.MinValue

            If SetRegression(y, False) = False Then Return False

            ' The count argument is UBound(y), the last index rather than the length, so five Y
            ' values send 4.
            Send("[F1U" + QQ(926) + QQ(UBound(y), 5))
            replyStr = ReadS(2100, 30)

            If replyStr Like "*OK*" Then
                ' "OK,a=1.0000E+0,b=6.0000E+0" loses its labels, any "*10^" becomes E, and the
                ' split leaves two numbers, a = 1 and b = 6, as in the example in the remarks.
                separatedStr = replyStr.Trim({CR}).Replace("OK,a=", "").Replace("b=", "").Replace("*10^", "E").Split(",")
                rtnA = CSng(separatedStr(0))
                rtnB = CSng(separatedStr(1))
                Return True
            ElseIf replyStr Like "*NG*" Then
                Return False
            End If
        End Function

        '!***********************************************
        '! Function Name: SetRegressionY_AndCalcExponent
        '! Input: 
        '! Output: Function name 
        '!***********************************************
        ''' <summary>回帰をセットした上で指定のX座標におけるY座標を取得。</summary>
        ''' <param name="y">
        '''     Y座標OF配列(0～1023(0x0000～0x03FF)の範囲)
        '''     ※n個設定
        ''' </param>
        ''' <param name="rtnK">
        '''     蹴り出し定数α(多項式のX軸)*
        '''     回帰直線b=Log_a(蹴り出し定数α)
        ''' </param>
        ''' <param name="rtnA">
        '''     蹴り出し定数β(切片-定数)*
        ''' </param>
        ''' <returns>True:成功, False:失敗</returns>
        Public Function SetRegressionY_AndCalcExponent(ByVal y As Integer(), ByRef rtnK As Single, ByRef rtnA As Single) As Boolean
            Dim replyStr As String
            Dim separatedStr() As String
            Dim rtnB As Single

            rtnK = Single.MinValue
            rtnA = Single.MinValue

            If SetRegression(y, False) = False Then Return False

            ' Command 928 uses the same Y upload and the same count as the line fit but asks for
            ' the other fit, whose reply has the same a=/b= layout.
            Send("[F1U" + QQ(928) + QQ(UBound(y), 5))
            replyStr = ReadS(2100, 30)

            If replyStr Like "*OK*" Then
                separatedStr = replyStr.Trim({CR}).Replace("OK,a=", "").Replace("b=", "").Replace("*10^", "E").Split(",")
                rtnA = CSng(separatedStr(0))
                rtnB = CSng(separatedStr(1)) '係数
                ' rtnK is e raised to b, so b = 0.6931 gives rtnK close to 2.0. Math.Exp returns a
                ' Double, which is narrowed to Single when it is stored.
                rtnK = Math.Exp(rtnB)

                Return True
            ElseIf replyStr Like "*NG*" Then
                Return False
            End If
        End Function

#End Region

#Region "xまたはyの回帰(回帰のみ計算) 　　※Privateのため、X,Y.の使い分けは要注意"
        Private Function SetRegression(ByVal value As Integer(), ByVal flgIsX As Boolean) As Boolean
            Dim len As Integer
            Dim replyStr As String = ""
            ' One private routine serves both axes, and the flag alone decides whether the values
            ' go out as 924 (X) or 925 (Y).
            Dim command As Integer = IIf(flgIsX = True, 924, 925)

            For cntr As Integer = 0 To UBound(value)
                ' Each element is sent with its index and value, and one "OK" line per element is
                ' added to the expected reply, so n values expect n lines.
                Send("[F1U" + QQ(command) + QQ(cntr, 1) + QQ(value(cntr), 4))
                replyStr += "OK" & CR
            Next

            'レスポンス欄は馬鹿正直に指定数読み込んだあと、返信データが倍になってしまう模様
            len = 0
            ' The expected text and len go to ReadS together. len starts at 0, so the result is
            ' False only if ReadS writes a negative value into it.
            replyStr = ReadS(300, 30, replyStr, len, True)
            Return len >= 0
        End Function
#End Region

        '!***********************************************
        '! Function Name: GetY_FromRegressionLine 
        '! Input:
        '! Output: 
        '!***********************************************
        ''' <summary>回帰直線にx座標代入の上、y座標を計算する.</summary>
        ''' <param name="x">x座標</param>
        ''' <param name="rtnY">y座標</param>
        ''' <returns>True:成功, False:失敗</returns>
        Public Function GetY_FromRegressionLine(ByVal x As Integer, ByRef rtnY As Integer) As Boolean
            Dim replyStr As String
            ' Command 927 with 0 and the X value asks for the Y value on the last computed line;
            ' no regression is sent here.
            Send("[F1U" + QQ(927) + QQ(0, 1) + QQ(x, 4))
            replyStr = ReadS(2100, 30)

            If replyStr Like "*OK*" Then
                ' "OK,y=+0000123" becomes "+0000123" after the label is removed, and CInt turns
                ' that into 123. On NG, or on an unmatched reply, rtnY keeps whatever it held.
                rtnY = CInt(replyStr.Trim({CR}).Replace("OK,y=", "").Replace("*10^", "E"))
                Return True
            ElseIf replyStr Like "*NG*" Then
                Return False
            End If
        End Function

        Public Function WriteAimerSearchingArea(ByVal area As Rectangle, ByVal width As Integer) As Boolean
            ' Five OK lines, one for each of the items 0 to 4 sent below.
            Dim addReadStr As String = "OK" & CR & "OK" & CR & "OK" & CR & "OK" & CR & "OK" & CR
            Dim replyStr As String

            ' Item order is top, bottom, left, right, width. Bottom and Right are Y+Height and
            ' X+Width of the rectangle.
            Send("[F1U" + QQ(929) + QQ(0, 1) + QQ(area.Top, 5))
            Send("[F1U" + QQ(929) + QQ(1, 1) + QQ(area.Bottom, 5))
            Send("[F1U" + QQ(929) + QQ(2, 1) + QQ(area.Left, 5))
            Send("[F1U" + QQ(929) + QQ(3, 1) + QQ(area.Right, 5))
            Send("[F1U" + QQ(929) + QQ(4, 1) + QQ(width, 5))

            ' From 65535 upward, item 5 is also written, always with 65535, and one more OK line
            ' is expected.
            If width >= 65535 Then '-1ならもっと大きい値でもOK...?
                Send("[F1U" + QQ(929) + QQ(5, 1) + QQ(65535, 5))
                addReadStr += "OK" & CR
            End If

            replyStr = ReadS(2100, 300)
            ' The reply must equal the expected OK lines exactly, so one missing or extra line
            ' stops the routine before anything is saved.
            If replyStr <> addReadStr Then Return False

            'save
            Send("[F1U" + QQ(930))
            replyStr = ReadS(2100, 30)
            Return replyStr = "OK" & CR
        End Function

#Region "その他 レガシィシステム"
        Public Function GetSystemEEPROMParam(ByRef data As SystemEEPROMParam) As Boolean
            Dim replyStr As String
            Dim separatedStr() As String
            Dim parsedData() As Integer

            ' One [F39 read returns the whole block as space-separated numbers.
            Send("[F39" & QQ(64, 4) & QQ(32, 4) & QQ(2, 1))
            replyStr = ReadS(300, 30)
            data.allText = replyStr.Trim({CR})
            If replyStr = Nothing Then Return False 'あきらめたもの

            ' Exactly 16 space-separated fields are required; any other count returns False, with
            ' allText already filled.
            separatedStr = replyStr.Trim({CR}).Split(" ")

            If separatedStr.Length <> 16 Then
                Return False
            End If

            ReDim parsedData(15)
            For cntr As Integer = 0 To 15
                parsedData(cntr) = CInt(separatedStr(cntr))
            Next

            ' FromLTRB takes left, top, right and bottom from fields 2, 0, 4 and 1. With 300, 100,
            ' 700 and 140 the area is X 300, Y 100, width 400 and height 40.
            data.aimerArea = Rectangle.FromLTRB(parsedData(2), parsedData(0), parsedData(4), parsedData(1))
            data.aimerWidth = parsedData(5)
            data.aimerVerticalCenter = parsedData(6)
            data.aimerTimeConstant = parsedData(9) 'Aimer_OnT_msec   'LED制御に使用(Max 255)
            data.flashTimeConstant = parsedData(8) 'Flash_OnT_msec   'LED制御に使用(Max 255)

            data.ratioAimerFlash = parsedData(10) 'Aimer_ratio_Flash     'Aimer/Flash点灯時の時間の比率(Aimer Max:255 Flash Max:255)'Aimer=255,FlashMax=*1.0 = 255
            data.aimerIntensity = parsedData(12) 'Aimer_Intensity_Const 'Aimerの明るさ(輝度定数 Max255)'明るさ指標(Min 0-Max 255)
            data.flashIntensity = parsedData(13) 'Flash_Intensity_Const 'Flashの明るさ(輝度定数 Max255)'明るさ指標(Min 0-Max 255)

            Return True
        End Function

        '************************************************
        '*認識精度を向上させるため総合的な調整
        ''' <returns>ok=true,ng=false</returns>
        Public Function WriteLEDCoefficient(ByVal flashTimeConstant As Integer, _
                                            ByVal aimerTimeConstant As Integer, _
                                            ByVal intensityRatio As Integer, _
                                            ByVal aimerIntensity As Integer, _
                                            ByVal flashIntensity As Integer) As Boolean
            Dim writeStr As String = ""
            Dim replyStr As String

            ' Every coefficient is optional: a negative value skips its 93xx write and its
            ' expected OK line. For example, aimerTimeConstant = -1 with the other four set sends
            ' four writes plus the save and expects five OK lines.
            If flashTimeConstant >= 0 Then
                'F1U Rn v
                'Rn=9310(固定値)
                '_vvvvv=0X00000～0X000000FF(0～256)の範囲
                '  電荷分蓄積時間:  大きいほど電荷はよく蓄積される
                Send("[F1U" + QQ(9310) + QQ(flashTimeConstant, 5))
                writeStr += "OK" & CR  'save(固定値)
            End If

            'F1U Rn v
            'Rn=9311(固定値)
            '_vvvvv=0X00000～0X000000FF(0～256)の範囲
            '  電荷分蓄積時間: 大きいほど電荷はよく蓄積される
            If aimerTimeConstant >= 0 Then
                Send("[F1U" + QQ(9311) + QQ(aimerTimeConstant, 5))
                writeStr += "OK" & CR  'save(固定値)
            End If

            'F1U Rn v
            'Rn=9312(固定値)
            '_vvvvv=0X00000～0X000000FF(0～256)の範囲
            '  青通常発光/赤Aimer発光への分解比.
            ' ・小さいほどaimer発光が相対的に大きくなるので，
            '   パターンに載っている赤パーツ部分のより精緻な信号が得られる.
            ' ・大き過ぎると照明光学系仕向け地で定められた波長成分も減少す る.
            ' ・青という言葉に対応するのは照明光学系選択結果.
            ' ・１点非依存で設定する方向に調整する？
            If intensityRatio >= 0 Then
                Send("[F1U" + QQ(9312) + QQ(intensityRatio, 5))
                writeStr += "OK" & CR  'save(固定値)
            End If

            'F1U Rn v
            'Rn=9313(固定値)
            '_vvvvv=0X00000～0X000000FF(0～256)の範囲
            '  Aimer時発光量.
            If aimerIntensity >= 0 Then
                Send("[F1U" + QQ(9313) + QQ(aimerIntensity, 5))
                writeStr += "OK" & CR
            End If

            'F1U Rn v
            'Rn=9314(固定値)
            '_vvvvv=0X00000～0X000000FF(0～256)の範囲
            '  Flash発光量. 
            If flashIntensity >= 0 Then
                Send("[F1U" + QQ(9314) + QQ(flashIntensity, 5))
                writeStr += "OK" & CR  'save(固定値)
            End If

            ' The save command 932 is sent on every call, even when all five values were negative,
            ' so at least one OK line is always expected.
            Send("[F1U" + QQ(932)) 'save
            writeStr += "OK" & CR  'save(固定値)
            ' All the replies are read at once after the save, and the call succeeds only if they
            ' equal the expected OK block exactly.
            replyStr = ReadS(2100, 300)
            Return replyStr = writeStr

            '===========================================================================
            '2008.06.06追加
            '□照明強度とタイミング設定を工場モードで容易に行う方法
            '3．
            '    [F1U R922 v ... タイミング中心座標
            '    [F1U R923 v,v ... 照射時間定数（Aimer/FL）
            '    [F1U R932 v,v ... 照射時間比率、明るさ比率
            'この3パターンでLEDのタイミングや明るさの設定が可能です。

            '    1.[F1U R922
            '    ･タイミング中心座標を設定します。
            '    ･LEDの点灯タイミングをデバイスによって調整します。


            '2.[F1U R923
            '･本コマンドで照射時間定を行います。
            'この環境設定はLEDドライバの応答時間を考慮し、
            '設定を適切に行わなければなりません。

            '小さ過ぎると波形変形が起こりタイミングが変化します。
            '電荷分蓄積時間や信号処理などに応じ
            '『加工対象物の画像取得に十分な時間の長さを確保し、
            '十分な波形を維持する』事を検証し設定しなければなりません。

            '[F1U R923 v,v
            '　R923=9306(固定値)
            '　v=0X00000～0X000000FF(0～32)の範囲
            '　　Aimerの照射時間定数[msec]: 
            '　　                小さい方がIlluminationパルスの立ち上がりが緩やかになる.
            '　　v=0X00000～0X000000FF(0～32)の範囲
            '　　Flashの照射時間定数[msec]: 
            '　　                小さい方がIlluminationパルスの立ち上がりが緩やかになる.
            '　　v=0X00000～0X000000FF(0～256)の範囲

            '【使用例】[F1U 923 00,12 00,16
            '　　Aimerに対し[00]時間遅らせて照射することで、
            '　　フラッシュ(Flash)を気にしないかたちでAimer発光となる.

            '3.照射時間比率、明るさ比率
            '[F1U R932 v,v v,v v,v
            '　R932=9307(固定値)
            '　v=0X00000～0X000000FF(0～256)の範囲
            '　　青通常発光/赤Aimer発光への分解比.
            '　　中柱が青なのに先端に斜め青が出ているので赤を入れています.

            '　v=0X00000～0X000000FF(0～256)の範囲
            '　　Aimer時発光量.

            '　v=0X00000～0X000000FF(0～256)の範囲
            '　　Flash発光量. 

            '　Aimerは『青通常発光の分解結果』である、
            '　帯域制限されTargetに集光している約10%程度の照明光量を使用している為、
            '　他信号が小さく(輝度)Aimer画像に対し影響が少ないことから、
            '　強度の設定は『Aimer時発光量>Flash発光量』の設定を行う。
            ' ===========================================================================*/
        End Function
#End Region

        ''' <summary>
        ''' Write-only switch: each assignment sends one command, D3D for True or D3E for False, and
        ''' reads no reply, so nothing confirms that the device applied it.
        ''' </summary>
        Public WriteOnly Property AimerEnabled() As Boolean
            Set(ByVal value As Boolean)
                If value = True Then
                    Send("[D3D")
                Else
                    Send("[D3E")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each assignment sends one fixed [EAV argument for True and another for False; no reply
        ''' is read.
        ''' </summary>
        Public WriteOnly Property AimerDuringInterval() As Boolean
            Set(ByVal value As Boolean)
                If value = True Then
                    Send("[EAV" & QQ(210202))
                Else
                    Send("[EAV" & QQ(200202))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as AimerDuringInterval, with its own pair of [EAV arguments.
        ''' </summary>
        Public WriteOnly Property AimerDuringDecodeShoot() As Boolean
            Set(ByVal value As Boolean)
                If value = True Then
                    Send("[EAV" & QQ(210200))
                Else
                    Send("[EAV" & QQ(200200))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sends D39 for True and D3A for False, reading no reply.
        ''' </summary>
        Public WriteOnly Property FlashEnabled() As Boolean
            Set(ByVal value As Boolean)
                If value = True Then
                    Send("[D39")
                Else
                    Send("[D3A")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sends [DE2 with the mode. Each reply line is one image, its fields comma-separated in
        ''' the order DE2Param declares them, with Size, ShotArea and Binning spread over their
        ''' parts and the flags as 0 or 1.
        ''' </summary>
        Public Function GetDE2(ByVal mode As Integer, ByRef params() As DE2Param, Optional ByRef allData As String = "") As Boolean
            Dim lines() As String
            Dim f() As String

            ' params is cleared first, so a False return leaves Nothing rather than records from
            ' an earlier call.
            params = Nothing
            Send("[DE2" & QQ(mode, 1))
            allData = ReadS(2100, 30)
            If allData = Nothing Then Return False

            ' Trailing CRs are trimmed before the split so that no empty last line becomes a
            ' record. Each remaining line yields one DE2Param.
            lines = allData.Trim({CR}).Split(CR)
            ReDim params(UBound(lines))
            For i As Integer = 0 To UBound(lines)
                ' Each line needs at least 21 comma fields, indices 0 to 20; a shorter line or a
                ' field that will not convert raises an exception from the indexing or conversion.
                f = Split(lines(i), ",")
                With params(i)
                    .ImageNumber = CInt(f(0))
                    .Owner = CInt(f(1))
                    ' The flags are True only for the exact text "1"; any other value, including
                    ' "true", reads as False.
                    .Inverse = (f(2) = "1")
                    .Index = CInt(f(3))
                    .Quality = f(4)
                    .Size = New Size(f(5), f(6))
                    .ShotArea = New Rectangle(f(7), f(8), f(9), f(10))
                    .Binning = New Size(f(11), f(12))
                    .FlipHorizontal = (f(13) = "1")
                    .FlipVertical = (f(14) = "1")
                    ' CDec converts the gain text using the current culture's decimal separator.
                    .GainAnalog = CDec(f(15))
                    .GainDigital = CDec(f(16))
                    .Integration = CInt(f(17))
                    .Flash = CInt(f(18))
                    .Brightness = CInt(f(19))
                    .BriProduct = CInt(f(20))
                End With
            Next
            Return True
        End Function

        Public Function GetDE2(ByVal mode As Integer, ByRef rtnParam As DE2Param, Optional ByRef allData As String = "") As Boolean
            Dim params() As DE2Param = Nothing
            If GetDE2(mode, params, allData) = False Then Return False
            ' Convenience overload: it runs the array version and keeps only the first line's
            ' record, dropping any others.
            rtnParam = params(0)
            Return True
        End Function

#End Region

    End Class

    Function MicroSecondToQQ(ByVal timeMicrosecond As Integer) As String
        Dim temp As String

        ' Only 0 to 9,999,999 µs is accepted, which keeps the exponent of the format below to a
        ' single digit; anything else shows a message and returns "".
        If timeMicrosecond < 0 Or timeMicrosecond >= 10000000 Then
            MsgBox("マイクロ秒の数値指定が不正です")
            Return ""
        End If

        ' "0.00E0" gives three significant digits and a one-digit exponent. 1500 becomes "1.50E3",
        ' 0 becomes "0.00E0", and 9999 rounds to "1.00E4".
        temp = timeMicrosecond.ToString("0.00E0")
        ' Exponent first, then the leading digit, then the two decimals. "1.50E3" becomes 3150,
        ' "1.00E4" becomes 4100, and "0.00E0" becomes 0 before being handed to QQ with 4.
        Return QQ(CLng(Mid(temp, 6, 1) & Mid(temp, 1, 1) & Mid(temp, 3, 2)), 4)
    End Function

    Function FocusDistanceToFocusModel(ByVal distance As Integer) As FocusType
        ' Select Case takes the first matching branch. 0 and 255 are caught before the ranges, and
        ' a negative distance falls into the below-95 branch as HD.
        Select Case distance
            Case 255, 0
                Return FocusType.Unknown
            Case Is < 95
                Return FocusType.HD
            ' Both ranges include 128, so 128 stops here as MF; SR starts in effect at 129, and
            ' anything above 255 is Unknown.
            Case 95 To 128
                Return FocusType.MF
            Case 128 To 254
                Return FocusType.SR
            Case Else
                Return FocusType.Unknown
        End Select
    End Function

    Function FocusModelToColor(ByVal ft As FocusType) As Color
        Select Case ft
            Case FocusType.HD
                Return Color.Magenta
            Case FocusType.MF
                Return Color.Green
            Case FocusType.SR
                Return Color.Cyan
            Case Else
                ' Nothing for the Color structure is its default, Color.Empty, so Unknown focus
                ' types get an empty colour rather than an exception.
                Return Nothing
        End Select
    End Function

End Module
