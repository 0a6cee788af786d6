' Drives the program's forms on the test's thread the way a user would: shows them, pumps their
' messages and answers the modal dialogs they open.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Ui
    ''' <summary>The thread's default frmMain, the one the dialogs and modules read.</summary>
    Public ReadOnly Property Main As frmMain
        Get
            Return Global.ContinuousShootTest.My.MyProject.Forms.frmMain
        End Get
    End Property

    Public Sub Pump(ByVal done As Func(Of Boolean), Optional ByVal ms As Integer = 10000)
        Dim t0 As Integer = Environment.TickCount
        Do Until done() OrElse Environment.TickCount - t0 > ms
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Assert.True(done(), "timed out")
    End Sub

    ''' <summary>
    ''' Answers the first dialog of type T (that match accepts) once it shows. The result tells
    ''' whether it was answered and has closed.
    ''' </summary>
    Public Function Expect(Of T As Form)(ByVal answer As Action(Of T), Optional ByVal match As Func(Of T, Boolean) = Nothing) As Func(Of Boolean)
        Dim shown As T = Nothing
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                shown = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso (match Is Nothing OrElse match(f)))
                                If shown Is Nothing Then Return
                                tm.Dispose()
                                ' Queued behind the dialog's own Shown, which fills its controls.
                                shown.BeginInvoke(answer, shown)
                            End Sub
        tm.Start()
        Return Function() shown IsNot Nothing AndAlso Not shown.Visible
    End Function

    Public Function ExpectMessage() As Func(Of Boolean)
        Return Expect(Of Form)(Sub(m) m.Close(), Function(m) m.GetType().Name = "MessageBoxForm")
    End Function

    ''' <summary>
    ''' Starts the main window from the saved settings. Its Shown opens Port Config, answered by
    ''' port, and after OK Image Config, answered by image.
    ''' </summary>
    Public Function Start(ByVal port As Action(Of ComSetting), Optional ByVal image As Action(Of ImageSetting) = Nothing) As frmMain
        Dim portDone As Func(Of Boolean) = Expect(port)
        Dim imageDone As Func(Of Boolean) = If(image Is Nothing, Function() True, Expect(image))
        Main.Show()
        Pump(Function() portDone() AndAlso imageDone())
        Return Main
    End Function

    Public Sub CloseMain()
        Global.ContinuousShootTest.My.MyProject.Forms.frmMain = Nothing
    End Sub

    Public ReadOnly Property Settings As Global.ContinuousShootTest.My.Settings
        Get
            Return Global.ContinuousShootTest.My.Settings.Default
        End Get
    End Property

    ''' <summary>Gray levels of an image, row by row.</summary>
    Public Function GrayOf(ByVal img As Image) As Integer(,)
        Dim bmp As New Bitmap(img)
        Dim g(bmp.Height - 1, bmp.Width - 1) As Integer
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                g(y, x) = bmp.GetPixel(x, y).R
            Next
        Next
        Return g
    End Function
End Module

''' <summary>Closes every message box that shows while it lives, and counts them.</summary>
Public Class MessageCloser
    Implements IDisposable
    Private ReadOnly closed As New HashSet(Of Form)
    Private ReadOnly tm As New Timer With {.Interval = 50}

    Public Sub New()
        AddHandler tm.Tick, Sub()
                                For Each m As Form In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm").ToList()
                                    If closed.Add(m) Then m.BeginInvoke(New Action(AddressOf m.Close))
                                Next
                            End Sub
        tm.Start()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return closed.Count
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        tm.Dispose()
    End Sub
End Class
