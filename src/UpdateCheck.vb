Imports System.Globalization
Imports System.Threading

''' <summary>
''' The update check that dialogUpdates configures. Only the custom source (mode 1 of "uce") has
''' addresses: "uca" answers with the newest build number and "ucb" is where that build is
''' downloaded. The official source (mode 2) has no address here, so it checks nothing. The time of
''' the last check is kept as a FILETIME in "aua", which dialogUpdates removes when checks are
''' turned off, so turning them on again checks at once.
''' </summary>
Module UpdateCheck
    Private _timer As Timer

    ''' <summary>
    ''' Called once by the main window at start: checks now when the interval ("ucy") has passed
    ''' since "aua", else when it passes.
    ''' </summary>
    Friend Sub Start()
        Dim db As lib_database = AppConfig.Database
        If db.GetOrDefault(Of Integer)("uce", 0) <> 1 Then Return
        Dim due As ULong = db.GetOrDefault(Of ULong)("aua", 0UL) + db.GetOrDefault("ucy", 2592000000000UL), now As ULong = API.gT()
        Schedule(If(due > now, due - now, 0UL))
    End Sub

    Private Sub Schedule(ByVal ticks As ULong)
        Dim previous As Timer = Interlocked.Exchange(_timer, New Timer(AddressOf Run, Nothing, CLng(ticks \ 10000UL), Timeout.Infinite))
        If previous IsNot Nothing Then previous.Dispose()
    End Sub

    ''' <summary>
    ''' On the timer's thread. A failed check, or an update that could not be applied, is tried
    ''' again after the retry delay ("ucu"); a done one after the interval.
    ''' </summary>
    Private Sub Run(ByVal state As Object)
        Dim db As lib_database = AppConfig.Database
        ' The options may have been changed in the meantime.
        If db.GetOrDefault(Of Integer)("uce", 0) <> 1 Then Return
        Dim download As String = Nothing
        If Not Check(db, download) OrElse (download IsNot Nothing AndAlso db.GetOrDefault("auu", False) AndAlso Not ShellLauncher.OpenFile(download, Nothing)) Then
            Schedule(db.GetOrDefault("ucu", 216000000000UL))
            Return
        End If
        db.SetValue(Of ULong)("aua", API.gT())
        Schedule(db.GetOrDefault("ucy", 2592000000000UL))
        ' Without "auu" the user is asked on the main window's thread.
        If download Is Nothing OrElse db.GetOrDefault("auu", False) Then Return
        Dim window As AppCore = Startup.ActiveWindow
        If window IsNot Nothing AndAlso window.IsHandleCreated Then window.BeginInvoke(New MethodInvoker(Sub() ShellLauncher.ConfirmAndOpen(download, window)))
    End Sub

    ''' <summary>
    ''' Downloads the version address and compares the number it holds with AppConfig.BuildNumber.
    ''' False when no number could be read. download is the download address when that number is
    ''' newer, else Nothing.
    ''' </summary>
    Friend Function Check(ByVal db As lib_database, ByRef download As String) As Boolean
        Dim address As String = Nothing, text As String = Nothing, version As Double
        download = Nothing
        If Not db.TryGetValue("uca", address) Then Return False
        Try
            If Not WebRequestHelper.TryDownload(address, Nothing, text) Then Return False
        Catch ex As Exception When TypeOf ex Is UriFormatException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is IO.IOException
            ' TryDownload leaves errors of making the request to its caller: a bad address, or an
            ' FTP one, which gives no HttpWebRequest.
            Return False
        End Try
        If Not Double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, version) Then Return False
        If version > AppConfig.BuildNumber Then db.TryGetValue("ucb", download)
        Return True
    End Function
End Module
