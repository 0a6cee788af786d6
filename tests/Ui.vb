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

    Public Sub Pump(ByVal done As Func(Of Boolean), Optional ByVal ms As Integer = 15000)
        Dim t0 As Integer = Environment.TickCount
        Do Until done() OrElse Environment.TickCount - t0 > ms
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
    End Sub

    ''' <summary>Calls answer on the dialog of type T once it shows, and waits until it closed.</summary>
    Public Sub Answer(Of T As Form)(ByVal answer As Action(Of T), ByVal open As Action)
        Dim answered As Boolean = False
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                If f Is Nothing OrElse Not f.Visible Then Return
                                tm.Stop()
                                answer(f)
                                answered = True
                            End Sub
        tm.Start()
        open()
        Pump(Function() answered AndAlso Not Application.OpenForms.OfType(Of T)().Any())
        tm.Dispose()
        Assert.True(answered, GetType(T).Name & " did not show")
    End Sub

    ''' <summary>Starts the main window; its Shown opens Port Config, which answer closes.</summary>
    Public Function ShowMain(ByVal answer As Action(Of ComSetting)) As frmMain
        Ui.Answer(answer, Sub() Main.Show())
        Return Main
    End Function

    Public Sub CloseMain()
        Global.ContinuousShootTest.My.MyProject.Forms.frmMain = Nothing
    End Sub
End Module
