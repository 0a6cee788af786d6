' Holds settings shared across the program: the baud rates the port dialog offers, the current
' display language, and two serializable structures for serial port and image options. Bi picks
' the Japanese or English text according to LanguageMode. The ComSetting dialog fills its baud
' list from BAUD_ARRAY, reads a port structure to preset its boxes, and writes the user's choices
' back through SetValues.
Option Explicit On

Public Module Define

#Region "定数定義"


    ''' <summary>
    ''' ComSetting lists these rates as text and selects the stored Baudrate by its text, so a rate
    ''' not in this array opens with no baud selection.
    ''' </summary>
    Public ReadOnly BAUD_ARRAY() As Integer = {300, 600, 1200, _
                                      2400, 4800, 9600, _
                                      19200, 38400, 57600, _
                                      115200, 230400, 460800, _
                                      921600}

#End Region

    Public LanguageMode As Language = Language.English

    ''' <summary>
    ''' Any LanguageMode other than the two enum members falls through both cases and returns an
    ''' empty string.
    ''' </summary>
    Public Function Bi(ByVal Japanese As String, ByVal English As String) As String
        Dim ReturnVal As String = ""
        Select Case LanguageMode
            Case Language.Japanease
                ReturnVal = Japanese
            Case Language.English
                ReturnVal = English
        End Select
        Return ReturnVal
    End Function

#Region "構造体定義"

    <Serializable()> _
    Public Structure iPortSettings
        Dim FlgIsUSBCOM As Boolean

        Dim COMNumber As Integer

        Dim Baudrate As Integer

        Dim Databits As Integer

        Dim Stopbits As System.IO.Ports.StopBits

        Dim Parity As System.IO.Ports.Parity

        Dim HandShake As System.IO.Ports.Handshake

        ''' <summary>
        ''' Each default matches an item in the ComSetting lists (9600, "8", "1", "None", handshake
        ''' index 0), so a fresh structure opens the dialog fully selected.
        ''' </summary>
        Public Sub SetDefaultValues()
            Me.FlgIsUSBCOM = False
            Me.COMNumber = 1
            Me.Baudrate = 9600
            Me.Databits = 8
            Me.Stopbits = System.IO.Ports.StopBits.One
            Me.Parity = System.IO.Ports.Parity.None
            Me.HandShake = System.IO.Ports.Handshake.None
        End Sub

        ''' <summary>
        ''' Values are stored as given, with no range check.
        ''' </summary>
        Public Sub SetValues(ByVal flgUSBCOM As Boolean, ByVal comn As Integer, ByVal baudrate As Integer, ByVal databits As Integer, ByVal stopbits As System.IO.Ports.StopBits, ByVal parity As System.IO.Ports.Parity, ByVal handshake As System.IO.Ports.Handshake)
            Me.FlgIsUSBCOM = flgUSBCOM
            Me.COMNumber = comn
            Me.Baudrate = baudrate
            Me.Databits = databits
            Me.Stopbits = stopbits
            Me.Parity = parity
            Me.HandShake = handshake
        End Sub
    End Structure


    '画像の設定を格納する
    <Serializable()> _
    Public Structure iImageSettings
        Public FlgExecABC As Boolean

        Public FlgIsJpeg As Boolean

        Public JpegQuality As Integer

        Public SubSample As Integer

        Public FlgBatchTrans As Boolean


        Public Sub SetDefaultValues()
            Me.FlgExecABC = True
            Me.FlgIsJpeg = True
            Me.JpegQuality = 75
            Me.SubSample = 1
            Me.FlgBatchTrans = True
        End Sub

        Public Sub SetValues(ByVal flgExecABC As Boolean, ByVal flgIsJpeg As Boolean, ByVal jpegQuality As Integer, ByVal subSample As Integer, ByVal flgBatchTrans As Boolean)
            Me.FlgExecABC = flgExecABC
            Me.FlgIsJpeg = flgIsJpeg
            Me.JpegQuality = jpegQuality
            Me.SubSample = subSample
            Me.FlgBatchTrans = flgBatchTrans
        End Sub
    End Structure

#End Region
#Region "enum定義"


    ''' <summary>
    ''' There is no zero member, so Bi only returns text while LanguageMode holds one of these two
    ''' values.
    ''' </summary>
    Public Enum Language As Integer
        Japanease = 1
        English = 2
    End Enum

#End Region

End Module
