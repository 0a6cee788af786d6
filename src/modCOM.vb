' Serial-port helpers for a device driven by ESC-prefixed text commands, plus small numeric, beep,
' timing and rectangle utilities. Ports are opened and closed through COMOPEN and COMCLOSE.
' Commands go out through COMWriteLine or CommandSend, and replies come back through COMRead,
' COMReadS or COMReadByte, which poll BytesToRead and either decode Shift_JIS text or list raw
' bytes. CheckBaudRate and RS232CSpeedUp probe and switch the rate on both ends. AutoSelectCOM
' uses AutoSearchUSBCOMn to find a USB scanner's COM number and records it in the main form's
' CurrentComSetting. A read in COMReadS can be cancelled from elsewhere through the module-level
' g_FlgCencelRead flag.
Imports System.IO.Ports
Imports System.Threading
Imports System

Module modCOM


    ''' <summary>
    ''' ASCII control characters; COMWriteLine and CommandSend put ESC in front of the text they
    ''' send.
    ''' </summary>
    Public Const gcom_ESC As Char = Chr(27)
    Public Const gcom_CR As Char = Chr(13)
    Public Const gcom_ACK As Char = Chr(6)
    Public Const gcom_NAK As Char = Chr(21)
    Public Const gcom_ENQ As Char = Chr(5)
    Public Const gcom_ETB As Char = Chr(23)
    Public Const gcom_CAN As Char = Chr(24)
    ''' <summary>
    ''' Set from elsewhere to stop a waiting COMReadS. COMReadS clears it again when it acts on it
    ''' and reports errNum -4, so one request cancels one read.
    ''' </summary>
    Public g_FlgCencelRead As Boolean
    ''' <summary>
    ''' Decides whether COMOPEN shows a message when Open throws; the failure is returned as False
    ''' either way.
    ''' </summary>
    Public g_FlgShowCOMErrorMessage As Boolean

    Public gComOption As iComOption

    Public g_progressBar As ProgressBar

    ''' <summary>
    ''' A bundle of serial settings that mirrors SerialPort properties, plus a USB flag.
    ''' </summary>
    Public Structure iComOption
        Dim PortName As String
        Dim BaudRate As Integer
        Dim Parity As System.IO.Ports.Parity
        Dim DataBits As Integer
        Dim StopBits As System.IO.Ports.StopBits
        Dim RtsEnable As Boolean
        Dim DtrEnable As Boolean
        Dim NewLine As String
        Dim ComUSB As Boolean
    End Structure

    ''' <summary>
    ''' 以第一个COM为默认值,呼叫本函数会自动更新可用的COM列表.
    ''' </summary>
    ''' <param name="cmbObj"></param>
    ''' <remarks></remarks>
    Public Sub COM_SetPortName(ByRef cmbObj As ComboBox)
        ' The list is cleared first so that repeated calls start fresh. When no port exists, the
        ' box stays empty with no selection.
        cmbObj.Items.Clear()

        Dim ports() As String
        Dim port As Int32
        ports = System.IO.Ports.SerialPort.GetPortNames

        If ports.Length = 0 Then
            Exit Sub    '没有可用串口时,跳过
        End If

        For i As Integer = 0 To UBound(ports)
            ' Only the number is kept, so "COM3" becomes 3 through implicit conversion to Int32
            ' before it is inserted.
            port = Replace(ports(i), "COM", "")
            cmbObj.Items.Insert(i, port)
        Next i

        ' The first listed port becomes the default.
        cmbObj.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' 设置Baudrate的选项和默认值
    ''' </summary>
    ''' <param name="cmbObj"></param>
    ''' <remarks></remarks>
    Public Sub COM_SetBaudRate(ByRef cmbObj As ComboBox)

        With cmbObj
            ' Options are inserted in BAUD_ARRAY order at matching indexes.
            For i As Integer = 0 To UBound(BAUD_ARRAY)
                .Items.Insert(i, BAUD_ARRAY(i))
            Next

        End With


        cmbObj.Text = "9600"

    End Sub


    ''' <summary>
    ''' 关闭COM, 按操作者提供的设定,更新设置,然后打开COM.
    ''' </summary>
    ''' <param name="objPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function COMRENEW(ByRef objPort As SerialPort) As Boolean

        Try

            ' The main form's SetComPort does the actual close, reconfigure and reopen. Any
            ' exception there becomes a message and a False result.
            frmMain.SetComPort(objPort, True)


            Return True
        Catch
            MsgBox(Bi("ポート設定の更新に失敗しました", "Failed to change port-settings!"))
            Return False
        End Try



    End Function


    ''' <summary>
    ''' 开COM端口
    ''' </summary>
    ''' <param name="objPort"></param>
    ''' <remarks></remarks>
    Public Function COMOPEN(ByRef objPort As SerialPort) As Boolean
        Dim rtnval As Boolean = False

        ' An already open port is reported and left as it is. Because False is returned, the
        ' caller cannot tell this case from a failed open by the result alone.
        If objPort.IsOpen = True Then
            MsgBox("Port " & objPort.PortName & Bi("は既に開かれています", " is already open!"), MsgBoxStyle.Information)
            Return False
        End If

        Try
            objPort.Open()
            ' Success is read back from IsOpen rather than assumed after Open returns.
            rtnval = objPort.IsOpen
        Catch ex As Exception
            If g_FlgShowCOMErrorMessage = True Then
                MsgBox(ex.Message & Bi("ポートの設定を確認して下さい。", "Please check the 'Port Config.'"))
            End If

            ' When Open fails, the port object is disposed before False is returned.
            objPort.Dispose()
            Return False
        End Try

        Return rtnval

    End Function
    Public Sub COMCLOSE(ByRef objPort As SerialPort)
        ' A closed port returns at once and is not disposed.
        If objPort.IsOpen = False Then
            Exit Sub

        End If

        Try

            ' Pending input is dropped before closing. Errors from either call are swallowed, and
            ' Finally disposes the port whether or not they occur.
            objPort.DiscardInBuffer()
            objPort.Close()
        Catch ex As Exception
        Finally
            objPort.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' 写入字符串
    ''' </summary>
    ''' <param name="strVal"></param>
    ''' <remarks></remarks>
    Public Sub COMWrite(ByRef objPort As SerialPort, ByVal strVal As String)

        Try

            ' When the port is closed, the text is dropped silently with no message.
            If objPort.IsOpen = False Then
                Exit Sub
            End If


            ' Write sends the text exactly as given, without the ESC prefix or NewLine that
            ' COMWriteLine adds.
            objPort.Write(strVal)

        Catch ex As Exception
            ' A failed write shows the error and then disposes the port.
            MsgBox(ex.Message, MsgBoxStyle.Information)

            Try
                objPort.Dispose()
            Finally

            End Try

        End Try

    End Sub


    ''' <summary>
    ''' 写入, 自动在开头加ESC,
    ''' </summary>
    ''' <param name="strVal"></param>
    ''' <remarks></remarks>
    Public Sub COMWriteLine(ByRef objPort As SerialPort, ByVal strVal As String)

        If objPort.IsOpen = False Then
            Exit Sub
        End If


        Try
            ' ESC goes first and WriteLine appends the port's NewLine, so "Z1" goes out as ESC, Z,
            ' 1, then NewLine.
            objPort.WriteLine(gcom_ESC & strVal)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information)

            Try
                objPort.Dispose()
            Finally

            End Try

        End Try

    End Sub


    Public Function ByteToChar(ByVal byt As Byte) As Char
        ' Chr maps values above 127 through the current ANSI code page, so the result for those
        ' bytes depends on the system locale.
        Return Chr(byt)
    End Function

    ''' <summary>
    ''' 看是否需要USB COM或者RS232加速
    ''' </summary>
    ''' <param name="objPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckFlgAutoSpeedUp(ByRef objPort As SerialPort) As Boolean
        '看每种机型在厂家默认的状态下配对,如果不是最大速度,自动增速
        Const POTOTYPE_MAXB As Integer = 115200

        ' True only for a non-USB port that is not already at 115200. The open main window is read,
        ' since frmMain's default instance is another form on a worker thread.
        If CType(Application.OpenForms("frmMain"), frmMain).CurrentComSetting.FlgIsUSBCOM = False AndAlso objPort.BaudRate <> POTOTYPE_MAXB Then

            Return True
        End If

        Return False

    End Function


    ''' <summary>
    ''' 注意，使用这个函数必须配合Thread或者BackgroundWorker(推荐),在主线程中使用的话,会经常无响应.
    ''' </summary>
    ''' <param name="objPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function COMRead(ByRef objPort As SerialPort, Optional ByVal numReadWait As Single = 100) As String

        ' An upper bound of &H2000 gives 8193 bytes, doubled whenever it fills.
        Dim _abytBuff(&H2000) As Byte
        Dim _numReadBytes As Integer
        Dim _rtnString As String

        _numReadBytes = 0
        ' numReadWait is converted to whole milliseconds. Each pass sleeps that long and then
        ' reads whatever has arrived.
        Dim _waitMsec As Integer = numReadWait

        ' The loop ends after the first sleep that leaves no bytes waiting. With the default 100
        ' ms, bursts about 50 ms apart are gathered into one result, while a pause longer than the
        ' wait ends the read.
        Do
            Thread.Sleep(_waitMsec)

            Dim _rdSize As Integer
            Try
                If objPort.BytesToRead <= 0 Then
                    Exit Do
                End If

            Catch ex As Exception
                Exit Do

            End Try

            ' Doubling keeps the free space for Read above zero. For example, after 8193 bytes the
            ' upper bound becomes 16384, giving 16385 slots.
            If _numReadBytes >= _abytBuff.Length Then ReDim Preserve _abytBuff(UBound(_abytBuff) * 2)
            ' Read may return fewer bytes than requested, so the running offset places each chunk
            ' right after the previous one.
            _rdSize = objPort.Read(_abytBuff, _numReadBytes, _abytBuff.Length - _numReadBytes)
            _numReadBytes += _rdSize

        Loop

        If _numReadBytes > 0 Then
            ' Bytes are decoded as Shift_JIS only once at the end, so a multibyte character split
            ' across two reads still decodes as one character.
            _rtnString = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(_abytBuff, 0, _numReadBytes)
        Else
            _rtnString = ""
        End If

        Return _rtnString

    End Function

    ''' <summary>
    ''' COMRead的智能型(2046步)
    ''' </summary>
    ''' <param name="objPort"></param>
    ''' <param name="timeout1">一开始用的是readInterval,就是说,每返回一次数据就算一次时间增加,这样可以防止长串数据在中断时被中途强行截止,直到最后一个文字传输完毕,不过例如程序有问题,造成系统进入死循环,则无法抓到时间,而会被锁死住.因此设置此参数为最大总时间.</param>
    ''' <param name="timeout2">(检查间隔(time/300秒),如果处理速度较快,检查间隔/2),如果在大循环代码下,应该设置为0,以保证能立刻收到最新的文字.</param>
    ''' <param name="keyword">选填,如果设置，匹配到关键字即结束（Debug用，可去除）。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' [2]如果已经读取的数据量达到或者超过缓冲区大小，则扩大缓冲区。
    ''' V2.4Add KeyWord.17:52:38
    ''' 
    ''' Timeout2的目的在于：在高速连续数据下，延迟读取的时间。即使是0，也有中间延迟。
    ''' </history>
    Public Function COMReadS( _
                            ByRef objPort As SerialPort _
                            , Optional ByVal timeout1 As Integer = 2100 _
                            , Optional ByVal timeout2 As Integer = 30 _
                            , Optional ByVal keyword As String = "" _
                            , Optional ByRef errNum As Integer = 0 _
                            , Optional ByVal ShowPOPUP As Boolean = False _
                            , Optional ByVal endingProgressValue As Integer = -1 _
                            ) As String

        Dim FlgProgressBarInvoke As Boolean = (endingProgressValue >= 0)

        Dim prgPreValue As Integer = 0                              '开始的值
        Dim prgOneStepValue As Single = ((prgPreValue - endingProgressValue) / timeout1)
        Dim thresholdTime As Integer = timeout1 * 0.7               '可判定结束的时间
        Dim startTime1 As Integer                                   '1个字符受信后算起的时间
        Dim result As Integer                                       '每一次的受信值，用与匹配keyword。
        ' An upper bound of &H2000 gives 8193 bytes, and either read loop doubles it when it is
        ' full.
        Dim _rgbBuf(&H2000) As Byte                                 'Read的缓冲区

        Dim iCNT = 0, resultString As String = ""

        ' errNum reports the outcome: 0 for success, -1 for nothing received within timeout1, -2
        ' for data without the keyword followed by a timeout1 gap, -3 for an exception, and -4 for
        ' a cancel through g_FlgCencelRead.
        errNum = 0                                          '没有发生错误

        '开始读取的时间
        Dim startTime2 As Integer = Environment.TickCount   '读取时间

        '开始读取
        Try

            ' An empty keyword only waits for the first byte before draining. Any other keyword
            ' keeps reading chunks until it appears in the decoded text.
            Select Case keyword
                Case ""
                    ' Here timeout1 counts from the start of the wait, 2100 ms by default. When it
                    ' expires, errNum is -1, but the drain loop below still runs.
                    startTime1 = Environment.TickCount
                    Do
                        ' Cancel is checked on each pass. The flag is reset so the next read is
                        ' not cancelled too, and Finally still discards input and can show the -4
                        ' message.
                        If g_FlgCencelRead = True Then
                            g_FlgCencelRead = False
                            errNum = -4
                            Return resultString
                        End If
                        ' DoEvents keeps the form responsive when this polling runs on the UI
                        ' thread.
                        Application.DoEvents()


                        If Environment.TickCount - startTime1 >= timeout1 Then
                            errNum = -1
                            Exit Do
                        End If
                    Loop Until objPort.BytesToRead >= 1
                Case Else

                    Do

                        Application.DoEvents()
                        ' The clock restarts before each chunk, so timeout1 limits each gap
                        ' between chunks rather than the total time. A device sending a little
                        ' data every second does not time out until the keyword shows.
                        startTime1 = Environment.TickCount                       '1个字符受信后算起的时间
                        '等待1个字符输入
                        Do

                            If g_FlgCencelRead = True Then
                                g_FlgCencelRead = False
                                errNum = -4
                                Return resultString
                            End If
                            Application.DoEvents()

                            If Environment.TickCount - startTime1 >= timeout1 Then
                                ' iCNT separates a silent device (-1) from one that sent data
                                ' without the keyword (-2).
                                If iCNT > 0 Then
                                    errNum = -2     '开始有受信，但受信后等待处于逾时
                                Else
                                    errNum = -1     '完全从没有受信过
                                End If

                                Exit Do
                            End If

                        Loop Until objPort.BytesToRead >= 1
                        ' On either timeout the outer loop stops, and resultString holds the text
                        ' decoded so far.
                        If errNum < 0 Then
                            Exit Do      '受信失败
                        Else

                            ' The whole buffer is decoded again after every chunk, so a keyword
                            ' split across two reads is still found. A full buffer is doubled first.
                            If iCNT >= _rgbBuf.Length Then ReDim Preserve _rgbBuf(UBound(_rgbBuf) * 2)
                            result = objPort.Read(_rgbBuf, iCNT, _rgbBuf.Length - iCNT)
                            iCNT += result
                            resultString = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(_rgbBuf, 0, iCNT)
                        End If

                    Loop Until resultString.IndexOf(keyword) > -1

            End Select


            ' The drain loop sleeps timeout2 ms and reads again until a sleep ends with nothing
            ' waiting. With timeout2 = 0 the check repeats at once, so even a short gap in the
            ' data ends it.
            Do
                ' Doubling happens before Read so that at least one free byte remains for it.
                If iCNT >= _rgbBuf.Length Then
                    ReDim Preserve _rgbBuf(UBound(_rgbBuf) * 2)
                End If

                Thread.Sleep(timeout2)

                If objPort.BytesToRead <= 0 Then
                    '读到没有什么可以读的了，就结束
                    Exit Do
                End If
                result = objPort.Read(_rgbBuf, iCNT, _rgbBuf.Length - iCNT)
                iCNT += result




            Loop
            '离开循环，做最后的受信动作
            resultString = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(_rgbBuf, 0, iCNT)

        Catch
            ' Any exception, including Read on a port closed mid-read, leads to a message and
            ' errNum -3. The returned text is whatever was decoded so far, which is still empty on
            ' the empty-keyword path.
            If objPort.IsOpen = True Then
                MsgBox("受信失敗しました")

            Else
                MsgBox("ポートは閉じられています", MsgBoxStyle.OkOnly, "O.P.")

            End If

            errNum = -3
            Return resultString

        Finally
            ' Whenever the port is open, leftover input is discarded on every exit, including the
            ' cancel return. Bytes arriving after the drain loop therefore do not reach the next
            ' read.
            If objPort.IsOpen Then
                objPort.DiscardInBuffer()


            End If

            ' Only -1, -2 and -4 have popups here; -3 already showed its own message in Catch.
            If ShowPOPUP Then
                Select Case errNum
                    Case -1
                        MsgBox("文字を受信できませんでした")

                    Case -2
                        'Timeoutのため受信が中止された場合
                        MsgBox("期待される文字を受信できませんでした")

                    Case -4
                        MsgBox("受信が強制的にキャンセルされました")
                End Select

            End If

        End Try

        Return resultString

    End Function

    Public Function COMReadByte(ByRef objPort As SerialPort, Optional ByVal numReadWait As Single = 100) As String
        ' Uses the same polling as COMRead, with an upper bound of &H1000 (4097 bytes) that is
        ' doubled when full.
        Dim _abytBuff(&H1000) As Byte
        Dim _numReadBytes As Integer
        Dim _rtnString As String

        _numReadBytes = 0
        Dim _waitMsec As Integer = numReadWait

        Do
            Thread.Sleep(_waitMsec)

            ' Unlike COMRead, exceptions from BytesToRead or Read go straight to the caller.
            If objPort.BytesToRead <= 0 Then
                Exit Do
            End If

            Dim _rdSize As Integer

            If _numReadBytes >= _abytBuff.Length Then ReDim Preserve _abytBuff(UBound(_abytBuff) * 2)
            _rdSize = objPort.Read(_abytBuff, _numReadBytes, _abytBuff.Length - _numReadBytes)
            _numReadBytes += _rdSize

        Loop


        If _numReadBytes > 0 Then
            Dim i As Integer
            _rtnString = ""


            ' Bytes are listed as decimal values separated by commas, so ESC followed by "A" gives
            ' "27,65".
            For i = 0 To _numReadBytes - 1
                If _rtnString <> "" Then
                    _rtnString = _rtnString & ","
                End If
                _rtnString = _rtnString & _abytBuff(i).ToString
            Next i


        Else
            _rtnString = ""

        End If

        Return _rtnString

    End Function

    <DebuggerStepThrough()> Function QQ(ByVal number As Long, Optional ByVal digit As Integer = -1) As String
        '数値を渡して前にQを入れた文字列を返す

        '数値の場合
        Dim i As Integer
        Dim buf As String = ""
        Dim numberText As Object
        ' When digit is left at -1, the length of this text, sign included, sets how many
        ' characters are emitted, so QQ(42) gives "Q4Q2".
        numberText = number.ToString

        If digit = -1 Then
            digit = Len(numberText)
        Else
            ' A given digit count pads with zeros, so QQ(7, 3) formats "007" and gives "Q0Q0Q7". A
            ' longer number is cut, so QQ(1234, 2) gives "Q1Q2".
            numberText = Format(number, New String("0"c, digit))  ' この文字列の長さで0で埋める
            ' The sign takes a place of its own, so QQ(-5, 2) gives "Q-Q0Q5".
            If number < 0 Then digit += 1
        End If

        '数字ループ
        For i = 1 To digit ' 各数字について繰り返し
            buf = buf & "Q" & Mid(numberText, i, 1)

        Next
        Return buf

    End Function

    <DebuggerStepThrough()> Function QQ(ByVal moji As String) As String
        '文字列の場合
        Dim number As Integer = 0

        Try
            ' The text's own length becomes the digit count, so leading zeros survive: "007"
            ' parses to 7 and still gives "Q0Q0Q7".
            number = Integer.Parse(moji)
            '数値の場合の関数を呼び出し
            Return QQ(number, moji.Length)

        Catch ex As Exception
            '変換できない場合は空の文字列を返す
            MsgBox("数字以外の文字が含まれている可能性があります")
            Return ""
        End Try
    End Function


    Public Sub CommandSend(ByVal text As String, ByRef myport As SerialPort)

        ' Uses the same framing as COMWriteLine but without the open check or catch, so write
        ' errors reach the caller.
        myport.WriteLine(gcom_ESC & text)

    End Sub

    Function ArToStr(ByVal ar As Array) As String
        ' Nothing gives the marker text "NoArray" rather than an empty string, so a missing array
        ' and an empty one stay distinguishable.
        If ar Is Nothing Then Return "NoArray"
        Dim iPos As Integer
        Dim rtnString As String = ""
        ' Only the first dimension is walked. A Nothing element leaves an empty slot, so {1,
        ' Nothing, 3} gives "1,,3".
        For iPos = 0 To UBound(ar, 1)

            If ar(iPos) IsNot Nothing Then
                rtnString = rtnString & ar(iPos).ToString & ","
            Else
                rtnString = rtnString & ","
            End If

        Next iPos
        ' The trailing comma is dropped. Math.Max keeps the length at 0 for an empty array, so the
        ' result is "".
        Return Mid(rtnString, 1, Math.Max(rtnString.Length - 1, 0))

    End Function
    ''' <summary>
    ''' A shared start mark in milliseconds: debugTimeStart sets it, and debugTime and debugTS
    ''' measure from it.
    ''' </summary>
    Public debugStart As Integer
    Function debugTimeStart() As String
        debugStart = Environment.TickCount
        Return "===================▼Debug Time Start"
    End Function

    Function debugTime() As Integer
        Return Environment.TickCount - debugStart
    End Function

    Function debugTS() As String
        ' The elapsed milliseconds fill the five zeros of the custom format, so 1234 appears as
        ' "Time: 01234" after the marker.
        Return debugTime().ToString("===================▲Time: 00000")
    End Function


    ''' <summary>
    ''' 提速或者降速
    ''' </summary>
    ''' <param name="flgSpeedUp"><c>True</c>为提速;<c>False</c>为降速.</param>
    ''' <remarks></remarks>
    Public Sub RS232CSpeedUp(ByRef objPort As SerialPort, ByVal flgSpeedUp As Boolean)
        Const FASTEST_BAUD As Integer = 115200


        ' The command goes out at the current rate before the pause, and only then does the local
        ' port follow. The new rate is also stored in the main form's CurrentComSetting.
        If flgSpeedUp = True Then
            'SZZ2 = 115200bps
            CommandSend("SZZ2", objPort)
            Threading.Thread.Sleep(500)
            objPort.BaudRate = FASTEST_BAUD
            frmMain.CurrentComSetting.Baudrate = FASTEST_BAUD

        Else
            'Lowest speed = 9600bps
            CommandSend("U2K6Z2", objPort)
            Threading.Thread.Sleep(1000)
            objPort.BaudRate = 9600
            frmMain.CurrentComSetting.Baudrate = 9600

        End If

    End Sub

    ''' <summary>
    ''' 检查是否是匹配的Baudrate返回<c>115200</c>还是<c>9600</c>,没有匹配返回<c>-1</c>
    ''' </summary>
    ''' <param name="objPort"></param>
    ''' <remarks></remarks>
    Public Function CheckBaudRate(ByRef objPort As SerialPort) As Integer

        Const CHECK_COMMAND As String = "Z1"

        ' 115200 is probed first. Each try sends the check command and waits up to 100 ms
        ' (timeout1) for a reply containing "FL"; a nonzero InStr position counts as True.
        objPort.BaudRate = 115200
        CommandSend(CHECK_COMMAND, objPort)


        If InStr(COMReadS(objPort, 100), "FL") Then
            Return 115200

        End If

        ' Second try at 9600. If this also gets no matching reply, the port stays at 9600 and -1
        ' is returned.
        objPort.BaudRate = 9600
        CommandSend(CHECK_COMMAND, objPort)

        If InStr(COMReadS(objPort, 100), "FL") Then
            Return 9600

        End If

        '出错,找不到匹配频率
        Return -1

    End Function


    ''' <summary>
    ''' 自动判断要不要使用USB COM，其COM号是多少
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AutoSelectCOM()
        Dim iUSBCOMn As Integer = 1
        Dim flgAskUSBCOM As Boolean


        Try

            'Auto-search USB COM, if no USB COM connect, prompt Yes/No
            'to the if RS232 is used. If Yes(RS232), set COM1 as default
            iUSBCOMn = AutoSearchUSBCOMn()

            Select Case iUSBCOMn
                ' No scanner found: COM1 is proposed. Cancel returns before CurrentComSetting is
                ' touched, so the earlier setting remains.
                Case -1         'If could not find USB COM, choos to use RS232C
                    flgAskUSBCOM = False    '(-1)Using RS232C as COM
                    iUSBCOMn = 1

                    If MsgBox("没有找到USBCOMscanner,因为接口可能是RS232C,所以自动切换到COM1" & vbCr & _
                        "--------------------" & vbCr & _
                        "USBCOMのスキャナが見つかりませんでした。" & vbNewLine & vbNewLine & _
                        "RS232Cの可能性がありますので、自動的にCOM1にします。", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question Or MsgBoxStyle.Critical) = MsgBoxResult.Cancel Then
                        Return
                    End If


                ' Any other result, including 0, is treated as a USB COM number.
                Case Else       '(0 or Up)Using USB COM setelecting auto-search COM
                    flgAskUSBCOM = True     '(0 or Up)Using USB COM as COM

            End Select


            frmMain.CurrentComSetting.FlgIsUSBCOM = flgAskUSBCOM
            frmMain.CurrentComSetting.COMNumber = iUSBCOMn


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

        End Try

    End Sub

    ''' <summary>
    ''' 自动查找可用的USBCOMscanner对应的COM号码. 全称:AutoSearchUSBCOMnumber
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AutoSearchUSBCOMn() As Integer
        ' If an exception occurs, the function returns -1, as when no USB scanner is listed.
        Try
            Dim iStart As Integer
            ' Runs "powercfg /devicequery all_devices" through the command interpreter named by
            ' ComSpec, with output captured and no window, to get device names as text.
            Dim p As New System.Diagnostics.ProcessStartInfo()
            With p
                .FileName = System.Environment.GetEnvironmentVariable("ComSpec")
                .RedirectStandardInput = False
                .RedirectStandardOutput = True
                .UseShellExecute = False
                .CreateNoWindow = True
                .Arguments = "/c powercfg /devicequery all_devices"
            End With

            Dim ps As System.Diagnostics.Process = System.Diagnostics.Process.Start(p)
            Dim s As String

            With ps
                ' Reading all output before WaitForExit keeps the child process from blocking on a
                ' full output pipe.
                s = .StandardOutput.ReadToEnd()
                .WaitForExit()
                .Dispose()
            End With

            ' Two scanner device names are searched in turn; the first one found sets the start
            ' position, and InStr gives 0 when neither appears.
            iStart = InStr(s, "Mivanix USB Barcode Reader")
            If iStart = 0 Then iStart = InStr(s, "Mivanix USB Code Reader(2D)")

            Select Case iStart

                Case 0
                    AutoSearchUSBCOMn = -1  '-1:找不到USB COM,可能用RS232C
                    Exit Function

                Case Else
                    Dim s2 = Mid(s, iStart)
                    ' Val reads the number after the first "(COM" following the device name and
                    ' stops at the first non-digit, so "(COM7)" gives 7.
                    AutoSearchUSBCOMn = Val(Mid(s2, InStr(s2, "(COM") + 4))


            End Select


            '-1:没有USBCOM用RS232,1,2,3...:对应的COM#
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            AutoSearchUSBCOMn = -1

        End Try

    End Function

    Public Function RectFromCenter(ByVal CenterPoint As Point, ByVal ShootSize As Size) As Rectangle
        Dim ShootingFrame As New Rectangle
        ' The half sizes are Double and are rounded to Integer with banker's rounding. For
        ' example, centre (360, 240) with size 101 x 51 gives X 309.5 → 310 and Y 214.5 → 214.
        ShootingFrame.X = CenterPoint.X - ShootSize.Width / 2
        ShootingFrame.Y = CenterPoint.Y - ShootSize.Height / 2
        ShootingFrame.Size = ShootSize

        Return ShootingFrame

    End Function

    ''' <summary>
    ''' <b>Default Value</b>: <c>Point(360, 240)</c>, To set a Different <c>Point</c>, use <see cref="RectFromCenter(Point, Size)">Overload Version</see> instead.
    ''' <seealso cref="RectFromCenter(Point, Size)">Overload Version</seealso>
    ''' </summary>
    ''' <param name="ShootSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RectFromCenter(ByVal ShootSize As Size) As Rectangle
        ' The centre of AREA_WVGA_FULL, (360, 240), is used.
        Return RectFromCenter(New Point(AREA_WVGA_FULL.Width / 2, AREA_WVGA_FULL.Height / 2), ShootSize)

    End Function


    ''' <summary>
    ''' Read-only rectangle presets anchored at the origin; AREA_WVGA_FULL supplies the centre for
    ''' RectFromCenter.
    ''' </summary>
    Public ReadOnly AREA_SXGA_FULL As Rectangle = New Rectangle(0, 0, 1280, 1000)
    Public ReadOnly AREA_SXGA_HALF As Rectangle = New Rectangle(0, 0, 640, 500)
    Public ReadOnly AREA_WVGA_FULL As Rectangle = New Rectangle(0, 0, 720, 480)

    <DebuggerStepThrough()> Public Function Average(ByVal values() As Integer) As Single
        Dim sum As Integer = 0
        For i As Integer = 0 To UBound(values)
            sum += values(i)
        Next
        ' An empty array makes this 0 / 0 in Single, which gives NaN.
        Return CSng(sum) / values.Length

    End Function

    <DebuggerStepThrough()> Public Function AverageF(ByVal values() As Single) As Single
        ' The sum is kept in Double to hold precision over many Single values. Empty input gives
        ' NaN.
        Dim sum As Double = 0

        For i As Integer = 0 To UBound(values)
            sum += values(i)

        Next
        Return CSng(sum) / values.Length

    End Function


    ''' <summary>
    ''' Returns the Maximum value in a <c>System.Array</c>
    ''' </summary>
    ''' <param name="values">Integer Array to search in</param>
    ''' <returns>Maximum of Array</returns>
    ''' <remarks></remarks>
    <DebuggerStepThrough()> Public Function Max(ByVal values() As Integer) As Integer
        ' Starts from Integer.MinValue, so an empty array returns that value.
        Dim iMax As Integer = Integer.MinValue

        For i As Integer = 0 To UBound(values)
            iMax = Math.Max(iMax, values(i))

        Next
        Return iMax

    End Function

    ''' <summary>
    ''' Returns minimum value of an array
    ''' </summary>
    ''' <param name="values">Integer Array to search in</param>
    ''' <returns>Minimum of Array</returns>
    ''' <remarks></remarks>
    <DebuggerStepThrough()> Public Function Min(ByVal values() As Integer) As Integer
        ' Starts from Integer.MaxValue, so an empty array returns that value.
        Dim iMin As Integer = Integer.MaxValue

        For i As Integer = 0 To UBound(values)
            iMin = Math.Min(iMin, values(i))

        Next
        Return iMin

    End Function


    ''' <summary>
    ''' Beep and Change pre to after. (do,so,do,so...)
    ''' </summary>
    ''' <param name="repeat"></param>
    ''' <param name="delay"></param>
    ''' <remarks></remarks>
    Public Sub BeepOKSign(Optional ByVal repeat As Integer = 1, Optional ByVal delay As Integer = 100)
        ' Each repeat plays 1108 Hz and then 880 Hz for delay ms each. A repeat below 1 plays
        ' nothing.
        For i As Integer = 1 To repeat
            Console.Beep(1108, delay)
            Console.Beep(880, delay)

        Next i

    End Sub

    Public Sub BeepBootSign()
        ' Plays three rising tones of 50 ms each, with a 25 ms pause after each.
        Const wail As Integer = 50
        Console.Beep(1976, wail)
        Thread.Sleep(wail * 0.5)

        Console.Beep(2349, wail)
        Thread.Sleep(wail * 0.5)

        Console.Beep(3136, wail)
        Thread.Sleep(wail * 0.5)

    End Sub

    ''' <summary>
    ''' Sets every element to resetValue.
    ''' </summary>
    ''' <param name="valueArray">Array to reset</param>
    ''' <param name="resetValue">Default value = 0</param>
    ''' <returns><c>True</c> if reset succeeded</returns>
    ''' <remarks></remarks>
    Public Function ResetAllElements(ByRef valueArray() As Integer, Optional ByVal resetValue As Integer = 0) As Boolean
        Try
            ' The values are written into a copy, and a fresh clone is assigned back through
            ' ByRef. The caller's variable then points to a new array, while other references to
            ' the old array keep the old values. A Nothing array throws at Clone, and the function
            ' returns False.
            Dim buf_ary() As Integer = valueArray.Clone
            For i As Integer = 0 To UBound(buf_ary)
                buf_ary(i) = resetValue
            Next

            valueArray = buf_ary.Clone
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function


#Region "Mathematics"


    ''' <summary>
    ''' Make Quadric Function from samples
    ''' </summary>
    ''' <param name="result:a">Self Multiply Factor. Negative value means concave down curve</param>
    ''' <param name="result:b">Self Multiply Factor' Primary Component value</param>
    ''' <param name="result:c">Constant, the last number of the Quadric Function</param>
    ''' <remarks></remarks>
    Public Function QuadricFitting(ByVal x() As Double, ByVal y() As Double, _
    ByRef resultA As Double, ByRef resultB As Double, ByRef resultC As Double) _
    As Boolean

        Dim Quaratic_a As Double
        Dim Quaratic_b As Double
        Dim Quaratic_c As Double
        ' x and y are read in pairs up to x.Length, so y must have at least as many elements as x.
        Dim DataCount As Integer = x.Length

        Dim Sigma_x As Double
        Dim Sigma_x2 As Double
        Dim Sigma_x3 As Double
        Dim Sigma_x4 As Double
        Dim Sigma_y As Double
        Dim Sigma_xy As Double
        Dim Sigma_x2y As Double

        Sigma_y = 0
        Sigma_xy = 0
        Sigma_x2y = 0
        Sigma_x = 0
        Sigma_x2 = 0
        Sigma_x3 = 0
        Sigma_x4 = 0

        '计算连续累加值
        For i As Integer = 0 To DataCount - 1
            Sigma_x += x(i)
            Sigma_x2 += x(i) ^ 2
            Sigma_x3 += x(i) ^ 3
            Sigma_x4 += x(i) ^ 4
            Sigma_y += y(i)
            Sigma_xy += x(i) * y(i)
            Sigma_x2y += x(i) ^ 2 * y(i)

        Next i


        '得到m0
        Quaratic_a = (Sigma_x3 ^ 2 - Sigma_x4 * Sigma_x2) * DataCount + _
            (Sigma_x2 ^ 3 + Sigma_x ^ 2 * Sigma_x4) - 2.0F * Sigma_x3 * Sigma_x2 * Sigma_x


        '得到m1
        Quaratic_b = (Sigma_xy * Sigma_x3 - Sigma_x2 * Sigma_x2y) * DataCount - _
            Sigma_xy * Sigma_x2 * Sigma_x - Sigma_y * Sigma_x3 * Sigma_x + _
            Sigma_x2y * Sigma_x ^ 2 + Sigma_y * Sigma_x2 ^ 2

        '得到m2
        Quaratic_c = (Sigma_xy * Sigma_x4 - Sigma_x2y * Sigma_x3) * DataCount - _
            Sigma_xy * Sigma_x2 ^ 2 - Sigma_y * Sigma_x * Sigma_x4 + _
            Sigma_x * Sigma_x2 * Sigma_x2y + Sigma_y * Sigma_x2 * Sigma_x3

        ' The coefficients are ratios to m0. For example, points (0,1), (1,2), (2,5) give m0 = -4,
        ' m1 = -4 and m2 = 0, so a = 1 and b = 0.
        resultA = Quaratic_b / Quaratic_a
        resultB = Quaratic_c / -Quaratic_a

        ' c is solved from the first normal equation, Σy = aΣx² + bΣx + c·n; in the example, (8 -
        ' 5 - 0) / 3 = 1, giving y = x² + 1.
        resultC = (Sigma_y - resultA * Sigma_x2 - resultB * Sigma_x) / DataCount

        Return True

    End Function

    ''' <summary>
    ''' Overlapped. Use <c>PointF</c> as x,y-Points.
    ''' </summary>
    ''' <param name="p">Array of <c>PointF</c></param>
    ''' <param name="resultA"></param>
    ''' <param name="resultB"></param>
    ''' <param name="resultC"></param>
    ''' <returns><c>Boolean</c></returns>
    ''' <remarks></remarks>
    Public Function QuadricFitting(ByVal p() As PointF, ByRef resultA As Double, ByRef resultB As Double, ByRef resultC As Double) As Boolean


        ' PointF coordinates are Single and are widened to Double before the same fit.
        Dim iLen As Integer = p.Length
        Dim ix(iLen - 1) As Double
        Dim iy(iLen - 1) As Double
        For i As Integer = 0 To iLen - 1
            ix(i) = p(i).X
            iy(i) = p(i).Y

        Next

        Return QuadricFitting(ix, iy, resultA, resultB, resultC)

    End Function

    ''' <summary>
    ''' Transform gaussian to quadratic function
    ''' </summary>
    ''' <param name="x">X coordinates, integer</param>
    ''' <param name="G">Gaussian curve. Member is a value</param>
    ''' <param name="resultCenterX">Peak's X</param>
    ''' <param name="resultN">The value of Gaussian Peak</param>
    ''' <param name="resultSigmaSquare">Smooth factor</param>
    ''' <returns>Return <c>True</c> if could transform.</returns>
    ''' <remarks></remarks>
    Public Function GaussianFitting(ByVal x() As Double, ByVal G() As Double, _
    ByRef resultCenterX As Double, ByRef resultN As Double, ByRef resultSigmaSquare As Double) _
    As Boolean

        Dim Quaratic_a As Double
        Dim Quaratic_b As Double
        Dim Quaratic_c As Double
        Dim DataCount As Integer = G.Length

        Dim yln(DataCount - 1) As Double

        For i As Integer = 0 To G.Length - 1
            ' The log turns G = N·exp(-(x-μ)²/(2σ²)) into a quadratic in x. A G value at or below
            ' zero gives -Infinity or NaN here and spoils the fit.
            yln(i) = Math.Log(G(i))
        Next

        QuadricFitting(x, yln, Quaratic_a, Quaratic_b, Quaratic_c)

        'on mid
        resultCenterX = (-1.0F * Quaratic_b) / (2.0F * Quaratic_a)

        'on left
        resultN = Math.Exp(Quaratic_c - Quaratic_b ^ 2 / (4.0F * Quaratic_a))

        'resultSigmaSquare
        resultSigmaSquare = -1 / (2.0F * Quaratic_a)

        Return True

    End Function


    ''' <summary>
    ''' Overlapped. Use <c>PointF</c> as Points.
    ''' </summary>
    ''' <param name="p">Array of <c>PointF</c></param>
    ''' <param name="resultCenterX">Peak's X</param>
    ''' <param name="resultN">Peak's Y</param>
    ''' <param name="resultSigmaSquare">Gaussian smooth factor</param>
    ''' <returns>Return <c>True</c> if could transform</returns>
    ''' <remarks></remarks>
    Public Function GaussianFitting(ByVal p() As PointF, ByRef resultCenterX As Double, ByRef resultN As Double, ByRef resultSigmaSquare As Double) As Boolean

        ' X becomes the sample positions and Y the Gaussian values, both widened to Double.
        Dim iLen As Integer = p.Length
        Dim y(iLen - 1) As Double
        Dim x(iLen - 1) As Double
        For i As Integer = 0 To iLen - 1
            x(i) = p(i).X
            y(i) = p(i).Y

        Next

        Return GaussianFitting(x, y, resultCenterX, resultN, resultSigmaSquare)

    End Function

#End Region

End Module
