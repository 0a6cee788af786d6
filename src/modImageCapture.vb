' Provides helpers for saving captured images and a settings structure for one capture request.
' GetEncoderInfo finds a GDI+ encoder by MIME type, and CheckFolder makes sure an output directory
' exists. ShootOption carries the area, subsampling, fixed gain and shutter, JPEG and transfer
' options as one value.
Imports System.IO
Imports System.Drawing.Imaging

Module modImageCapture

    Public Flg_PortNAK As Boolean
    Public gFlg_Cancel As Boolean
    Public PictureRatio As Single
    ''' <summary>
    ''' Compares against each installed encoder's MimeType, such as image/jpeg, and returns Nothing
    ''' when none matches, so callers must check the result before using it.
    ''' </summary>
    Public Function GetEncoderInfo(ByVal mineType As String) As System.Drawing.Imaging.ImageCodecInfo
        Dim encoders() As System.Drawing.Imaging.ImageCodecInfo
        Dim enc As System.Drawing.Imaging.ImageCodecInfo

        encoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        For Each enc In encoders
            If enc.MimeType = mineType Then
                Return enc
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True only when it creates the folder. When Dir reports a match, it exits with the
    ''' Boolean default False, and a creation error also gives False.
    ''' </summary>
    Public Function CheckFolder(ByVal folderPath As String) As Boolean
        Dim ex As Exception
        Try
            If Dir(folderPath, FileAttribute.Normal) = "" Then
                Directory.CreateDirectory(folderPath)
            Else
                Exit Function
            End If
            Return True

        Catch ex
            'ディレクトリ生成失敗
            Return False
        End Try

    End Function

End Module

Public Structure ShootOption
    ''' <summary>
    ''' Gain and shutter are fixed only when both are given; -1 in either leaves IsFix False and
    ''' both values at 0. Every field except Flg_SpeedUp and TenBitOffset is set here, and those two
    ''' keep 0 and False.
    ''' </summary>
    Public Sub New(ByVal ShootArea As Rectangle, ByVal SubSample As Integer, ByVal IsHighSpeed As Boolean, Optional ByVal gain As Integer = -1, Optional ByVal shutter As Integer = -1, Optional ByVal flgJpeg As Boolean = False, Optional ByVal jpegQuality As Integer = 65, Optional ByVal bpp As Integer = 0)
        Me.ShootArea = ShootArea
        Me.HighSpeed = IsHighSpeed
        Me.SubSample = SubSample
        Me.IsJpeg = flgJpeg
        Me.JpegQ = jpegQuality
        Me.BitPerPixel = bpp
        If gain = -1 OrElse shutter = -1 Then
            Me.IsFix = False
            Me.FixG = Nothing
            Me.FixS = Nothing
        Else
            Me.IsFix = True
            Me.FixG = gain
            Me.FixS = shutter
        End If
        Me.FlgBatchTrans = False
        Me.Flg_IsDE1Command = False
        Me.Flg_GetR3BufferImgData = False
        Me.MemoryOrder = -1
        Me.Flg_TriggerShoot = False
    End Sub
    ''' <summary>
    ''' Maps SubSample to twice its base-2 logarithm and back: SubSample 4 gives 4 and 8 gives 6,
    ''' while setting 6 stores 2^3 = 8. Results are converted to Integer, so values that are not
    ''' powers of two are rounded.
    ''' </summary>
    Private Property LogSubSamble As Integer
        Get
            Return 2 * Math.Log(SubSample, 2)
        End Get
        Set(ByVal Value As Integer)
            SubSample = Math.Pow(2, Value / 2)
        End Set
    End Property
    Public ReadOnly Property WritingSubSample As Integer
        Get
            Return Me.SubSample
        End Get

    End Property
    Public ShootArea As Rectangle
    Public HighSpeed As Boolean
    Public SubSample As Integer
    Public IsFix As Boolean
    Public FixG As Integer  'Gain value for Fix LUT 
    Public FixS As Integer  'Shutter value for Fix LUT
    Public IsJpeg As Boolean
    Public JpegQ As Integer
    Public BitPerPixel As Integer  'take photo with 1, 8, 10bits per pixel
    Public TenBitOffset As Integer

    Public FlgBatchTrans As Boolean
    Public Flg_IsDE1Command As Boolean
    Public MemoryOrder As Integer
    Public Flg_SpeedUp As Boolean
    Public Flg_TriggerShoot As Boolean  '撮像画像をレベル取得するトリガー設定、NO:1msec以下、yes:1~2msec
    Public Flg_GetR3BufferImgData As Boolean
    Public Shared ReadOnly MEMORY_MAX_NUMBER As Integer = 7
End Structure
