' Classifies media files by a three- or four-character extension, grabs a still frame from video
' through MCI string commands, and runs a background worker that plays a queue of files in turn.
' ClassifyCode maps an extension to a type byte with a branch-free search of CodeKeys;
' FormatResolver scores paths with it and OpenMedia uses the type to pick the MCI device.
' PlaybackController starts its worker in the constructor; Run pops entries, opens each under
' alias npv, and either shows a windowMediaPlayer for sized video or plays audio and waits out its
' length. _state coordinates the worker with Signal and TryAttach, and setting it to 3 cancels the
' queue.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Threading

Module MediaUtil

    ''' <summary>
    ''' Status values as the code sets them: 0 open failed, 1 opened without a known length, 2
    ''' length known, 3 length and picture size known, 4 play issued. The code uses the literals,
    ''' not these names.
    ''' </summary>
    Friend Const ModeNone As Int32 = 0
    Friend Const ModeUnknown As Int32 = 1
    Friend Const ModeOpen As Int32 = 2
    Friend Const ModeOpenDirect As Int32 = 3
    Friend Const ModePaused As Int32 = 4

    ''' <summary>
    ''' _state values, also used as literals: 0 idle, 1 worker waiting on the monitor, 2 player
    ''' window attached, 3 cancel requested.
    ''' </summary>
    Private Const StateIdle As Int32 = 0
    Private Const StateWaiting As Int32 = 1
    Private Const StateWindow As Int32 = 2
    Private Const StateCancel As Int32 = 3

    ''' <summary>
    ''' Type bytes from ClassifyCode; OpenMedia gives wave and MIDI their own devices and tries
    ''' video devices for the rest.
    ''' </summary>
    Private Const TypeNone As Byte = 0
    Private Const TypeWave As Byte = 1  'wave
    Private Const TypeMidi As Byte = 2
    Private Const TypeOther As Byte = 3

    ''' <summary>
    ''' Must stay ascending and hold twelve keys, as ClassifyCode's probes index up to 11; CodeTypes
    ''' runs parallel to it.
    ''' </summary>
    Private CodeKeys() As Int32 = {
        4281929,
        4607062,
        5059649,
        5065558,
        5066582,
        5066803,
        5066804,
        5066823,
        5195591,
        5718358,
        5721409,
        1296647241
    }

    Private CodeTypes() As Byte = {
        TypeOther,
        TypeOther,
        TypeOther,
        TypeOther,
        TypeOther,
        TypeOther,
        TypeOther,
        TypeOther,
        TypeOther,
        TypeWave,
        TypeOther,
        TypeMidi
    }


    ''' <summary>
    ''' Packs the low byte of each character, first character highest, into an Int32 and looks it up
    ''' in CodeKeys without branches. Any other length, or a value not in the table, gives 0.
    ''' </summary>
    Friend Function ClassifyCode(ByVal z As String) As Byte
        Dim u As Int32
        Dim [long] As Int32
        Dim k() As Int32

        [long] = z.Length
        If [long] = 3 OrElse [long] = 4 Then
            u = ((&HFF And AscW(z.Chars(0))) << 16) Or ((&HFF And AscW(z.Chars(1))) << 8) Or (&HFF And AscW(z.Chars(2)))
            If [long] = 4 Then
                u = (u << 8) Or (&HFF And AscW(z.Chars(3)))
            End If

            k = CodeKeys
            ' Each step reads the sign of u minus a key, so 1 + (diff >> 31) is 1 when u is at
            ' least the key, and adds 4, 4, 2 and 1. With u = 5718358: not below k(8) gives 4,
            ' then 8; below k(10) adds 0; not below k(9) adds 1, giving 9.
            [long] = (1 + ((u - k(8)) >> 31)) << 2
            [long] = [long] + ((1 + ((u - k([long] + 4)) >> 31)) << 2)
            [long] = [long] + ((1 + ((u - k([long] + 2)) >> 31)) << 1)
            [long] = [long] + (1 + ((u - k([long] + 1)) >> 31))
            ' The search only narrows to a slot; equality decides the match.
            If u = k([long]) Then
                Return CodeTypes([long])
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Opens F2 as MPEG or AVI video, plays one second starting 1/32 of the way in, and draws the
    ''' current frame into a bitmap of the video's size. Returns Nothing if a step fails or the
    ''' frame is all zero bytes.
    ''' </summary>
    Friend Function CaptureVideoFrame(ByVal F2 As String) As Bitmap
        Dim r As Bitmap = Nothing
        Dim bmp As Bitmap = Nothing

        If 0 = API.mciSendString("open """ & F2 & """ type MPEGVideo alias npvt wait", IntPtr.Zero, 0, IntPtr.Zero) OrElse 0 = API.mciSendString("open """ & F2 & """ type AVIVideo alias npvt wait", IntPtr.Zero, 0, IntPtr.Zero) Then
            Try
                Dim vw As Int32
                Dim vh As Int32
                Dim ln As String = Nothing

                Try
                    ' Audio is muted and time set to milliseconds before anything plays.
                    If 0 <> API.mciSendString("setaudio npvt off", IntPtr.Zero, 0, IntPtr.Zero) OrElse 0 <> API.mciSendString("set npvt time format milliseconds", IntPtr.Zero, 0, IntPtr.Zero) OrElse 0 <> API.mciSendString("window npvt handle " & AppCore.fh.ToString(), IntPtr.Zero, 0, IntPtr.Zero) Then
                        Return Nothing
                    End If

                    Dim hb As IntPtr
                    Dim str As String()

                    hb = API.GlobalAlloc(0, AppConfig.ReplyBufferBytes)
                    Try
                        ' The destination reply must be four space-separated numbers; the third
                        ' and fourth are width and height and must be positive.
                        If API.mciSendString("where npvt destination", hb, 1024, IntPtr.Zero) <> 0 Then Return Nothing
                        ln = Marshal.PtrToStringUni(hb)
                        If ln Is Nothing OrElse ln.Length = 0 Then Return Nothing

                        str = ln.Split(" "c)
                        If str.Length <> 4 OrElse Not Int32.TryParse(str(2), vw) OrElse vw <= 0 OrElse Not Int32.TryParse(str(3), vh) OrElse vh <= 0 OrElse API.mciSendString("status npvt length", hb, 1024, IntPtr.Zero) <> 0 Then
                            Return Nothing
                        End If
                        ' The same buffer now holds the length reply, read only after the checks
                        ' above pass.
                        ln = Marshal.PtrToStringUni(hb)
                    Finally
                        API.GlobalFree(hb)
                    End Try

                    Dim ms As ULong
                    If ln Is Nothing OrElse ln.Length = 0 OrElse Not ULong.TryParse(ln, ms) OrElse ms = 0UL Then
                        Return Nothing
                    End If

                    ' Starts at 1/32 of the length: 64000 ms plays from 2000 to 3000.
                    ms >>= 5
                    API.mciSendString("set npvt seek exactly off", IntPtr.Zero, 0, IntPtr.Zero)
                    API.mciSendString("play npvt from " & ms & " to " & (ms + 1000UL), IntPtr.Zero, 0, IntPtr.Zero)
                    bmp = ImageTransforms.CreateTaggedBitmap(vw, vh)
                    Using gr As Graphics = Graphics.FromImage(bmp)
                        Dim dc As IntPtr = gr.GetHdc()
                        Try
                            ' The wait flag holds the call until the frame is in bmp; the close in
                            ' the Finally runs on every path.
                            API.mciSendString("update npvt hdc " & dc.ToString() & " wait", IntPtr.Zero, 0, IntPtr.Zero)
                        Finally
                            gr.ReleaseHdc(dc)
                        End Try
                    End Using
                Finally
                    API.mciSendString("close npvt", IntPtr.Zero, 0, IntPtr.Zero)
                End Try

                Dim rc As Rectangle
                Dim bd As BitmapData
                Dim j As Int32
                Dim n As Int32
                Dim wide As Boolean
                Dim e() As Long = Nothing
                Dim f() As Int32 = Nothing

                rc = New Rectangle(0, 0, vw, vh)
                bd = bmp.LockBits(rc, ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb)
                Try
                    ' The whole image, stride times height bytes, goes into a word array of the
                    ' platform's width, rounded up, so it can be tested word by word.
                    j = vh * bd.Stride
                    wide = SystemMonitor.IsWin64OrServer
                    If wide Then
                        n = (j + 7) >> 3
                        ReDim e(n - 1)
                        DynamicMemoryCopy.CopyLongsToPointer.Invoke(e, bd.Scan0, j)
                    Else
                        n = (j + 3) >> 2
                        ReDim f(n - 1)
                        DynamicMemoryCopy.CopyIntsToPointer.Invoke(f, bd.Scan0, j)
                    End If
                Finally
                    bmp.UnlockBits(bd)
                    j = 0
                End Try

                ' Any non-zero word means something was drawn; an all-zero buffer falls through to
                ' Nothing.
                If wide Then
                    Do While j < n
                        If e(j) <> 0L Then
                            r = bmp
                            Return r
                        End If
                        j += 1
                    Loop
                Else
                    Do While j < n
                        If f(j) <> 0 Then
                            r = bmp
                            Return r
                        End If
                        j += 1
                    Loop
                End If
            Catch
                If r IsNot Nothing Then
                    r.Dispose()
                End If
                Throw
            Finally
                ' bmp is disposed on every path except the one returning it as r.
                If bmp IsNot Nothing AndAlso r IsNot bmp Then
                    bmp.Dispose()
                End If
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Scores each name with ClassifyCode, so unsupported extensions get 0.
    ''' </summary>
    Friend NotInheritable Class FormatResolver
        Inherits NativeFileEnumerator.BytePathCollector

        Protected Overrides Function Score(ByVal e As String) As Byte
            Return MediaUtil.ClassifyCode(e)
        End Function
    End Class


    ''' <summary>
    ''' Gets outcome callbacks from PlaybackController, made on its worker thread.
    ''' </summary>
    Friend Interface IPlaybackListener
        Inherits IMediaSource
        Sub OnPlaybackStarted()
        Sub OnPlaybackEnded()
        Sub OnPlaybackFailed()
    End Interface

    Friend Interface IMediaSource

        Function GetSource() As Object
        Function GetSourceInfo() As SystemMonitor.ScreenLayout.MonitorRect
    End Interface

    ''' <summary>
    ''' Owns the worker thread and the state it shares with the player window and any thread that
    ''' calls Signal.
    ''' </summary>
    Friend NotInheritable Class PlaybackController
        Implements IDisposable

        Private _player As windowMediaPlayer
        Private _thread As InvokerThread
        Friend Listener As IPlaybackListener
        ''' <summary>
        ''' Changed only through Interlocked or under the monitor on Me; 3 persists until Run's
        ''' Finally resets it to 0.
        ''' </summary>
        Private _state As Int32

        ''' <summary>
        ''' Path-to-type queue sorted by Run; Run and TryGetMedia both pop from it.
        ''' </summary>
        Friend CachedMedia As SortedArrayMap(Of String, Byte)


        Friend Status As Int32

        Friend MediaPath As String
        ''' <summary>
        ''' Set by the first successful play; picks Run's final callback.
        ''' </summary>
        Private _started As Boolean

        Friend Width As Int32
        Friend Height As Int32
        ''' <summary>
        ''' Media length in milliseconds from OpenMedia, used as the worker's wait timeout.
        ''' </summary>
        Friend _duration As Int32

        ''' <summary>
        ''' The worker starts at once and calls GetSource on m.
        ''' </summary>
        Public Sub New(ByVal m As IPlaybackListener)
            Me.Listener = m
            Dim th As New InvokerThread(AddressOf Run)
            Me._thread = th
            th.Start(ThreadPriority.Lowest)
        End Sub
        ''' <summary>
        ''' Cancels first, then takes the thread reference atomically so only one caller stops it;
        ''' stopping is skipped when called on the worker itself.
        ''' </summary>
        Friend Sub Shutdown()
            Signal()
            Dim v As InvokerThread = Interlocked.Exchange(Of InvokerThread)(Me._thread, Nothing)
            If v IsNot Nothing AndAlso Not v.IsWorkerThreadCurrent() Then
                v.StopWorker()
            End If
        End Sub

        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Shutdown()
        End Sub

        ''' <summary>
        ''' Stores m unless cancellation came first. The monitor pairs with Signal: either Signal
        ''' finds m and asks it to release, or this sees state 3 and returns False.
        ''' </summary>
        Friend Function TryAttach(ByVal m As windowMediaPlayer) As Boolean
            Threading.Monitor.Enter(Me)
            Try
                ' Moves 0 to 2; a state of 1 or 2 is left as is and m is still stored.
                If Threading.Interlocked.CompareExchange(_state, 2, 0) = 3 Then GoTo ca

                Me._player = m

            Finally
                Threading.Monitor.Exit(Me)
            End Try
            Return True
ca:         Return False
        End Function


        ''' <summary>
        ''' Plays npv from the start with notices to window h and returns its device ID, or 0 when
        ''' none is open or play fails. OnPlaybackStarted fires only on the first success.
        ''' </summary>
        Friend Function PlayNotify(ByVal h As IntPtr) As Int32
            Status = 4
            Dim A As Int32 = API.mciGetDeviceID("npv")
            If A <> 0 Then
                If 0 = API.mciSendString("play npv from 0 notify", IntPtr.Zero, 0, h) Then
                    If _started = False Then
                        _started = True
                        Listener.OnPlaybackStarted()
                    End If
                    Return A
                End If
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Plays without notices, with the same first-start callback rule.
        ''' </summary>
        Private Function PlayFromStart() As Boolean
            Status = 4
            If 0 = API.mciSendString("play npv from 0", IntPtr.Zero, 0, IntPtr.Zero) Then
                If _started = False Then
                    _started = True
                    Listener.OnPlaybackStarted()
                End If
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Opens AQ as npv with the device AZ selects and records the result in Status.
        ''' </summary>
        Friend Sub OpenMedia(ByVal AQ As String, ByVal AZ As Byte)
            MediaPath = AQ

            If AZ = TypeWave Then
                If 0 <> API.mciSendString("open """ & AQ & """ type WaveAudio alias npv wait", IntPtr.Zero, 0, IntPtr.Zero) Then GoTo q

            ElseIf AZ = TypeMidi Then
                If 0 <> API.mciSendString("open """ & AQ & """ type Sequencer alias npv wait", IntPtr.Zero, 0, IntPtr.Zero) Then GoTo q

            Else
                ' Other types try MPEG video first and AVI video only if that fails.
                If 0 <> API.mciSendString("open """ & AQ & """ type MPEGVideo alias npv wait", IntPtr.Zero, 0, IntPtr.Zero) Then
                    If 0 <> API.mciSendString("open """ & AQ & """ type AVIVideo alias npv wait", IntPtr.Zero, 0, IntPtr.Zero) Then GoTo q
                End If
            End If


            Dim z As Int32
            Dim hb As IntPtr
            Dim str As String()

            hb = API.GlobalAlloc(0, AppConfig.ReplyBufferBytes)
            Try
                ' If length is missing or non-positive, Status ends at 1 with the device still
                ' open, so Run closes it.
                If API.mciSendString("set npv time format milliseconds", IntPtr.Zero, 0, IntPtr.Zero) = 0 AndAlso API.mciSendString("status npv length", hb, 1024, IntPtr.Zero) = 0 AndAlso Int32.TryParse(Marshal.PtrToStringUni(hb), z) AndAlso z > 0 Then
                    _duration = z

                    If API.mciSendString("where npv destination", hb, 1024, IntPtr.Zero) = 0 Then
                        str = Marshal.PtrToStringUni(hb).Split(" "c)

                        If str.Length = 4 AndAlso Int32.TryParse(str(2), z) AndAlso z > 0 Then
                            Width = z

                            If Int32.TryParse(str(3), z) AndAlso z > 0 Then
                                Height = z
                                ' Both width and height must parse as positive for 3; a length
                                ' alone leaves 2.
                                Status = 3
                                Return
                            End If
                        End If
                    End If

                    Status = 2
                    Return
                End If
            Finally
                API.GlobalFree(hb)
            End Try
            Status = 1
            Return

' Nothing was opened, so Run skips the close.
q:          Status = 0
        End Sub

        ''' <summary>
        ''' A String source goes through FormatResolver, and its sorted queue is popped one entry at
        ''' a time. Any other source is one entry played once. If CollectScores gives Nothing or
        ''' SortByKey returns False, no listener callback is made.
        ''' </summary>
        Private Sub Run()
            Dim A As SortedArrayMap(Of String, Byte) = Nothing
            Dim U As Object
            Dim z As String = Nothing
            Dim a2 As Byte
            Dim l As IPlaybackListener

            Try
                l = Listener
                ' GetSource is called on the worker thread.
                U = l.GetSource()
                If U IsNot Nothing Then

                    If TypeOf U Is String Then
                        z = CStr(U)

                        Dim ia As FormatResolver
                        ia = New FormatResolver
                        A = ia.CollectScores(z)

                        If A Is Nothing Then Return

                        ' SortByKey is True when it sorted.
                        If Not A.SortByKey(New GraphicsResources.ReverseNativeStringComparer) Then Return

                        ' Publishing the queue lets TryGetMedia pop from the same queue as Run.
                        CachedMedia = A
                        GoTo pd
                    Else
                        ' A non-String source must be a CountedSlot of two strings, or CType
                        ' throws out of Run before any callback.
                        z = CType(U, API.CountedSlot(Of String, String)).a
                        ' The extension is classified, not the whole path.
                        a2 = ClassifyCode(NameHelper.C1K(z, ""))
                        GoTo pr
                    End If

' A single-path source has no queue and ends here after its one item.
ps:                 If A Is Nothing Then GoTo q
' Ends when the queue is empty.
pd:                 If Not A.PopValue(z, a2) Then GoTo q

pr:                 Try
                        OpenMedia(z, a2)


                        ' Sized video opens a modal player window, Status 2 plays here without
                        ' one, and other values skip the item.
                        Select Case Status
                            Case 3
                                Dim A3 As New windowMediaPlayer(Me)
                                Try
                                    A3.ShowDialog(Nothing)
                                Finally
                                    A3.Dispose()
                                    Me._player = Nothing
                                End Try

                                ' Back from the window, state goes from 2 to 0 unless a cancel
                                ' came, which ends the run.
                                If Interlocked.CompareExchange(_state, 0, 2) = 3 Then GoTo q
                                ' Goes on to unwindowed play only if Status is 2 after the window
                                ' closes.
                                If Status <> 2 Then GoTo cdx
                            Case 2

                            Case Else
                                GoTo cdx

                        End Select

                        If Not PlayFromStart() Then GoTo cdx
                        Threading.Monitor.Enter(Me)
                        Try
                            Dim st As Int32
                            ' Set to waiting inside the monitor, so a Signal that sees 1 can pulse
                            ' only once this thread is in Wait.
                            st = Interlocked.CompareExchange(_state, 1, 0)

                            If st = 3 Then GoTo q
                            ' Wait returns True when pulsed by Signal; timing out after the media
                            ' length means the item finished.
                            If Monitor.Wait(Me, _duration) Then GoTo q

                            ' A cancel landing between timeout and this exchange is still caught.
                            If Interlocked.Exchange(_state, 0) = 3 Then GoTo q

                        Finally
                            Monitor.Exit(Me)
                        End Try

cdx:
                    Finally
                        ' Status 0 means nothing was opened; every other value has npv open.
                        If Status > 0 Then
                            API.mciSendString("close npv", IntPtr.Zero, 0, IntPtr.Zero)
                        End If
                    End Try

                    ' Loops to the next queue entry.
                    GoTo ps
                End If


' OnPlaybackEnded if anything ever started playing, else OnPlaybackFailed.
q:              If _started Then
                    l.OnPlaybackEnded()
                Else
                    l.OnPlaybackFailed()
                End If
            Finally
                ' State returns to 0 on every exit, including after a cancel.
                _thread = Nothing
                _state = 0
            End Try

        End Sub


        ''' <summary>
        ''' Pops the next queued path and type; False when there is no queue or it is empty.
        ''' </summary>
        Friend Function TryGetMedia(<Out()> ByRef z As String, <Out()> ByRef b As Byte) As Boolean
            Dim A As SortedArrayMap(Of String, Byte)
            A = CachedMedia
            If A Is Nothing OrElse Not A.PopValue(z, b) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Sets state 3 from any thread, then acts on the old state: a waiting worker is pulsed and
        ''' an attached window is asked to release. From state 0 the worker sees 3 at its next
        ''' exchange.
        ''' </summary>
        Friend Sub Signal()
            Dim u As Int32
            u = Interlocked.Exchange(_state, 3)
            If u = 1 Then
                Threading.Monitor.Enter(Me)
                Try
                    ' The lock is obtained only once the worker is in Wait, so the pulse is not
                    ' missed.
                    If _state <> 0 Then
                        Monitor.Pulse(Me)
                    End If
                Finally
                    Threading.Monitor.Exit(Me)
                End Try

            ElseIf u = 2 Then
                Threading.Monitor.Enter(Me)
                Try
                    ' Read under the monitor so it pairs with TryAttach storing the player.
                    Dim m As windowMediaPlayer = Me._player
                    If m IsNot Nothing Then
                        m.RequestRelease()
                    End If

                Finally
                    Threading.Monitor.Exit(Me)
                End Try

            End If

        End Sub
    End Class

End Module
