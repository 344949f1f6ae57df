Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

' Media playback. A folder tile (or an audio or video tile) hands its path to
' MediaUtil.PlaybackController, which plays through MCI; a video opens windowMediaPlayer.
Public Class MediaTests

    ''' <summary>What a tile gives the controller: its source, its monitor, and the callbacks.</summary>
    Private NotInheritable Class Tile
        Implements MediaUtil.IPlaybackListener
        Friend Source As Object
        Friend Started, Ended, Failed As Integer
        Friend ReadOnly Done As New ManualResetEvent(False)
        Public Function GetSource() As Object Implements MediaUtil.IMediaSource.GetSource
            Return Source
        End Function
        Public Function GetSourceInfo() As SystemMonitor.ScreenLayout.MonitorRect Implements MediaUtil.IMediaSource.GetSourceInfo
            Return New SystemMonitor.ScreenLayout.MonitorRect(0, 0, 1280, 1024, 0, 0, 1280, 1024, 1280, 1024, "PRM")
        End Function
        Public Sub OnPlaybackStarted() Implements MediaUtil.IPlaybackListener.OnPlaybackStarted
            Interlocked.Increment(Started)
        End Sub
        Public Sub OnPlaybackEnded() Implements MediaUtil.IPlaybackListener.OnPlaybackEnded
            Interlocked.Increment(Ended) : Done.Set()
        End Sub
        Public Sub OnPlaybackFailed() Implements MediaUtil.IPlaybackListener.OnPlaybackFailed
            Interlocked.Increment(Failed) : Done.Set()
        End Sub
    End Class

    Private Shared Function NewFolder() As String
        Init()
        Dim d As String = Path.Combine(Path.GetTempPath(), "media" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>A silent 8 kHz mono 8-bit WAV of the given length.</summary>
    Private Shared Sub MakeWave(ByVal file As String, ByVal ms As Integer)
        Dim n As Integer = 8 * ms
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + n) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(1S) : w.Write(1S) : w.Write(8000) : w.Write(8000) : w.Write(1S) : w.Write(8S)
            w.Write("data".ToCharArray()) : w.Write(n) : w.Write(New Byte(n - 1) {})
        End Using
    End Sub

    ''' <summary>An AVI holding only its main header: frames of 40 ms at the given size.</summary>
    Private Shared Sub MakeVideo(ByVal file As String, ByVal frames As Integer, ByVal width As Integer, ByVal height As Integer)
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write("RIFF".ToCharArray()) : w.Write(4 + 8 + 4 + 8 + 56) : w.Write("AVI LIST".ToCharArray())
            w.Write(4 + 8 + 56) : w.Write("hdrlavih".ToCharArray()) : w.Write(56)
            For Each v As Integer In {40000, 0, 0, 0, frames, 0, 1, 0, width, height, 0, 0, 0, 0}
                w.Write(v)
            Next
        End Using
    End Sub

    Private Shared Function Mci(ByVal command As String) As String
        Dim b As IntPtr = Marshal.AllocHGlobal(256)
        Try
            If API.mciSendString(command, b, 128, IntPtr.Zero) <> 0 Then Return Nothing
            Return Marshal.PtrToStringUni(b)
        Finally
            Marshal.FreeHGlobal(b)
        End Try
    End Function

    ' The job: a folder tile of WAVs (fini_directory in its place window, as LoadFolder makes it) plays
    ' its files one after another, in name order, each to its end, and refuses a second open meanwhile.
    <Fact>
    Public Sub FolderOfWavesPlaysOneAfterAnother()
        Dim folder As String = NewFolder()
        MakeWave(folder & "b 10.wav", 400)
        MakeWave(folder & "a.wav", 400)
        MakeWave(folder & "b 2.wav", 400)
        File.WriteAllText(folder & "notes.txt", "not media")
        Dim place As String = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Dim tile As New fini_directory()
        tile.SetPath(folder.TrimEnd(Path.DirectorySeparatorChar), True)
        tile.CT = New PlaceSorter(New PlaceRecord(HashUtil.CompactHash(place), place))
        Assert.True(tile.CanOpen())
        Dim field As FieldInfo = GetType(fini_directory).GetField("_player", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim played As New List(Of String)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        tile.OpenViewer()
        Do
            Dim player As MediaUtil.PlaybackController = CType(field.GetValue(tile), MediaUtil.PlaybackController)
            If player Is Nothing Then Exit Do
            Dim p As String = player.MediaPath
            If p IsNot Nothing AndAlso (played.Count = 0 OrElse played(played.Count - 1) <> p) Then played.Add(p)
            Assert.True(clock.ElapsedMilliseconds < 8000, "playback did not end")
            ' The second of three files is mid-folder: the tile is playing there, whatever the timing.
            If played.Count = 2 Then Assert.False(tile.CanOpen())
            Thread.Sleep(10)
        Loop
        Assert.Equal({"a.wav", "b 2.wav", "b 10.wav"}, played.Select(Function(p) Path.GetFileName(p)).ToArray())
        Assert.True(clock.ElapsedMilliseconds >= 1150, "each file plays to its end")
        Assert.True(tile.CanOpen())
        tile.Dispose()
    End Sub

    ' The job: a video tile (fini_media) opens the player window; its keys and its bar move the position (a two-hour
    ' video, so that position times width passes Int32), Space pauses, Esc closes.
    <Fact>
    Public Sub VideoOpensThePlayerWhoseKeysAndBarMoveThePosition()
        Dim folder As String = NewFolder()
        MakeVideo(folder & "film.avi", 180000, 640, 360)
        Dim tile As New fini_media()
        tile.SetPath(folder & "film.avi", False)
        tile.CT = New PlaceSorter(New PlaceRecord(HashUtil.CompactHash(folder), folder))
        Dim controller As FieldInfo = GetType(fini_audio).GetField("_controller", BindingFlags.Instance Or BindingFlags.NonPublic)
        tile.OpenViewer()
        Dim window As Form = Nothing
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While window Is Nothing
            Assert.True(clock.ElapsedMilliseconds < 8000, "no player window")
            Thread.Sleep(50)
            window = Application.OpenForms.OfType(Of windowMediaPlayer)().FirstOrDefault()
        Loop
        Do Until Mci("status npv mode") = "playing" AndAlso window.IsHandleCreated AndAlso window.Visible
            Assert.True(clock.ElapsedMilliseconds < 8000, "not playing")
            Thread.Sleep(50)
        Loop
        Dim t As Type = GetType(windowMediaPlayer)
        Dim press = Sub(k As Keys)
                        window.Invoke(Sub() t.GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {New KeyEventArgs(k)}))
                        ' Esc closes the player on its key down; there is no window left for its key up.
                        If k <> Keys.Escape Then window.Invoke(Sub() t.GetMethod("OnKeyUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {New KeyEventArgs(k)}))
                    End Sub
        Dim position = Function() CLng(Mci("status npv position"))

        press(Keys.Right)
        Thread.Sleep(1300)
        Assert.InRange(position(), 10000L, 13000L)

        ' A click on the bar's middle seeks to half the length.
        Dim cs As Drawing.Size = window.ClientSize
        Dim m As Message = Message.Create(window.Handle, 513, IntPtr.Zero, New IntPtr(((cs.Height - 1) << 16) Or (cs.Width \ 2)))
        window.Invoke(Sub() t.GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, {m}))
        Thread.Sleep(1300)
        Assert.InRange(position(), 3590000L, 3603000L)

        press(Keys.Space)
        Assert.Equal("paused", Mci("status npv mode"))
        Dim at As Long = position()
        Thread.Sleep(300)
        Assert.Equal(at, position())

        Assert.False(tile.CanOpen())
        press(Keys.Escape)
        clock.Restart()
        Do While controller.GetValue(tile) IsNot Nothing
            Assert.True(clock.ElapsedMilliseconds < 5000, "Esc did not close the player")
            Thread.Sleep(20)
        Loop
        Assert.Null(Mci("status npv mode"))
        Assert.True(tile.CanOpen())
        tile.Dispose()
    End Sub

    ' The rule the folder rests on: a file's kind comes from its upper-case extension through the
    ' sorted key table (first and last keys, a miss between keys, other lengths and lower case).
    <Fact>
    Public Sub ExtensionsAreClassifiedByTheKeyTable()
        Assert.Equal(1, CInt(MediaUtil.ClassifyCode("WAV")))
        Assert.Equal(2, CInt(MediaUtil.ClassifyCode("MIDI")))
        Assert.Equal(3, CInt(MediaUtil.ClassifyCode("AVI")))
        Assert.Equal(3, CInt(MediaUtil.ClassifyCode("WMA")))
        Assert.Equal(3, CInt(MediaUtil.ClassifyCode("MP4")))
        Assert.Equal(0, CInt(MediaUtil.ClassifyCode("MP5")))
        Assert.Equal(0, CInt(MediaUtil.ClassifyCode("TXT")))
        Assert.Equal(0, CInt(MediaUtil.ClassifyCode("wav")))
        Assert.Equal(0, CInt(MediaUtil.ClassifyCode("WAVE")))
        Assert.Equal(0, CInt(MediaUtil.ClassifyCode("")))
    End Sub

    ' Error path: a file that will not open ends as failed, with no start.
    <Fact>
    Public Sub FileThatWillNotOpenEndsAsFailed()
        Dim folder As String = NewFolder()
        File.WriteAllText(folder & "broken.wav", "not a wave")
        Dim tile As New Tile With {.Source = New API.CountedSlot(Of String, String)(folder & "broken.wav", "broken")}
        Dim player As New MediaUtil.PlaybackController(tile)
        Assert.True(tile.Done.WaitOne(5000))
        Assert.Equal(1, tile.Failed)
        Assert.Equal(0, tile.Started)
    End Sub

    ' Opening the tile again while it plays (Signal) stops the folder at once: later files are not played.
    <Fact>
    Public Sub SignalStopsAPlayingFolder()
        Dim folder As String = NewFolder()
        MakeWave(folder & "a.wav", 3000)
        MakeWave(folder & "b.wav", 3000)
        Dim tile As New Tile With {.Source = folder}
        Dim player As New MediaUtil.PlaybackController(tile)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do Until Mci("status npv mode") = "playing"
            Assert.True(clock.ElapsedMilliseconds < 5000, "not playing")
            Thread.Sleep(20)
        Loop
        player.Signal()
        Assert.True(tile.Done.WaitOne(1000))
        Assert.Equal(1, tile.Ended)
        Assert.EndsWith("a.wav", player.MediaPath)
        Assert.Null(Mci("status npv mode"))
    End Sub
End Class
