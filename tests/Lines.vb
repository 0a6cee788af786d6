Imports System.IO
Imports ScannerStub.ScannerStub

' The serial lines the tests run on, in a folder of their own where the program opens COM<n>.
Module Lines
    Public ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "cst-tests-" & Process.GetCurrentProcess().Id)).FullName

    Public Sub UseWork()
        Environment.CurrentDirectory = Work
    End Sub
End Module

''' <summary>The scanner stand-in from stubs/ on COM1, showing a picture; Log is what it printed.</summary>
Public Class StandIn
    Implements IDisposable
    Private ReadOnly proc As Process
    Private ReadOnly printed As New List(Of String)

    Public Sub New(ByVal picture As Bitmap)
        UseWork()
        picture.Save(Path.Combine(Work, "picture.png"), Imaging.ImageFormat.Png)
        Dim exe As String = New Uri(GetType(ScannerStub.ScannerStub).Assembly.CodeBase).LocalPath
        proc = Process.Start(New ProcessStartInfo("mono", """" & exe & """ picture.png 1") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Work})
        AddHandler proc.OutputDataReceived, Sub(s, e)
                                                SyncLock printed
                                                    If e.Data IsNot Nothing Then printed.Add(e.Data)
                                                End SyncLock
                                            End Sub
        proc.BeginOutputReadLine()
        Pump(Function() Log.Contains("ready COM1"))
    End Sub

    Public ReadOnly Property Log As String()
        Get
            SyncLock printed
                Return printed.ToArray()
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        proc.Kill()
        proc.WaitForExit()
        File.Delete(Path.Combine(Work, "COM1"))
    End Sub
End Class

''' <summary>
''' The test's own end of a line on COM9: answer gets each command (without ESC and CR) and each
''' ACK, NAK or ETB, and returns the bytes to send back, or Nothing.
''' </summary>
Public Class FakeLine
    Implements IDisposable
    Public ReadOnly Received As New List(Of String)
    Private ReadOnly fd As Integer

    Public Sub New(ByVal answer As Func(Of String, Byte()))
        UseWork()
        fd = OpenLine("COM9")
        Dim th As New Threading.Thread(Sub() Serve(answer)) With {.IsBackground = True}
        th.Start()
    End Sub

    Private Sub Serve(ByVal answer As Func(Of String, Byte()))
        Try
            Do
                Dim got As String = NextToken(fd)
                SyncLock Received
                    Received.Add(got)
                End SyncLock
                Dim reply() As Byte = answer(got)
                If reply IsNot Nothing Then Send(fd, reply)
            Loop
        Catch ex As IOException
        End Try
    End Sub

    Public Function Count(ByVal what As String) As Integer
        SyncLock Received
            Return Received.Where(Function(r) r = what).Count()
        End SyncLock
    End Function

    ''' <summary>The line stays open, unused, until the tests end.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Path.Combine(Work, "COM9"))
    End Sub
End Class
