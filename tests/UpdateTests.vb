Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

' The update check that the update options configure ("uce" mode, "uca"/"ucb" addresses, "ucy"
' interval, "ucu" retry delay, "aua" last check), against a server on this machine.
Public Class UpdateTests

    ' Serves the version address on a free loopback port: each request gets the next answer (Nothing
    ' gives 404, the last answer repeats), and its time is noted.
    Private NotInheritable Class Server : Implements IDisposable
        Private ReadOnly _listener As New HttpListener()
        Private ReadOnly _answers As String()
        Friend ReadOnly Times As New List(Of Date)
        Friend ReadOnly Requested As New AutoResetEvent(False)
        Friend ReadOnly Address As String

        Friend Sub New(ParamArray answers() As String)
            _answers = answers
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Address = "http://127.0.0.1:" & port & "/version.txt"
            _listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            _listener.Start()
            Dim loop_ As New Thread(AddressOf Serve) With {.IsBackground = True}
            loop_.Start()
        End Sub

        Private Sub Serve()
            Try
                Do
                    Dim context As HttpListenerContext = _listener.GetContext()
                    Dim answer As String
                    SyncLock Times
                        answer = _answers(Math.Min(Times.Count, _answers.Length - 1))
                        Times.Add(Date.UtcNow)
                    End SyncLock
                    If answer Is Nothing Then
                        context.Response.StatusCode = 404
                    Else
                        Dim body As Byte() = Encoding.UTF8.GetBytes(answer)
                        context.Response.OutputStream.Write(body, 0, body.Length)
                    End If
                    context.Response.Close()
                    Requested.Set()
                Loop
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
            End Try
        End Sub

        Friend ReadOnly Property Count As Integer
            Get
                SyncLock Times
                    Return Times.Count
                End SyncLock
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Close()
        End Sub
    End Class

    Private Const Download As String = "http://127.0.0.1:1/setup.exe"

    Private Shared Function OpenStore(ByVal server As Server) As lib_database
        NameHelper.F1()
        If AppConfig.Database Is Nothing Then AppConfig.Database = New lib_database("np", False)
        Dim db As lib_database = AppConfig.Database
        db.SetValue(Of Integer)("uce", 1)
        db.SetValue(Of String)("uca", server.Address)
        db.SetValue(Of String)("ucb", Download)
        db.Remove("aua")
        Return db
    End Function

    ' The check's timer must not outlive the test.
    Private Shared Sub StopChecks()
        AppConfig.Database.SetValue(Of Integer)("uce", 0)
        Dim field As FieldInfo = GetType(AppCore).Assembly.GetType("AldaRix.UpdateCheck").GetField("_timer", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim timer As Timer = DirectCast(field.GetValue(Nothing), Timer)
        If timer IsNot Nothing Then timer.Dispose()
    End Sub

    ' Job: a newer build number at the version address offers the download address.
    <Fact>
    Public Sub NewerVersionOffersTheDownloadAddress()
        Using server As New Server("20991231" & vbLf)
            Dim db As lib_database = OpenStore(server)
            Dim offered As String = Nothing
            Assert.True(UpdateCheck.Check(db, offered))
            Assert.Equal(Download, offered)
        End Using
    End Sub

    ' The same build and an older one are not offered, yet count as a done check.
    <Fact>
    Public Sub EqualOrOlderVersionIsNotOffered()
        Using server As New Server(AppConfig.BuildDate, "20190101")
            Dim db As lib_database = OpenStore(server)
            Dim offered As String = "x"
            Assert.True(UpdateCheck.Check(db, offered))
            Assert.Null(offered)
            offered = "x"
            Assert.True(UpdateCheck.Check(db, offered))
            Assert.Null(offered)
        End Using
    End Sub

    ' Started as the main window starts it: a failed download is tried again after "ucu", and the
    ' done check is kept in "aua" and not repeated before the interval.
    <Fact>
    Public Sub FailedDownloadIsTriedAgainAfterTheRetryDelay()
        Using server As New Server(Nothing, AppConfig.BuildDate)
            Dim db As lib_database = OpenStore(server)
            db.SetValue(Of ULong)("ucu", 3000000UL)
            Try
                Dim started As ULong = API.gT()
                UpdateCheck.Start()
                Assert.True(server.Requested.WaitOne(5000))
                Assert.True(server.Requested.WaitOne(5000))
                Assert.InRange((server.Times(1) - server.Times(0)).TotalMilliseconds, 280, 3000)
                Dim deadline As Date = Date.UtcNow.AddSeconds(5)
                Do While db.GetOrDefault(Of ULong)("aua", 0UL) = 0UL AndAlso Date.UtcNow < deadline
                    Thread.Sleep(20)
                Loop
                Assert.InRange(db.GetOrDefault(Of ULong)("aua", 0UL), started, API.gT())
                Assert.False(server.Requested.WaitOne(700))
                Assert.Equal(2, server.Count)
            Finally
                db.Remove("ucu")
                StopChecks()
            End Try
        End Using
    End Sub

    ' The options dialog with nothing stored yet: the interval chosen with a mode is kept by the first OK.
    <Fact>
    Public Sub FirstSaveKeepsTheChosenInterval()
        Init()
        Dim live As lib_database = AppConfig.Database
        AppConfig.Database = New lib_database(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".dat"), True)
        Try
            Using dialog As New dialogUpdates()
                dialog.Show()
                dialog.DefaultUpdateOption.Checked = True
                dialog.PrivacyAcceptCheck.Checked = True
                dialog.CheckIntervalCombo.SelectedIndex = 0
                dialog.OkButton.PerformClick()
                Assert.Equal(864000000000UL, AppConfig.Database.GetOrDefault(Of ULong)("ucy", 0UL))
            End Using
        Finally
            DirectCast(AppConfig.Database, IDisposable).Dispose()
            AppConfig.Database = live
        End Try
    End Sub

    ' Nothing is downloaded when checks are off (mode 0), for the official source (mode 2, which has
    ' no address), or before the interval has passed since the last check.
    <Fact>
    Public Sub NoCheckWhenOffOfficialOrNotDue()
        Using server As New Server("20991231")
            Dim db As lib_database = OpenStore(server)
            Try
                For Each mode As Integer In {0, 2}
                    db.SetValue(Of Integer)("uce", mode)
                    UpdateCheck.Start()
                    Assert.False(server.Requested.WaitOne(700))
                Next
                db.SetValue(Of Integer)("uce", 1)
                db.SetValue(Of ULong)("aua", API.gT())
                UpdateCheck.Start()
                Assert.False(server.Requested.WaitOne(700))
                Assert.Equal(0, server.Count)
            Finally
                db.Remove("aua")
                StopChecks()
            End Try
        End Using
    End Sub
End Class
