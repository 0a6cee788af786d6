' Holds the header of one captured image in one of two encodings: a text record, parsed by finding
' short tags and reading fixed-width digits after them, or a byte record, read as unsigned
' big-endian fields at fixed offsets. Assigning a String or a Byte array through All or AllByte
' selects the encoding by setting IsNewFormat. Properties that support both encodings branch on
' that flag. Identifer, ImageVolume, ImageNumber and the trimmed, shot, amplification and exposure
' fields always read the byte array.
Option Explicit On 

Imports System.Drawing

Public Structure ImgInf
    ''' <summary>
    ''' True once a byte record was assigned. The All and AllByte setters set it, and each
    ''' dual-encoding property reads it to choose between parsing text and reading bytes.
    ''' </summary>
    Public IsNewFormat As Boolean

    ''' <summary>
    ''' Codes as stored in byte 24 or in the digit after ",f". FileFormat returns Err for any other
    ''' code, such as 2.
    ''' </summary>
    Public Enum FileFormatType
        JPEG = 1
        BMP = 3
        TIFF = 4
        Err = 0
    End Enum

    Private m_All As String
    Private m_AllByte() As Byte
    ''' <summary>
    ''' Typed Object so one property accepts either encoding. In byte mode the getter rebuilds a
    ''' Key=value line from the parsed fields. Its last field, Count, reads offsets 43 to 44, so the
    ''' array needs at least 45 bytes.
    ''' </summary>
    Public Property All() As Object
        Get
            If IsNewFormat = False Then
                Return m_All
            Else
                Dim sString As String = ""
                sString &= "Id=" & CStr(Identifer) & ","
                sString &= "Bytes=" & CStr(ImageVolume) & ","
                sString &= "Num=" & CStr(ImageNumber) & ","
                sString &= "Size=" & Size.ToString & ","
                sString &= "TrimLT=" & TrimmedLeftTop.ToString & ","
                sString &= "TrimRB=" & TrimmedRightBottom.ToString & ","
                sString &= "Sub=" & SubSample.ToString & ","
                sString &= "OutMV=" & CStr(mV) & ","
                sString &= "BPP=" & CStr(BitPerPixel) & ","
                sString &= "Format=" & System.Enum.GetName(GetType(FileFormatType), FileFormat) & ","
                sString &= "ShotLT=" & ShotLeftTop.ToString & ","
                sString &= "ShotRB=" & ShotRightBottom.ToString & ","
                sString &= "Binn=" & Binning.ToString & ","
                sString &= "Amp=" & CStr(Amplification) & ","
                sString &= "Expo=" & CStr(ExposureTime) & ","
                sString &= "ShotMV=" & CStr(ShotMV) & ","
                sString &= "Count=" & CStr(RecNum)
                Return sString
            End If
        End Get
        Set(ByVal value As Object)
            ' A value that is neither a String nor a Byte array leaves both the record and
            ' IsNewFormat as they were.
            If TypeOf value Is String Then
                IsNewFormat = False
                m_All = CStr(value)
            ElseIf TypeOf value Is Byte() Then
                IsNewFormat = True
                ' The array is cloned, so later writes to the caller's array do not change this
                ' record.
                m_AllByte = DirectCast(value.Clone(), Byte())
            End If
        End Set
    End Property
    Public Property AllByte() As Byte()
        Get
            Return m_AllByte
        End Get
        Set(ByVal value As Byte())
            IsNewFormat = True
            m_AllByte = CType(value.Clone(), Byte())
        End Set
    End Property

    ''' <summary>
    ''' Reads the four characters after "sx" and after "sy". There is no IsNewFormat check, so this
    ''' only gives a value for text records.
    ''' </summary>
    Public ReadOnly Property Start() As Point
        Get
            Dim aPoint As New Point( _
                CInt(Mid(m_All, InStr(m_All, "sx") + 2, 4)), _
                CInt(Mid(m_All, InStr(m_All, "sy") + 2, 4)))
            Return aPoint
        End Get
    End Property
    Public ReadOnly Property [End]() As Point
        Get
            Dim aPoint As New Point( _
                CInt(Mid(m_All, InStr(m_All, "ex") + 2, 4)), _
                CInt(Mid(m_All, InStr(m_All, "ey") + 2, 4)))
            Return aPoint
        End Get
    End Property

    Public ReadOnly Property Gain() As Integer
        Get
            If IsNewFormat = True Then
                Return Amplification
            Else
                ' Two characters after "g=", so a gain of 100 or more cannot be represented here.
                Return CInt(Mid(m_All, InStr(m_All, "g=") + 2, 2))
            End If
        End Get
    End Property
    Public ReadOnly Property Shutter() As Integer
        Get
            If IsNewFormat = True Then
                Return CInt(ExposureTime)
            Else
                ' Takes the four characters ending one before the "mV" tag. For example, with "mV"
                ' at position 30 it reads positions 25 to 28.
                Return CInt(Mid(m_All, InStr(m_All, "mV") - 5, 4))
            End If
        End Get
    End Property
    Public ReadOnly Property mV() As Integer
        Get
            If IsNewFormat = True Then
                Return CInt(ExtractInt(21, 2))
            Else
                ' Three characters immediately after the same "mV" tag that Shutter reads before.
                Return CInt(Mid(m_All, InStr(m_All, "mV") + 2, 3))
            End If
        End Get
    End Property

    Public ReadOnly Property SubSample() As Point
        Get
            If IsNewFormat = True Then
                Dim aPoint As New Point( _
                    CInt(ExtractInt(19, 1)), _
                    CInt(ExtractInt(20, 1)))
                Return aPoint
            Else
                ' The digit after "bai" is used as an exponent. 2 ^ (digit / 2) gives 1, 2 and 4
                ' for digits 0, 2 and 4, and the same factor is used on both axes.
                Dim iParam As Integer = CInt(Mid(m_All, InStr(m_All, "bai") + 3, 1))
                Dim aPoint As New Point(CInt(2 ^ (iParam / 2)), CInt(2 ^ (iParam / 2)))
                Return aPoint
            End If
        End Get
    End Property
    Public ReadOnly Property RecNum() As Integer
        Get
            If IsNewFormat = True Then
                Return CInt(ExtractInt(43, 2))
            Else
                ' Fixed 1-based positions 82 to 85, found without any tag search.
                Return CInt(Mid(m_All, 82, 4))
            End If
        End Get
    End Property

    Public ReadOnly Property Identifer() As Integer
        Get
            Return CInt(ExtractInt(0, 1))
        End Get
    End Property
    Public ReadOnly Property ImageVolume() As Long
        Get
            Return ExtractInt(1, 4)
        End Get
    End Property
    Public ReadOnly Property ImageNumber() As Long
        Get
            Return ExtractInt(5, 2)
        End Get
    End Property
    Public ReadOnly Property Size() As Size
        Get
            If IsNewFormat = True Then
                Dim aSize As New Size( _
                    CInt(ExtractInt(7, 2)), _
                    CInt(ExtractInt(9, 2)))
                Return aSize
            Else
                ' The inclusive corner span is divided by subsampling times binning, then
                ' truncated. For example, Start.X 0, End.X 639 and SubSample 2 give 640 / 2 = 320.
                Dim aPoint As Point = Me.End
                Dim aSize As New Size( _
                    CInt(Math.Truncate( _
                        (aPoint.X - Me.Start.X + 1) _
                        / (Me.SubSample.X * Me.Binning.X))), _
                    CInt(Math.Truncate( _
                       (Me.End.Y - Me.Start.Y + 1) _
                        / (Me.SubSample.Y * Me.Binning.Y))))
                Return aSize
            End If
        End Get
    End Property
    Public ReadOnly Property TrimmedLeftTop() As Point
        Get
            Dim aPoint As New Point( _
                CInt(ExtractInt(11, 2)), _
                CInt(ExtractInt(13, 2)))
            Return aPoint
        End Get
    End Property
    Public ReadOnly Property TrimmedRightBottom() As Point
        Get
            Dim aPoint As New Point( _
                CInt(ExtractInt(15, 2)), _
                CInt(ExtractInt(17, 2)))
            Return aPoint
        End Get
    End Property
    Public ReadOnly Property BitPerPixel() As Integer
        Get
            If IsNewFormat = True Then
                Return CInt(ExtractInt(23, 1))
            Else
                ' Text records carry no bit depth, so 8 is assumed.
                Return 8
            End If
        End Get
    End Property
    Public ReadOnly Property ShotLeftTop() As Point
        Get
            Dim aPoint As New Point( _
                CInt(ExtractInt(25, 2)), _
                CInt(ExtractInt(27, 2)))
            Return aPoint
        End Get
    End Property
    Public ReadOnly Property ShotRightBottom() As Point
        Get
            Dim aPoint As New Point( _
                CInt(ExtractInt(29, 2)), _
                CInt(ExtractInt(31, 2)))
            Return aPoint
        End Get
    End Property
    Public ReadOnly Property Amplification() As Integer
        Get
            Return CInt(ExtractInt(35, 2))
        End Get
    End Property
    Public ReadOnly Property ExposureTime() As Long
        Get
            Return ExtractInt(37, 4)
        End Get
    End Property
    Public ReadOnly Property FileFormat() As FileFormatType
        Get
            Dim iCode As Integer
            If IsNewFormat = True Then
                iCode = CInt(ExtractInt(24, 1))
            Else
                ' A single digit right after ",f".
                iCode = CInt(Mid(m_All, InStr(m_All, ",f") + 2, 1))
            End If
            ' Casting alone would accept any integer, so undefined codes are mapped to Err.
            If System.Enum.IsDefined(GetType(FileFormatType), iCode) = True Then
                Return CType(iCode, FileFormatType)
            Else
                Return FileFormatType.Err
            End If
        End Get
    End Property
    Public ReadOnly Property Binning() As Point
        Get
            If IsNewFormat = True Then
                Dim aPoint As New Point( _
                    CInt(ExtractInt(33, 1)), _
                    CInt(ExtractInt(34, 1)))
                Return aPoint
            Else
                ' Text records have no binning. 1 by 1 keeps the Size division equal to the
                ' subsampled span.
                Dim aPoint As New Point( _
                    1, 1)
                Return aPoint
            End If
        End Get
    End Property
    Public ReadOnly Property ShotMV() As Integer
        Get
            Return CInt(ExtractInt(41, 2))
        End Get
    End Property
    ''' <summary>
    ''' Reads length bytes at index as one big-endian unsigned number. length must be 1 to 4, and
    ''' index + length must fit inside m_AllByte, or the copy throws.
    ''' </summary>
    Private Function ExtractInt(ByVal index As Integer, ByVal length As Integer) As Long
        Dim aBuf() As Byte = {0, 0, 0, 0}
        ' Right-aligns the bytes in the zeroed buffer, so shorter fields get leading zero bytes.
        Array.ConstrainedCopy( _
            m_AllByte, _
            index, _
            aBuf, _
            4 - length, _
            length)
        ' Reversing puts the last stored byte first. On a little-endian machine ToUInt32 therefore
        ' reads the bytes as big-endian. For example, bytes 01 02 become 0,0,1,2, then 2,1,0,0,
        ' which gives 258.
        Array.Reverse(aBuf)
        Return BitConverter.ToUInt32(aBuf, 0)
    End Function
End Structure
