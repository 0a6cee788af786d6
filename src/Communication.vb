' Wraps a SerialPort for exchanging Shift_JIS text, with an abstract base whose subclasses
' configure the port in N_InitialComSettings. Received data takes one of two paths. In
' event-driven mode, Connect attaches a DataReceived handler that decodes bytes from the shared
' readBuffer and marshals the text to a RichTextBox. Otherwise callers poll with ReadS after Send.
' Send echoes the outgoing line, writes it and, when MeasureTime is set, starts the clock that
' ReadS stops into ReadTime. Connect must come before Send or ReadS, and Disconnect undoes
' whatever Connect attached.
Imports System.IO.Ports

Public Module Communication
    Public MustInherit Class SerialComm

        Public Port As New IO.Ports.SerialPort
        ''' <summary>
        ''' Holds 8193 bytes (0 to 8192). Only the first previousReadBufferLength bytes are valid,
        ''' and that count survives between DataReceived events so a two-byte character split across
        ''' reads can be completed by the next one.
        ''' </summary>
        Private readBuffer(8192) As Byte
        Private previousReadBufferLength As Integer
        Public MeasureTime As Boolean = False
        ''' <summary>
        ''' Set by Send when MeasureTime is on and subtracted by ReadS to give ReadTime in
        ''' Environment.TickCount milliseconds.
        ''' </summary>
        Dim StartTime As Integer
        Public ReadTime As Integer
        Public WithEvents ButtonOpen As Button
        Public WithEvents ButtonClose As Button
        Public TextSendData As TextBox
        Public WithEvents ButtonSend As Button
        Public TextReadData As TextBox
        Public RTextReadData As RichTextBox
        ''' <summary>
        ''' When True, received data is pushed to RTextReadData from the DataReceived event; when
        ''' False, data is taken only by ReadS.
        ''' </summary>
        Public FlgEventDriven As Boolean = True
        Public CommandHeadChar As String
        Public RichTextColor As System.Drawing.Color

        ''' <summary>
        ''' N_InitialComSettings is called from here, so a subclass override runs before that
        ''' subclass's own field initializers and constructor body.
        ''' </summary>
        Public Sub New(ByVal readText As RichTextBox, Optional ByVal flgEventDriven As Boolean = True)
            Me.FlgEventDriven = flgEventDriven
            Me.RTextReadData = readText
            N_InitialComSettings()
        End Sub
        ''' <summary>
        ''' Leaves RTextReadData as Nothing, so the echo in Send, SendNaked and ReadS is skipped,
        ''' and no DataReceived handler is attached.
        ''' </summary>
        Public Sub New()
            Me.FlgEventDriven = False
            N_InitialComSettings()
        End Sub


        Public MustOverride Sub N_InitialComSettings()


        Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOpen.Click
            Connect()
        End Sub

        Public Function Connect() As Boolean
            ' If the port cannot be opened, no handler is attached and False is returned.
            If Not COMOPEN(Port) Then Return False

            If FlgEventDriven Then
                AddHandler Port.DataReceived, AddressOf SerialPort_DataReceived_Command
            End If

            Return True
        End Function
        Public Sub Disconnect()
            COMCLOSE(Port)

            ' Mirrors Connect so the handler is removed only in the mode that added it.
            If FlgEventDriven Then
                RemoveHandler Port.DataReceived, AddressOf SerialPort_DataReceived_Command
            End If
        End Sub
        Private Sub SerialPort_DataReceived_Command(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
            SerialPort_DataReceived_Message()
        End Sub

        ' 受信時に呼ばれるイベントハンドラ.
        Private Function SerialPort_DataReceived_Message() As Boolean
            ' Returns True if any bytes were pending; an exception is swallowed and the function
            ' yields False.
            Dim ret As Boolean = False
            Try
                ' 受信データがある場合、バッファに書き込んでいく.
                While Port.BytesToRead > 0
                    ret = True
                    ' バッファがある一定以上の容量になることがあれば、取得した文字列をテキストボックスに書き込む.
                    If Port.BytesToRead + previousReadBufferLength >= readBuffer.Length Then
                        Exit While
                    End If
                    ' バッファの未使用部分に読み込む.
                    Dim length As Integer = Port.Read(readBuffer, previousReadBufferLength, readBuffer.Length - previousReadBufferLength)
                    previousReadBufferLength = previousReadBufferLength + length
                End While

                ' 新しく読み込んだ文字列をテキストボックスに追加する処理.
                If previousReadBufferLength > 0 Then
                    ' ２バイト文字の途中で取得した場合を考慮する.
                    Dim lastByte As Byte = readBuffer(previousReadBufferLength - 1)
                    ' A byte from 129 to 159 (&H81-&H9F) or 224 to 252 (&HE0-&HFC) starts a two-byte
                    ' character unless it is itself the second byte of one, so the bytes are walked
                    ' from the start, and the last byte is held when it starts a character.
                    Dim additionalByteLength As Integer = 0
                    For i As Integer = 0 To previousReadBufferLength - 1
                        Dim b As Byte = readBuffer(i)
                        If additionalByteLength = 0 AndAlso ((b >= &H81 And b <= &H9F) Or (b >= &HE0 And b <= &HFC)) Then
                            additionalByteLength = 1
                        Else
                            additionalByteLength = 0
                        End If
                    Next

                    ' Example: bytes 41 82 decode only the 41 and hold back the 82, while bytes 41
                    ' 82 A0 decode all three because 82 opens a pair that A0 closes.
                    Dim newText As String = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(readBuffer, 0, previousReadBufferLength - additionalByteLength)
                    ' Clearing zeroes the whole buffer and resets the count, so the held lead
                    ' byte, saved earlier in lastByte, is written back afterwards as the only
                    ' carried byte.
                    Clear_readBuffer()
                    If additionalByteLength = 1 Then
                        readBuffer(0) = lastByte
                        previousReadBufferLength = 1
                    End If

                    ' このイベントハンドラはあらゆるスレッドから発火します.
                    ' シリアルポートのイベントハンドラがフォームのスレッドが発火するとは限らないこと.
                    ' スレッドセーフである必要があります. ThreadId でチェックする方法もあります.
                    ' http://msdn.microsoft.com/ja-jp/library/ms171728(v=VS.80).aspx#head2
                    Me.RTextReadData.BeginInvoke(New AppendMessageDelegate(AddressOf Me.AppendMessage), newText)
                End If
                Return ret
            Catch ex As Exception
            End Try
        End Function

        Private Delegate Sub AppendMessageDelegate(ByVal mes As String)

        Private Sub Clear_readBuffer()
            previousReadBufferLength = 0
            Array.Clear(readBuffer, 0, readBuffer.Length)
        End Sub

        ''' <summary>
        ''' Writes CommandHeadChar plus the text, followed by the port's NewLine, then spins until
        ''' the send buffer is empty so the read timer starts only after that. It calls
        ''' AppendMessage directly, so it must run on the control's thread.
        ''' </summary>
        Public Sub Send(ByVal sendingText As String)
            If Me.RTextReadData IsNot Nothing Then Me.AppendMessage("<<< " & sendingText & vbCr)
            Try
                Me.Port.WriteLine(CommandHeadChar & sendingText)
                Do While Me.Port.BytesToWrite > 0
                Loop
                If Me.MeasureTime Then
                    Me.StartTime = Environment.TickCount
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
                ' SerialPort raises InvalidOperationException when the port is not open; that case
                ' is only shown, while any other failure is shown and then rethrown as a new
                ' exception.
                If ex.GetType IsNot GetType(System.InvalidOperationException) Then
                    Throw New Exception(Bi("送信に失敗しました", "Failed to send data!"))
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Writes the text without the head characters or a line ending and does not start the read
        ''' timer; failures are only shown.
        ''' </summary>
        Public Sub SendNaked(ByVal sendingText As String)
            If Me.RTextReadData IsNot Nothing Then Me.AppendMessage("<<< " & sendingText & vbCr)
            Try
                Me.Port.Write(sendingText)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' The byte overload writes the array as is and does not echo it.
        ''' </summary>
        Public Sub SendNaked(ByRef sendingByte As Byte())
            Try
                Me.Port.Write(sendingByte, 0, sendingByte.Length)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Moves the caret to the end before inserting, so the new text takes RichTextColor without
        ''' recoloring earlier text. It touches the control directly, so it must run on the
        ''' control's thread, which is why the event path goes through BeginInvoke.
        ''' </summary>
        Private Sub AppendMessage(ByVal mes As String)
            With Me.RTextReadData
                .SelectionStart = .TextLength
                .SelectionColor = RichTextColor
                .SelectedText = mes
                .SelectionStart = .TextLength
                .ScrollToCaret()
            End With
        End Sub
        ''' <summary>
        ''' Polls the port and returns the decoded text. errNum is 0 on success, -1 when nothing
        ''' arrived within timeout1 ms, -2 when data arrived but the keyword did not, -3 on an
        ''' exception and -4 when g_FlgCencelRead was set. Without a keyword it waits for the first
        ''' byte and then drains; with one it keeps reading until the decoded text contains it.
        ''' </summary>
        Public Function ReadS(Optional ByVal timeout1 As Integer = 2100, _
                            Optional ByVal timeout2 As Integer = 30, _
                            Optional ByVal keyword As String = "", _
                            Optional ByRef errNum As Integer = 0, _
                            Optional ByVal ShowPOPUP As Boolean = False) As String
            Dim received As String = ""
            Dim point As Integer = 0
            Dim rb(8192) As Byte
            Dim length As Integer
            errNum = 0
            Try
                If keyword = "" Then
                    Dim rxtime As Integer = Environment.TickCount
                    Do
                        ' The flag is reset here so one request cancels only one read; Exit Try
                        ' jumps to the Finally, where pending input is discarded.
                        If g_FlgCencelRead = True Then
                            g_FlgCencelRead = False
                            errNum = -4
                            Exit Try
                        End If
                        Application.DoEvents()
                        If ((Environment.TickCount - rxtime) >= timeout1) Then
                            errNum = -1
                            Exit Do
                        End If
                    Loop While (Me.Port.BytesToRead < 1)
                Else

                    Do
                        Application.DoEvents()
                        ' The timeout restarts for each chunk, so timeout1 limits the gap between
                        ' arrivals rather than the whole read.
                        Dim rxtime As Integer = Environment.TickCount
                        Do
                            'com通信cansel
                            If g_FlgCencelRead = True Then
                                g_FlgCencelRead = False
                                errNum = -4
                                Exit Try
                            End If
                            Application.DoEvents()
                            If ((Environment.TickCount - rxtime) >= timeout1) Then
                                If (point > 0) Then
                                    errNum = -2
                                Else
                                    errNum = -1
                                End If
                                Exit Do
                            End If

                        Loop While (Me.Port.BytesToRead < 1)
                        If errNum < 0 Then
                            Exit Do
                        End If


                        ' Doubles capacity when full: UBound 8192 becomes 16384, giving 16385
                        ' bytes.
                        If point >= rb.Length Then ReDim Preserve rb(UBound(rb) * 2)
                        length = Me.Port.Read(rb, point, rb.Length - point)
                        point = point + length
                        ' The whole buffer is decoded on each pass, so a keyword split across
                        ' chunks is still found.
                        received = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(rb, 0, point)

                    Loop Until (received.IndexOf(keyword) > -1)
                End If

                If Me.MeasureTime Then
                    Me.ReadTime = Environment.TickCount - Me.StartTime
                End If
                ' After the wait, reading continues as long as each timeout2 ms pause finds more
                ' bytes, so a reply that arrives in pieces is collected whole. A timeout also
                ' passes through here.
                Do
                    If point >= rb.Length Then
                        ReDim Preserve rb(UBound(rb) * 2)
                    End If
                    ' 2008/1/12 デバッグなし状態で急に遅くなるのでSleepを加えてみる
                    System.Threading.Thread.Sleep(timeout2)
                    If Me.Port.BytesToRead > 0 Then
                        length = Me.Port.Read(rb, point, rb.Length - point)
                        point = point + length
                    Else
                        Exit Do
                    End If
                Loop
                received = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(rb, 0, point)

                If Me.RTextReadData IsNot Nothing Then Me.AppendMessage(received & vbCr)
            Catch
                If Me.Port.IsOpen Then
                    MsgBox(Bi("受信失敗しました", "Failed to receive data!"))
                Else
                    MsgBox(Bi("ポートは閉じられています", "Port has been closed"))
                End If
                errNum = -3
            Finally
                Try
                    If Me.Port.IsOpen Then
                        ' Anything arriving after the last pause is dropped, so the next read
                        ' starts empty.
                        Me.Port.DiscardInBuffer()
                    End If
                Finally
                    If ShowPOPUP Then
                        Select Case errNum
                            Case -1
                                MsgBox(Bi("文字を受信できませんでした", "No character has been received!"))
                            Case -2
                                MsgBox(Bi("期待される文字を受信できませんでした", "Failed to receive expected string!"))
                            Case -4
                                MsgBox(Bi("受信が強制的にキャンセルされました", "Reception has been canceled forcibly!"))

                        End Select
                    End If
                End Try
            End Try
            Return received
        End Function
    End Class

End Module
