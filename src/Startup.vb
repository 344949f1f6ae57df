' Starts the application only when no earlier start is still running, builds its icons, runs the
' main window, and turns fatal faults into an error report that the user may save or copy. Main
' claims a five-byte named file mapping shared by every start and then calls Run, which
' initializes in a fixed order and shows the main window modally. Faults from any thread reach
' HandleFatalException, where the shared CrashState lets only the first caller run ReportFatal,
' while later faults are queued in _exceptions and their threads parked. ReportFatal and Ezee both
' go through ReleaseAll, build text with BuildReport, show outcomes through the message helpers
' and end the process with Environment.Exit. LockedHoverTimer is swapped into Mono's X11 driver
' when that driver exists.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Threading

Module Startup
    ''' <summary>
    ''' Results of SaveReport, CopyReport and CopyToClipboard, which ShowReportResult and the crash
    ''' and closing messages switch on.
    ''' </summary>
    Private Const ReportCancelled As Integer = 0
    Private Const ReportGenerateFailed As Integer = 1
    Private Const ReportCopyFailed As Integer = 2
    Private Const ReportSaved As Integer = 3
    Private Const ReportCopied As Integer = 4
    ''' <summary>
    ''' Values of CrashState. HandleFatalException raises any value below StatusSaved to
    ''' StatusSaved, and only the caller that found StatusNone goes on to report. StatusFatal closes
    ''' the list of exceptions, so later faults are no longer added. Ezee stores its own argument
    ''' here when it finds StatusNone.
    ''' </summary>
    Friend Const StatusNone As Integer = 0
    Friend Const StatusGenerateFailed As Integer = 1
    Friend Const StatusClipboardFailed As Integer = 2
    Friend Const StatusSaved As Integer = 3
    Friend Const StatusFatal As Integer = 5
    ''' <summary>
    ''' The main window while it runs; ReleaseAll reads it to decide whether the AppCore release
    ''' calls are made.
    ''' </summary>
    Friend ActiveWindow As AppCore
    ''' <summary>
    ''' Managed id of the thread that entered Run; HandleFatalException compares against it to park
    ''' that thread with Sleep instead of aborting it.
    ''' </summary>
    Friend UiThreadId As Integer
    ''' <summary>
    ''' Written from any thread that faults: the compare-exchange in HandleFatalException and in
    ''' Ezee decides which caller reports, and ReportFatal stores StatusFatal directly once it stops
    ''' taking exceptions.
    ''' </summary>
    Friend CrashState As Integer
    ''' <summary>
    ''' Tray icon handle made by CreateIcons at the small icon size; ReleaseAll destroys it with
    ''' DestroyIcon.
    ''' </summary>
    Friend IconTray As IntPtr
    ''' <summary>
    ''' Handle of the named "npmem" mapping, held by Main for the whole run and released only
    ''' through CloseInstanceMapping.
    ''' </summary>
    Private _instanceMapping As IntPtr
    ''' <summary>
    ''' Exceptions gathered for one report; every access locks the list itself. HandleFatalException
    ''' adds to it while CrashState is below StatusFatal, and ReportFatal or Ezee hands it to
    ''' BuildReport.
    ''' </summary>
    Private _exceptions As New FastList(Of Exception)(2)
    ''' <summary>
    ''' Holds the large and small icon handles from CreateIcons; ReleaseAll disposes it.
    ''' </summary>
    Friend Icon As New IconHandle
    ''' <summary>
    ''' Delegate for Application.ThreadException, forwarding through OnThreadException to
    ''' HandleFatalException.
    ''' </summary>
    Friend ThreadExceptionHandler As New ThreadExceptionEventHandler(AddressOf OnThreadException)

    ''' <summary>
    ''' Swaps the field with zero before closing, so whichever of Main, ReportFatal or Ezee gets
    ''' here first closes the handle, and every later call finds zero and does nothing.
    ''' </summary>
    Private Sub CloseInstanceMapping()
        Dim h As IntPtr = Interlocked.Exchange(_instanceMapping, IntPtr.Zero)
        If IntPtr.Zero <> h Then API.CloseHandle(h)
    End Sub

    ''' <summary>
    ''' Runs the target held in NameHelper.CXO through ShellLauncher and blocks until it exits; the
    ''' same value is written into every error report.
    ''' </summary>
    Friend Sub OpenSupportLink()
        ShellLauncher.RunAndWaitForExit(NameHelper.CXO)
    End Sub

    ''' <summary>
    ''' Builds the plain-text report as lines ending in vbLf, in four sections, each in its own Try:
    ''' a failure in one section appends its marker F0, F1, F2 or F3 and the next section still
    ''' runs. An empty buffer throws ArgumentNullException instead of returning, and SaveReport and
    ''' CopyReport turn that into ReportGenerateFailed.
    ''' </summary>
    Private Function BuildReport(ByVal ex As FastList(Of Exception)) As String
        Dim k As New CharBuffer(32),
            v As API.VersionInfo,
            e As UInteger,
            f As UInteger,
            b As API.DisplayDevice,
            d As API.DisplayDevice,
            dn As API.DeviceMode,
            dv As Version,
            ni As Integer,
            ie As Integer,
            ie4 As Exception,
            ae7 As Exception()

        Try

            ' Section one: the runtime version as major.minor, the three parts from
            ' API.GetVersion, an " (x64)" suffix when SystemMonitor.IsWin64OrServer holds, and
            ' IntPtr.Size, which is 4 in a 32-bit process and 8 in a 64-bit one.
            With k
                .Append("")
                dv = Environment.Version
                .Append(dv.Major.ToString)
                .Append("."c)
                .Append(dv.Minor.ToString)
                .Append(vbLf)
                dv = Nothing
                v = API.GetVersion
                .Append(v.a.ToString)
                .Append("."c)
                .Append(v.b.ToString)
                .Append("."c)
                .Append(v.u.ToString)
                If SystemMonitor.IsWin64OrServer Then .Append(" (x64)")
                .Append(vbLf)
                .Append(IntPtr.Size.ToString)
                .Append(vbLf)
            End With

        Catch
            k.Append("F0" + vbLf)
        End Try

        Try
            ' Section two lists display devices. The structures are zeroed, and their l and s
            ' fields receive the marshaled size of their structure type before any call; d takes
            ' b's value because both are API.DisplayDevice.
            b = Nothing
            d = Nothing
            dn = Nothing
            dn.s = CShort(Marshal.SizeOf(GetType(API.DeviceMode)))
            b.l = Marshal.SizeOf(GetType(API.DisplayDevice))
            d.l = b.l
            ' Entries are walked by index f, which starts at zero as a fresh UInteger. Index 0 was
            ' fetched by this If, so f is raised before each further call, and the loop ends at
            ' the first index the call refuses. An entry is skipped when bit 8 of its F is set or
            ' when its first child lookup fails.
            If API.EnumDisplayDevices(IntPtr.Zero, 0, b, 0) Then
                Do
                    If (b.F And 8UI) <> 8UI AndAlso API.EnumDisplayDevices(b.n, 0, d, 1) Then
                        ' Same pattern for the children of entry b: child 0 came from the If
                        ' above, e counts on from 1, and each child adds three lines holding its
                        ' n, i and F.
                        e = 0
                        Do
                            With k
                                .Append(d.n)
                                .Append(vbLf)
                                .Append(d.i)
                                .Append(vbLf)
                                .Append(d.F.ToString)
                                .Append(vbLf)
                            End With
                            e += 1UI
                        Loop While API.EnumDisplayDevices(b.n, e, d, 1)
                        ' After the children, mode -1 of entry b is asked for; when the call
                        ' succeeds, five fields of dn are written on one line as x:y:w:h:db.
                        If API.EnumDisplaySettings(b.n, -1, dn) Then
                            With k
                                .Append(dn.x.ToString)
                                .Append(":"c)
                                .Append(dn.y.ToString)
                                .Append(":"c)
                                .Append(dn.w.ToString)
                                .Append(":"c)
                                .Append(dn.h.ToString)
                                .Append(":"c)
                                .Append(dn.db.ToString)
                                .Append(vbLf)
                            End With
                        End If
                    End If
                    f += 1UI
                Loop While API.EnumDisplayDevices(IntPtr.Zero, f, b, 0)
            End If

        Catch
            k.Append("F1" + vbLf)
        End Try

        Try
            With k
                ' Section three: both DPI scales as percentages, so a scale of 1.25 prints as
                ' 125%, followed by NameHelper.CXO and the values of AppCore.zcc and AppCore.zcr.
                .Append((SystemMonitor.DpiScale * 100.0!).ToString + "%"c + vbLf)
                .Append((SystemMonitor.GraphicsDpiScale * 100.0!).ToString + "%"c + vbLf)
                .Append(NameHelper.CXO)
                .Append(vbLf)
                .Append(AppCore.zcc.ToString)
                .Append(vbLf)
                .Append(AppCore.zcr.ToString)
                .Append(vbLf)
            End With

        Catch
            k.Append("F2" + vbLf)
        End Try

        Try
            ' Section four reads Count and the backing _items array directly, so only the first
            ' Count slots are visited even when the array is longer.
            With ex
                ni = .Count
                ae7 = ._items
            End With

            For ie = 0 To ni - 1
                ie4 = ae7(ie)
                ' Each exception is followed down its InnerException chain, so one list entry can
                ' produce several blocks. Fields are tagged 0: to 10:, the tag 10 being built from
                ' two Appends. Tags 4 to 7 come from TargetSite and its ReflectedType, and 8 to 10
                ' from its DeclaringType. A Nothing StackTrace, Source or TargetSite throws here
                ' and ends the whole section with F3 after whatever was already written.
                Do Until ie4 Is Nothing
                    k.Append("0"c + ":"c)
                    k.Append(ie4.Message)
                    k.Append(vbLf)
                    k.Append("1"c + ":"c)
                    k.Append(ie4.GetType.ToString)
                    k.Append(vbLf)
                    k.Append("2"c + ":"c)
                    k.Append(ie4.StackTrace.ToString)
                    k.Append(vbLf)
                    k.Append("3"c + ":"c)
                    k.Append(ie4.Source.ToString)
                    With ie4.TargetSite
                        k.Append(vbLf)
                        k.Append("4"c + ":"c)
                        k.Append(.Name)
                        With .ReflectedType
                            k.Append(vbLf)
                            k.Append("5"c + ":"c)
                            k.Append(.Name)
                            k.Append(vbLf)
                            k.Append("6"c + ":"c)
                            k.Append(.Namespace)
                            k.Append(vbLf)
                            k.Append("7"c + ":"c)
                            k.Append(.Module.FullyQualifiedName)
                        End With
                        With .DeclaringType
                            k.Append(vbLf)
                            k.Append("8"c + ":"c)
                            k.Append(.Name)
                            k.Append(vbLf)
                            k.Append("9"c + ":"c)
                            k.Append(.Namespace)
                            k.Append(vbLf)
                            k.Append("1"c)
                            k.Append("0"c + ":"c)
                            k.Append(.Module.FullyQualifiedName)
                            k.Append(vbLf)
                        End With
                    End With
                    ie4 = ie4.InnerException
                Loop
            Next

        Catch
            k.Append("F3" + vbLf)
        End Try

        If 0 < k.Length Then Return k.ToString
        Throw New ArgumentNullException()
    End Function

    ''' <summary>
    ''' Puts the text on the clipboard with copy set to True, so it stays there after the process
    ''' ends, retrying 10 times 100 ms apart. Any exception yields ReportCopyFailed, otherwise
    ''' ReportCopied.
    ''' </summary>
    Private Function CopyToClipboard(ByVal q As String) As Integer

        Try
            Dim c As DataObject

            c = New DataObject()
            c.SetText(q, TextDataFormat.UnicodeText)
            Clipboard.SetDataObject(q, True, 10, 100)

        Catch
            Return ReportCopyFailed
        End Try

        Return ReportCopied
    End Function

    ''' <summary>
    ''' Builds the report before any dialog, so a build failure returns ReportGenerateFailed with
    ''' nothing shown. The dialog is disposed in its own Finally, including on the cancel Return.
    ''' Any later failure, in the dialog or in FileHelper.KW, offers to copy the same text to the
    ''' clipboard instead: Yes returns CopyToClipboard's result, any other answer ReportCancelled.
    ''' </summary>
    Private Function SaveReport(ByVal ex As FastList(Of Exception)) As Integer
        Dim r As String, s As SaveFileDialog, b As String

        Try
            r = BuildReport(ex)

        Catch
            Return ReportGenerateFailed
        End Try

        Try
            s = New SaveFileDialog()

            With s
                Try
                    .AutoUpgradeEnabled = True
                    .AddExtension = True
                    .CreatePrompt = False
                    .OverwritePrompt = True
                    .Filter = Localizer.Translate("Error report") + "|*.txt"
                    ' The suggested file name fills ~n with the product name and ~t with the value
                    ' of API.gT, then adds .txt; the translated templates must keep ~n and ~t
                    ' literally, since Replace runs after Translate.
                    .FileName = Localizer.Translate("~n error report (~t)").Replace("~n", "AldaRix").Replace("~t", API.gT().ToString) + ".txt"
                    .Title = Localizer.Translate("Save ~n Error Report").Replace("~n", "AldaRix")
                    If .ShowDialog = DialogResult.OK Then
                        b = .FileName
                    Else
                        Return ReportCancelled
                    End If
                Finally
                    .Dispose()
                End Try
            End With

            FileHelper.KW(b, r)

            Return ReportSaved

        Catch

            If MsgBox(Localizer.Translate("Saving ~n error report has failed.").Replace("~n", "AldaRix") + vbCrLf + vbCrLf + Localizer.Translate("Try copying error report to the clipboard?"), Localizer.LayoutStyle Or vbYesNo Or vbCritical Or vbQuestion, Localizer.Translate("Saving ~n Error Report Failure").Replace("~n", "AldaRix")) <> vbYes Then Return ReportCancelled

            Return CopyToClipboard(r)

        End Try
    End Function

    ''' <summary>
    ''' Builds and copies in one step; only a build failure maps to ReportGenerateFailed here,
    ''' because CopyToClipboard catches its own failures.
    ''' </summary>
    Private Function CopyReport(ByVal ex As FastList(Of Exception)) As Integer

        Try
            Return CopyToClipboard(BuildReport(ex))

        Catch
            Return ReportGenerateFailed
        End Try
    End Function

    ''' <summary>
    ''' Routes every fatal exception. The loop compare-exchanges CrashState toward StatusSaved,
    ''' starting from n = 0 and retrying with the last value seen, until the swap succeeds or the
    ''' value is already StatusSaved or higher. With CrashState at 1, the first try returns 1 and
    ''' the second swaps 1 for 3. Only a caller that found StatusNone runs ReportFatal. The others
    ''' add z unless the list is closed, and with f True they park their thread.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Sub HandleFatalException(ByVal z As Exception, Optional ByVal f As Boolean = True)
        Dim n As Integer = 0, b As Integer

        Do
            b = Interlocked.CompareExchange(CrashState, StatusSaved, n)
            If b >= StatusSaved OrElse n = b Then Exit Do
            n = b
        Loop

        Select Case b
            Case StatusNone
                ReportFatal(z)

            Case Else
                If StatusFatal <> b Then
                    Try
                        With _exceptions
                            SyncLock _exceptions
                                ' CrashState is checked again under the lock, which is the one the
                                ' reporter takes before adding its own exceptions and building the
                                ' text. z gets into the report only if ReportFatal has not yet
                                ' stored StatusFatal.
                                If StatusFatal <> CrashState Then .Add(z)
                            End SyncLock
                        End With
                    Catch
                    End Try
                End If

                If f Then
                    If UiThreadId = Thread.CurrentThread.ManagedThreadId Then
                        ' The UI thread is never aborted: it sleeps forever, so it stops pumping
                        ' messages without unwinding, and the process ends when the reporting path
                        ' calls Environment.Exit.
                        Thread.Sleep(Timeout.Infinite)
                    Else
                        Thread.CurrentThread.Abort()
                    End If
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Handler for AppDomain.UnhandledException, added first in Main; like OnThreadException it
    ''' leaves f True, so a faulting thread that does not report is parked.
    ''' </summary>
    Private Sub OnUnhandledException(ByVal s As Object, ByVal e As UnhandledExceptionEventArgs)
        HandleFatalException(CType(e.ExceptionObject, Exception))
    End Sub

    Private Sub OnThreadException(ByVal s As Object, ByVal e As ThreadExceptionEventArgs)
        HandleFatalException(e.Exception)
    End Sub

    ''' <summary>
    ''' Rounds halves upward, where CInt rounds halves to even. For 4.5 the remainder 0.5 is not
    ''' below 0.5, so the result is CInt(4.0) + 1 = 5, while CInt(4.5) gives 4. For 2.25 the
    ''' remainder 0.25 takes the first branch, and CInt gives 2.
    ''' </summary>
    Private Function RoundHalfUp(ByVal a As Double) As Single
        Dim b As Double = a Mod 1.0
        If b < 0.5 Then Return CInt(a)
        Return CInt(a - b) + 1
    End Function

    ''' <summary>
    ''' Draws the program icon w by w pixels from a design laid out on a 16-unit grid. Grid
    ''' positions are scaled by w / 16 and rounded through RoundHalfUp, so base positions are whole
    ''' pixels, and fractional offsets are added unrounded. A shadow is filled first: solid black,
    ''' or with t set a gradient together with a bar shape. The white outline is filled last, and
    ''' everything is shifted down one unit. The caller owns and disposes the returned bitmap.
    ''' </summary>
    Private Function DrawIcon(ByVal w As Integer, Optional ByVal t As Boolean = False) As Bitmap
        Dim noColor As Color
        Dim points As PointF()
        Dim types As Byte()
        Dim scale As Double
        Dim unit, s, unit2, p14, c14, p3, p4, p5, p6, p7, p8, p9, p10, p11 As Single
        Dim p14m2, p14m1, size, sizeM1, c14m1, bottom, p3m1 As Single
        Dim s_575, p8_225, p14_125, p14_5, p5_5, u_5a, u_5b, p7_25, p3_5, p6_5 As Single
        Dim p5_25a, p5_25b, p5_3619, p5_4375, p5_875, p5_625, p5_5313, p5_375, p5_75, p5_6504, p5_6604, p5_2619, p5_2519 As Single
        Dim p6_2188a, p6_2188b, p6_25, p6_2813a, p6_2813b, p6_4688a, p6_4688b, p7m_75, p6_125, p6_375a, p6_375b, p6_1563a, p6_1563b As Single
        Dim p6_3125, p6_4063, p6_4375, p6_5625, p6_38, p6_5938, p6_75, p6_6875, p6_7188, p6_49, p6_74 As Single
        Dim outline, shadow, trayPath As Drawing2D.GraphicsPath
        Dim bmp As Bitmap
        Dim g As Graphics
        Dim barTop, barTop2, barInner, barRight As Single
        Dim blend As Drawing2D.ColorBlend
        Dim brush As Drawing2D.LinearGradientBrush
        Dim point1, point2 As PointF
        Dim cx As Single()

        ' For w = 16 the Else branch sets exactly what this branch would compute with scale 1. For
        ' w = 24, scale is 1.5, unit is Floor(1.5) = 1 and p3 is RoundHalfUp(4.5) = 5.
        If 16 <> w Then
            scale = w / 16.0
            unit = CSng(Math.Floor(scale))
            s = CSng(scale)
            unit2 = unit * 2.0!
            p14 = RoundHalfUp(14.0 * scale)
            ' c14 rounds up where p14 rounds half up, and bottom takes c14. For w = 22, 14 × 1.375
            ' = 19.25 gives p14 = 19 but c14 = 20.
            c14 = CSng(Math.Ceiling(14.0 * scale))
            p3 = RoundHalfUp(3.0 * scale)
            p4 = RoundHalfUp(4.0 * scale)
            p5 = RoundHalfUp(5.0 * scale)
            p6 = RoundHalfUp(6.0 * scale)
            p7 = RoundHalfUp(7.0 * scale)
            p8 = RoundHalfUp(8.0 * scale)
            p9 = RoundHalfUp(9.0 * scale)
            p10 = RoundHalfUp(10.0 * scale)
            p11 = RoundHalfUp(11.0 * scale)
        Else
            scale = 1.0
            unit = 1.0!
            s = 1.0!
            unit2 = 2.0!
            p14 = 14.0!
            c14 = 14.0!
            p3 = 3.0!
            p4 = 4.0!
            p5 = 5.0!
            p6 = 6.0!
            p7 = 7.0!
            p8 = 8.0!
            p9 = 9.0!
            p10 = 10.0!
            p11 = 11.0!
        End If
        p14m2 = p14 - unit2
        p14m1 = p14 - unit
        size = w
        sizeM1 = size - unit
        c14m1 = c14 - unit
        bottom = c14
        ' These two steps tighten the spacing. p3 becomes p4 - unit when it lies more than one
        ' unit past unit2, and p8 is pulled to one unit below p9 when their gap is wider than
        ' unit. For w = 24, p9 = RoundHalfUp(13.5) = 14 and p8 = 12, a gap of 2 over unit 1, so p8
        ' becomes 13.
        If p3 - unit2 > unit Then p3 = p4 - unit
        If p9 - p8 > unit Then p8 = p9 - unit
        p3m1 = p3 - unit
        ' Fractional offsets scale with s unrounded; pairs such as p5_25a and p5_25b, or u_5a and
        ' u_5b, hold the same value under two names.
        s_575 = 0.575! * s
        p14_125 = p14 + 0.125! * s
        p14_5 = p14 + 0.5! * s
        p5_5 = p5 + 0.5! * s
        u_5a = unit + 0.5! * s
        p5_25a = p5 + 0.25! * s
        p5_3619 = p5 + 0.3619442! * s
        p5_4375 = p5 + 0.4374838! * s
        p6_2188a = p6 + 0.21875! * s
        p6_25 = p6 + 0.25! * s
        p6_2813a = p6 + 0.28125! * s
        p6_4688a = p6 + 0.46875! * s
        p7m_75 = p7 - 0.75! * s
        p6_125 = p6 + 0.125! * s
        p5_875 = p5 + 0.875! * s
        p5_625 = p5 + 0.625! * s
        p5_5313 = p5 + 0.53125! * s
        p5_375 = p5 + 0.375! * s
        p6_375a = p6 + 0.375! * s
        p6_1563a = p6 + 0.15625! * s
        p8_225 = p8 + 0.225! * s
        p7_25 = p7 + 0.25! * s
        u_5b = unit + 0.5! * s
        p3_5 = p3 + 0.5! * s
        p6_5 = p6 + 0.5! * s
        p5_25b = p5 + 0.25! * s
        p5_75 = p5 + 0.75! * s
        p5_6504 = p5 + 0.6504359! * s
        p5_6604 = p5 + 0.6604362! * s
        p5_2619 = p5 + 0.2619362! * s
        p5_2519 = p5 + 0.251936! * s
        p6_1563b = p6 + 0.15625! * s
        p6_3125 = p6 + 0.3125! * s
        p6_4063 = p6 + 0.40625! * s
        p6_4375 = p6 + 0.4375! * s
        p6_5625 = p6 + 0.5625! * s
        p6_2188b = p6 + 0.21875! * s
        p6_2813b = p6 + 0.28125! * s
        p6_38 = p6 + 0.38! * s
        p6_375b = p6 + 0.375! * s
        p6_4688b = p6 + 0.46875! * s
        p6_5938 = p6 + 0.59375! * s
        p6_75 = p6 + 0.75! * s
        p6_6875 = p6 + 0.6875! * s
        p6_7188 = p6 + 0.71875! * s
        p6_49 = p6 + 0.4899998! * s
        p6_74 = p6 + 0.7399998! * s

        ' Flat x, y pairs for the outline, handed to GraphicsHelpers.p. Its result and the types
        ' array below must keep equal lengths, since GraphicsPath pairs each point with one type
        ' byte.
        cx = New Single() {
            s_575, p8_225, 0, p9, 0, p10, 0, p10,
            0, p11, 0, bottom, p3, bottom, p3, bottom,
            p14m1, bottom, size, bottom, size, p11, size, p11,
            size, p10, size, p8, p14_125, p7_25, p14_125, p7_25,
            p14_5, p4, size, unit2 + 0.5! * s, size, u_5b, size, u_5b,
            size, 0, p14_5, 0, p5_5, 0, p4, 0,
            p4, u_5b, p3 + 0.5! * s, p3m1, u_5a, p3m1, 0, unit2,
            0, p3_5, 0, p3_5, 0, p4, 0, p7,
            s_575, p8_225, p14m1, p8, sizeM1, p8, sizeM1, p10,
            sizeM1, p10, sizeM1, p11, sizeM1, p11, sizeM1, c14m1,
            p14m1, c14m1, p3, c14m1, unit, c14m1, unit, p11,
            unit, p11, unit, p10, unit, p10, unit, p9,
            unit + 0.9! * s, p8 + 0.35! * s, unit, p7, unit, p4, unit, p4,
            unit, p3_5, unit, p3_5, unit, p3, u_5a, p3,
            p4 + 0.25! * s, p3, p5, u_5b, p5, unit, p5_5, unit,
            p8 + 0.531745! * s, unit, p11 + 0.4553699! * s, unit, p14_5, unit, sizeM1, unit,
            sizeM1, u_5b, sizeM1, u_5b, sizeM1, unit2, p14m1 + 0.5! * s, p3_5,
            p14m1, p8, unit2 + 0.75! * s, p8, unit2, p6_5, unit2, p4,
            unit2, p4, p8, p4, p8, p4, p8, p6_5,
            p8 + 0.75! * s, p8, p9 + 0.75! * s, p8, p9, p6_5, p9, p4,
            p9, p4, p9, p3_5, p9, p3 + 0.2382081! * s, p8 + 0.7617922! * s, p3,
            p8 + 0.5! * s, p3, p5_25a, p3, p5 + 0.75! * s, unit2, p14m1 + 0.625! * s, unit2,
            p14m2 + 0.5! * s, p4, p14m2, p6_5, p14m2, p8, p5, p5,
            p5, p7, p7, p7, p7, p5, p10, p5,
            p11, p5, p11, p6, p10, p6, p10, p3,
            p14m2, p3, p14m2, p4, p10, p4, p3, p5,
            p3, p6, p4, p6, p4, p5, p5_5, p5_25b,
            p5_3619, p5_25b, p5_25a, p5 + 0.3639359! * s, p5_25a, p5 + 0.5! * s, p5_25a, p5 + 0.6401358! * s,
            p5_3619, p5_75, p5_5, p5_75, p5 + 0.5797138! * s, p5_75, p5 + 0.6495538! * s, p5 + 0.71! * s,
            p5 + 0.695334! * s, p5_6504, p5 + 0.6825342! * s, p5_6504, p5 + 0.669734! * s, p5_6604, p5 + 0.6562338! * s, p5_6604,
            p5 + 0.5354142! * s, p5_6604, p5_4375, p5 + 0.5624361! * s, p5_4375, p5 + 0.4416361! * s, p5_4375, p5 + 0.3646359! * s,
            p5 + 0.4793839! * s, p5 + 0.3! * s, p5 + 0.54! * s, p5_2619, p5 + 0.5252442! * s, p5_2619, p5 + 0.5144439! * s, p5_2519,
            p5 + 0.4999442! * s, p5_2519, p6_2188a, p6_1563b, p6_25, p6_1563b, p6_2813a, p6_1563b,
            p6 + 0.3600001! * s, p6 + 0.17211! * s, p6 + 0.4163918! * s, p6 + 0.2537999! * s, p6_4688a, p6_3125, p6 + 0.50947! * s, p6 + 0.35815! * s,
            p6 + 0.5378098! * s, p6 + 0.38525! * s, p6 + 0.59375! * s, p6_4063, p6 + 0.63275! * s, p6 + 0.45625! * s, p6 + 0.7005! * s, p6_4375,
            p7m_75, p6_4375, p7m_75, p6 + 0.625! * s, p6 + 0.7221999! * s, p6 + 0.605! * s, p6 + 0.6945! * s, p6 + 0.5805! * s,
            p6 + 0.6875! * s, p6_5625, p6 + 0.60428! * s, p6 + 0.4875998! * s, p6 + 0.55375! * s, p6 + 0.3855! * s, p6_4688a, p6_3125,
            p6 + 0.39869! * s, p6 + 0.2914! * s, p6 + 0.3434358! * s, p6 + 0.25078! * s, p6_2813a, p6_2188b, p6 + 0.27705! * s, p6 + 0.2274499! * s,
            p6 + 0.2498999! * s, p6 + 0.2372499! * s, p6_2188a, p6_2188b, p6 + 0.2191501! * s, p6 + 0.24275! * s, p6 + 0.2449999! * s, p6 + 0.2712498! * s,
            p6_25, p6_2813b, p6 + 0.2449! * s, p6 + 0.28025! * s, p6 + 0.2393498! * s, p6 + 0.29125! * s, p6_2188a, p6_2813b,
            p6 + 0.2391701! * s, p6 + 0.31081! * s, p6 + 0.2732501! * s, p6_38, p6_2813a, p6_4063, p6 + 0.2993! * s, p6 + 0.4198499! * s,
            p6 + 0.3299999! * s, p6 + 0.46772! * s, p6 + 0.34375! * s, p6_5, p6 + 0.33775! * s, p6_5, p6 + 0.3228998! * s, p6 + 0.5079! * s,
            p6 + 0.3125! * s, p6_5, p6 + 0.29225! * s, p6 + 0.4238! * s, p6 + 0.1982! * s, p6 + 0.3899999! * s, p6_125, p6_375b,
            p6 + 0.01980019! * s, p6_38, p6 + 0.1622! * s, p6 + 0.51475! * s, p6 + 0.0625! * s, p6_4688b, p5 + 0.9779201! * s, p6 + 0.48! * s,
            p5 + 0.9643998! * s, p6 + 0.57175! * s, p5_875, p6_5938, p5 + 0.8111! * s, p6 + 0.6228499! * s, p5 + 0.8864999! * s, p6 + 0.7199998! * s,
            p5_875, p6_75, p5_625, p6_75, p5 + 0.6096001! * s, p6 + 0.73! * s, p5 + 0.60865! * s, p6 + 0.7075! * s,
            p5 + 0.59375! * s, p6_6875, p5 + 0.59005! * s, p6 + 0.6922! * s, p5 + 0.56583! * s, p6 + 0.6827998! * s, p5 + 0.5625! * s, p6_6875,
            p5 + 0.5524998! * s, p6 + 0.7017! * s, p5 + 0.54107! * s, p6 + 0.7364998! * s, p5_5313, p6_75, p5 + 0.46875! * s, p6_75,
            p5 + 0.4977498! * s, p6 + 0.7414999! * s, p5 + 0.51121! * s, p6 + 0.70784! * s, p5_5313, p6_6875, p5 + 0.5244498! * s, p6 + 0.6705999! * s,
            p5 + 0.59036! * s, p6 + 0.60425! * s, p5_5, p6_5938, p5 + 0.4308! * s, p6 + 0.60885! * s, p5 + 0.3344! * s, p6 + 0.6799998! * s,
            p5 + 0.3125! * s, p6_75, p5_25a, p6_75, p5_25a, p6_7188, p5 + 0.31407! * s, p6 + 0.6771498! * s,
            p5 + 0.3565001! * s, p6 + 0.55! * s, p5 + 0.4375! * s, p6_5, p5 + 0.4196! * s, p6_49, p5 + 0.3943! * s, p6_49,
            p5_375, p6_5, p5 + 0.4078! * s, p6 + 0.44! * s, p5 + 0.3074! * s, p6 + 0.5075! * s, p5_375, p6_4375,
            p5 + 0.3272901! * s, p6 + 0.4594998! * s, p5 + 0.2923999! * s, p6 + 0.5002499! * s, p5_25a, p6 + 0.53125! * s, p5_25a, p6_4375,
            p5 + 0.2772999! * s, p6 + 0.4175! * s, p5 + 0.3071499! * s, p6_375b, p5 + 0.34375! * s, p6_375b, p5 + 0.4668! * s, p6 + 0.3669! * s,
            p5 + 0.5538001! * s, p6 + 0.4724998! * s, p5_625, p6_5625, p5 + 0.67941! * s, p6 + 0.6237998! * s, p5 + 0.7488999! * s, p6 + 0.48775! * s,
            p5 + 0.8125! * s, p6_4688b, p5 + 0.8894401! * s, p6 + 0.42045! * s, p5 + 0.97615! * s, p6 + 0.3562498! * s, p6 + 0.03125! * s, p6_2813b,
            p6 + 0.08205986! * s, p6 + 0.2190499! * s, p6 + 0.13905! * s, p6 + 0.16725! * s, p6_2188a, p6_1563b, p6_375a, p6_5625,
            p6 + 0.4201999! * s, p6 + 0.6012998! * s, p6 + 0.4742999! * s, p6 + 0.76! * s, p6_375a, p6_75, p6 + 0.3699999! * s, p6_74,
            p6 + 0.4088! * s, p6 + 0.6912498! * s, p6_375a, p6 + 0.65625! * s, p6 + 0.3660998! * s, p6 + 0.63425! * s, p6 + 0.3476! * s, p6 + 0.5774999! * s,
            p6_375a, p6_5625, p6_1563a, p6_7188, p6 + 0.16905! * s, p6 + 0.72575! * s, p6 + 0.1872001! * s, p6_74,
            p6 + 0.1875! * s, p6_75, p6_125, p6_75, p6 + 0.1285! * s, p6_74, p6 + 0.1391501! * s, p6_7188,
            p6_1563a, p6_7188}
        points = GraphicsHelpers.p(cx)
        types = New Byte() {
            0, 3, 3, 3, 1, 3, 3, 3, 1, 3, 3, 3,
            1, 3, 3, 3, 3, 3, 3, 3, 3, 3, 1, 3,
            3, 3, 1, 3, 3, 3, 3, 3, 131, 0, 3, 3,
            3, 1, 3, 3, 3, 1, 3, 3, 3, 1, 3, 3,
            3, 3, 3, 3, 1, 3, 3, 3, 1, 3, 3, 3,
            3, 3, 3, 3, 3, 3, 3, 3, 131, 0, 3, 3,
            3, 1, 3, 3, 131, 0, 3, 3, 3, 1, 3, 3,
            3, 1, 1, 1, 3, 3, 131, 0, 1, 1, 129, 0,
            1, 1, 129, 0, 1, 1, 129, 0, 1, 1, 129, 0,
            3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3,
            3, 3, 3, 3, 3, 3, 3, 3, 131, 0, 1, 1,
            3, 3, 3, 3, 3, 3, 3, 3, 3, 1, 3, 3,
            3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3,
            3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3,
            3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3,
            3, 1, 3, 3, 3, 3, 3, 3, 3, 3, 3, 1,
            3, 3, 3, 3, 3, 3, 3, 3, 3, 1, 1, 3,
            3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 1,
            3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3, 3,
            3, 3, 131, 0, 3, 3, 3, 3, 3, 3, 3, 3,
            131, 0, 3, 3, 3, 1, 3, 3, 131}
        ' With FillMode.Alternate, overlapping figures of the outline alternate between filled and
        ' unfilled areas.
        outline = New Drawing2D.GraphicsPath(points, types, Drawing2D.FillMode.Alternate)
        Try
            ' A new 32-bit ARGB bitmap starts fully transparent, so only the filled paths show in
            ' the icon.
            bmp = New Bitmap(w, w, Imaging.PixelFormat.Format32bppArgb)

            g = Graphics.FromImage(bmp)

            Try
                g.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
                g.CompositingMode = Drawing2D.CompositingMode.SourceOver
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

                ' The transform stays on g until it is disposed, so it moves every later fill down
                ' by one unit: the shadow, the bar and the outline alike.
                g.TranslateTransform(0, unit, Drawing2D.MatrixOrder.Prepend)

                ' The shadow uses grid values times s without rounding, so its edges may fall
                ' between pixels; it is antialiased only in the tray branch.
                cx = New Single() {
                    5.0! * s, 0.5! * s, 4.0! * s, 2.5! * s, 1.0! * s, 2.5! * s,
                    0.5! * s, 3.5! * s, 0.5! * s, 8.0! * s, 0.5! * s, 11.5! * s,
                    1.25! * s, 13.5! * s, 2.0! * s, 13.5! * s, 13.5! * s, 13.5! * s,
                    14.25! * s, 13.5! * s, 15.25! * s, 12.5! * s, 15.25! * s, 9.0! * s,
                    13.5! * s, 6.25! * s, 15.25! * s, 1.5! * s, 15.0! * s, 0.5! * s}
                points = GraphicsHelpers.p(cx)
                types = New Byte() {0, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 129}
                shadow = New Drawing2D.GraphicsPath(points, types, Drawing2D.FillMode.Alternate)

                Try
                    If t Then
                        ' The bar starts one unit below p8, and its right edge is held near p14.
                        ' For w = 24, sizeM1 is 23 and barRight 22, which lies past p14 = 21 and
                        ' becomes 21 + Floor(0.5) = 21, leaving barInner at 20. For w = 16,
                        ' barRight is 14 and stays.
                        barTop = p8 + unit
                        barTop2 = barTop + unit
                        barRight = sizeM1 - unit
                        If barRight > p14 Then barRight = CSng(p14 + Math.Floor((barRight - p14) / 2.0))
                        barInner = barRight - unit
                        cx = New Single() {
                            p3, barTop, barInner, barTop, barRight, barTop, barRight, barTop2,
                            barRight, barTop2, barRight, p11, barRight, p11, barRight, barInner,
                            barInner, barInner, p3, barInner, unit2, barInner, unit2, p11,
                            unit2, p11, unit2, barTop2, unit2, barTop2, unit2, barTop,
                            p3, barTop}
                        points = GraphicsHelpers.p(cx)
                        types = New Byte() {0, 1, 3, 3, 3, 1, 3, 3, 3, 1, 3, 3, 3, 1, 3, 3, 131}
                        trayPath = New Drawing2D.GraphicsPath(points, types, Drawing2D.FillMode.Alternate)

                        Try
                            ' The bar is also added to the shadow, so the gradient shadow covers
                            ' the bar's area before the bar itself is filled over it.
                            shadow.AddPath(trayPath, False)
                            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                            blend = New Drawing2D.ColorBlend()

                            With blend
                                ' ColorBlend positions must start at 0, end at 1 and match Colors
                                ' in count. The brush's own two colors are left empty because
                                ' InterpolationColors replaces them.
                                .Positions = New Single() {0, 0.45528534!, 0.65854484!, 1.0!}
                                .Colors = GraphicsHelpers.ColorsFromArgb(New Integer() {-1560281088, -1862270976, 1895825408, 385875968})
                            End With

                            point1 = New PointF(8.875! * s, size)
                            point2 = New PointF(2.75! * s, 1.3541099! * s)
                            brush = New Drawing2D.LinearGradientBrush(point1, point2, noColor, noColor)

                            Try
                                brush.InterpolationColors = blend

                                g.FillPath(brush, shadow)

                            Finally
                                brush.Dispose()
                            End Try

                            ' The bar gets a vertical gradient from the bottom edge at y = size up
                            ' to 5.5 grid units.
                            point1.X = 0
                            point1.Y = size
                            point2.X = 0
                            point2.Y = 5.5! * s
                            brush = New Drawing2D.LinearGradientBrush(point1, point2, Color.FromArgb(-16777216), noColor)

                            Try
                                g.FillPath(brush, trayPath)

                            Finally
                                brush.Dispose()
                            End Try

                        Finally
                            trayPath.Dispose()
                        End Try
                    Else
                        ' Without the bar, the shadow is filled solid black with PixelOffsetMode
                        ' None and the default smoothing; antialiasing is switched on only
                        ' afterwards, for the white outline.
                        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None

                        g.FillPath(GraphicsResources.BlackBrush, shadow)

                        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    End If

                Finally
                    shadow.Dispose()
                End Try

                ' The white outline is filled last, so it lies over the shadow and the bar.
                g.FillPath(GraphicsResources.WhiteBrush, outline)

            Finally
                g.Dispose()
            End Try

        Finally
            outline.Dispose()
        End Try

        Return bmp
    End Function

    ''' <summary>
    ''' Draws a glyph icon m pixels square: a black rounded frame, a white band across its top, then
    ''' glyph path p in black, scaled into the area inside inset. Shifts bind looser than
    ''' subtraction in Visual Basic, so inset is (frame - (frame &gt;&gt; 1)) &gt;&gt; 1. For m = 32
    ''' without p20: frame = 160 &gt;&gt; 5 = 5, radius 2.5, inset = 3 &gt;&gt; 1 = 1 raised to 2,
    ''' innerRight 30, bandBottom = 352 &gt;&gt; 4 = 22, and scaleX = 28 / 28 = 1.
    ''' </summary>
    Private Function DrawGlyphIcon(ByVal m As Integer, ByVal p As Drawing2D.GraphicsPath, Optional ByVal p20 As Boolean = False) As Bitmap
        Dim bmp As Bitmap, g As Graphics
        Dim scaleY, scaleX, radius As Single
        Dim inset, bandBottom, innerRight, frame As Integer
        Dim path As Drawing2D.GraphicsPath

        bmp = New Bitmap(m, m, Imaging.PixelFormat.Format32bppArgb)
        g = Graphics.FromImage(bmp)
        Try
            With g
                .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                .SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                .PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                ' With p20 the glyph grid is 18 by 20 and the frame at least 4. For m = 20, frame
                ' = 100 >> 5 = 3 is raised to 4 with radius 2, inset is 2, bandBottom = (580 >> 2)
                ' \ 10 = 14 and scaleX = 16 / 18. Without p20 the grid is 28 by 32 and the frame
                ' at least 5.
                If p20 Then
                    scaleY = m / 20.0!
                    frame = m * 5 >> 5
                    If frame < 4 Then
                        frame = 4
                        radius = 2.0!
                    Else
                        radius = frame / 2.0!
                    End If
                    inset = frame - (frame >> 1) >> 1
                    If inset < 2 Then inset = 2
                    innerRight = m - inset
                    bandBottom = (m * 29 >> 2) \ 10
                    scaleX = (m - (inset << 1)) / 18.0!
                    .CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                Else
                    scaleY = m / 32.0!
                    frame = m * 5 >> 5
                    If frame < 5 Then
                        frame = 5
                        radius = 2.5!
                    Else
                        radius = frame / 2.0!
                    End If
                    inset = frame - (frame >> 1) >> 1
                    If inset < 2 Then inset = 2
                    innerRight = m - inset
                    bandBottom = m * 11 >> 4
                    scaleX = (m - (inset << 1)) / 28.0!
                    .CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                End If

                path = New Drawing2D.GraphicsPath()
                Try
                    ' path is filled black with the shape GraphicsHelpers.AddRoundedRectangle
                    ' gives for m, m, frame and radius. It is then reset and reused for the band:
                    ' its top corners are arcs whose width and height equal radius, placed at
                    ' inset, and its bottom is a straight edge at bandBottom.
                    GraphicsHelpers.AddRoundedRectangle(path, m, m, frame, radius)

                    .FillPath(GraphicsResources.BlackBrush, path)

                    path.Reset()
                    path.AddArc(CSng(inset), CSng(inset), radius, radius, 180.0!, 90.0!)
                    path.AddArc(innerRight - radius, CSng(inset), radius, radius, 270.0!, 90.0!)
                    path.AddLine(innerRight, bandBottom, inset, bandBottom)
                    path.CloseFigure()

                    .FillPath(GraphicsResources.WhiteBrush, path)

                Finally
                    path.Dispose()
                End Try

                ' The transforms are prepended only after both fills, so just p is moved to inset
                ' and scaled; p stays owned by the caller.
                .TranslateTransform(CSng(inset), CSng(inset), Drawing2D.MatrixOrder.Prepend)
                .ScaleTransform(scaleX, scaleY, Drawing2D.MatrixOrder.Prepend)
                .FillPath(GraphicsResources.BlackBrush, p)
            End With

        Finally
            g.Dispose()
        End Try
        Return bmp
    End Function

    ''' <summary>
    ''' Builds the three icon handles at the system sizes. The large one comes from DrawIcon when
    ''' IconSize is 19 or less, otherwise from DrawGlyphIcon with a path built here. The small one
    ''' comes from DrawIcon, or is shared with the large one when the sizes match. IconTray is
    ''' DrawIcon at the small size with the tray bar. Each bitmap is disposed once its handle
    ''' exists.
    ''' </summary>
    Private Sub CreateIcons()
        Dim size As Integer
        Dim bmp As Bitmap = Nothing
        Dim path As Drawing2D.GraphicsPath
        Dim smallSize As Integer

        size = SystemMonitor.IconSize
        Try
            If size <= 19 Then
                bmp = DrawIcon(size)
            Else
                path = New Drawing2D.GraphicsPath

                Try
                    ' Two glyph designs: above 24 pixels the path spans about 28 by 19 grid units,
                    ' from 20 to 24 pixels about 18 by 12.
                    If size > 24 Then
                        path = New Drawing2D.GraphicsPath()
                        path.AddLine(9.66!, 0, 8, 5)
                        path.AddLine(8, 5, 20, 3)
                        path.AddLine(20, 3, 23.69!, 19)
                        path.AddLine(23.69!, 19, 26, 19)
                        path.AddLine(26, 19, 28, 9)
                        path.AddLine(28, 9, 28, 4)
                        path.AddLine(28, 4, 13.81!, 0)
                        path.CloseFigure()
                        path.AddLine(18.75!, 5, 0, 8)
                        path.AddLine(0, 8, 0, 9)
                        path.AddLine(0, 9, 18, 6)
                        path.AddLine(18, 6, 20, 15)
                        path.AddBezier(20, 15, 16, 15, 16, 12, 14, 12)
                        path.AddBezier(14, 12, 11, 12, 8, 17, 7, 17)
                        path.AddBezier(7, 17, 6, 17, 4, 12, 0, 16)
                        path.AddLine(0, 16, 0, 18)
                        path.AddBezier(0, 18, 1.31!, 16, 3.24!, 15, 4, 15)
                        path.AddBezier(4, 15, 4, 16, 3, 17, 5, 16)
                        path.AddBezier(5, 16, 4, 17, 2, 18, 3, 19)
                        path.AddLine(3, 19, 10, 19)
                        path.AddBezier(10, 19, 9, 18, 9, 18, 9, 17)
                        path.AddBezier(9, 17, 10, 17, 11, 15, 12, 15)
                        path.AddBezier(12, 15, 11, 14, 13, 14, 13, 14)
                        path.AddBezier(13, 14, 14, 15, 14, 16, 15, 16)
                        path.AddBezier(15, 16, 15, 15, 12, 12, 14, 13)
                        path.AddBezier(14, 13, 13.81!, 12, 13.85!, 12, 14.03!, 12)
                        path.AddBezier(14.03!, 12, 14.82!, 12, 18.56!, 17, 21, 19)
                        path.AddLine(21, 19, 22, 19)
                        path.CloseFigure()
                        path.AddBezier(6, 17, 5, 18, 6, 18, 6, 18)
                        path.AddBezier(6, 18, 3, 20, 3, 17, 6, 17)
                    Else
                        path.AddLine(7, 0, 6, 3)
                        path.AddLine(6, 3, 13, 2)
                        path.AddLine(13, 2, 15, 12)
                        path.AddLine(15, 12, 16, 12)
                        path.AddLine(16, 12, 18, 6)
                        path.AddLine(18, 6, 18, 3)
                        path.AddLine(18, 3, 9, 0)
                        path.CloseFigure()
                        path.AddLine(12, 3, 0, 5)
                        path.AddLine(0, 5, 0, 6)
                        path.AddLine(0, 6, 11, 4)
                        path.AddLine(11, 4, 12, 9)
                        path.AddBezier(12, 9, 11, 9, 10.25!, 7, 9, 7)
                        path.AddBezier(9, 7, 7.12!, 7, 6, 11, 5, 11)
                        path.AddBezier(5, 11, 4.38!, 11, 3, 7, 0, 10)
                        path.AddLine(0, 10, 0, 12)
                        path.AddBezier(0, 12, 3, 8, 4, 12, 5, 12)
                        path.AddLine(5, 12, 7, 12)
                        path.AddBezier(7, 12, 9, 11, 7.51!, 4, 13, 12)
                        path.AddLine(13, 12, 14, 12)
                    End If
                    path.CloseFigure()
                    bmp = DrawGlyphIcon(size, path)
                Finally
                    path.Dispose()
                End Try
            End If
            Icon.LargeHandle = ImageCache(Of Integer).CreateIconHandle(bmp, size, size)
        Finally
            If bmp IsNot Nothing Then bmp.Dispose()
        End Try
        smallSize = SystemMonitor.SmallIconSize
        ' With equal sizes, one handle fills both slots of Icon.
        If size = smallSize Then
            Icon.SmallHandle = Icon.LargeHandle
        Else
            bmp = DrawIcon(smallSize)
            Try
                Icon.SmallHandle = ImageCache(Of Integer).CreateIconHandle(bmp, smallSize, smallSize)
            Finally
                bmp.Dispose()
            End Try
        End If
        bmp = DrawIcon(smallSize, True)
        Try
            IconTray = ImageCache(Of Integer).CreateIconHandle(bmp, smallSize, smallSize)
        Finally
            bmp.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Shows the license dialog with no owner and returns True only for DialogResult.Yes; the
    ''' dialog is disposed either way.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function ShowLicenseAgreement() As Boolean
        Dim dialog As dialogLicenseAgreement

        dialog = New dialogLicenseAgreement()
        Try
            Return DialogResult.Yes = dialog.ShowDialog(Nothing)
        Finally
            dialog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Initializes in a fixed order: UiThreadId first, before anything that can fail into
    ''' HandleFatalException. Then come the copy delegates and OS detection, the database before the
    ''' language, and the display and DPI scales before brushes and icons, all before any window.
    ''' Any exception here goes to HandleFatalException.
    ''' </summary>
    Private Sub Run()
        Dim val As lib_database

        Try
            UiThreadId = Thread.CurrentThread.ManagedThreadId
            DynamicMemoryCopy.BuildCopyDelegates()
            SystemMonitor.DetectOsVersion()

            NameHelper.F1()

            val = New lib_database("np", False)
            AppConfig.Database = val
            Localizer.LoadLanguage()

            SystemMonitor.InitializeDisplay()

            mDPI.ComputeScales()

            GraphicsResources.InitializeSolidBrushes()

            CreateIcons()

            ' nl3 defaults to False, so the license shows until it is accepted once. Declining
            ' returns without a window, and Main's Finally then closes the mapping.
            If Not val.GetOrDefault(Of Boolean)("nl3", False) Then
                If Not ShowLicenseAgreement() Then Exit Sub
                val.SetValue(Of Boolean)("nl3", True)
            End If

            ' When NameHelper.F2 returns False, Run returns without showing a window.
            If NameHelper.F2() Then
                Dim window As New AppCore()
                ActiveWindow = window
                window.ShowDialog(Nothing)
                ' Returning from the modal window throws here, so that return goes through
                ' HandleFatalException like any fault and reaches ReportFatal while CrashState is
                ' still StatusNone.
                Throw New Exception()
            End If

        Catch x As Exception
            HandleFatalException(x)
        End Try
    End Sub

    ''' <summary>
    ''' Installs exception handling and the Mono workarounds before any window exists, then checks
    ''' the named mapping npmem. Offset 0 holds an Int32 that a later start passes to OpenProcess.
    ''' Byte 4 is a flag held while a start checks that process. A start runs only when it creates
    ''' the mapping or finds the recorded process gone. It then writes AppConfig.Priority at offset
    ''' 0 and calls Run, keeping the mapping open until Run ends.
    ''' </summary>
    <STAThread, SecurityPermission(SecurityAction.Demand, Flags:=SecurityPermissionFlag.ControlAppDomain)>
    Friend Sub Main()
        Dim h As IntPtr, ie As IntPtr

        ' Mono's key translation looks a key up in an input context of X's input method, shared by every UI
        ' thread's windows, and a key with no character (Menu) made libX11 crash in it: no input method, set
        ' before Mono's X start (EnableVisualStyles below), keeps that lookup to X's plain one.
        Environment.SetEnvironmentVariable("MONO_WINFORMS_XIM_STYLE", "disabled")
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        AddHandler Application.ThreadException, ThreadExceptionHandler
        ' ThrowException is set for this thread (True) and as the application default (False).
        ' Both calls must come before the first window, since Windows Forms refuses the mode
        ' change once a window exists.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException, True)
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException, False)
        Application.EnableVisualStyles()
        ' The message filter and the hover timer are installed before any window is created.
        Application.AddMessageFilter(New Controls.TextBoxes.XlibLockedTarget(Nothing))
        LockedHoverTimer.Install()

        Try
            GraphicsResources.InitializeCultureInfo()

            _instanceMapping = API.OpenFileMapping(6, True, "npmem")
            Dim y As IntPtr, ni As Integer, n As UIntPtr
            If IntPtr.Zero = _instanceMapping Then

                ' A start that finds no mapping creates one five bytes long. When creation fails
                ' and the last error is 183, the open is tried again; a failing open or any other
                ' error makes this start leave without running.
                _instanceMapping = API.CreateFileMapping(AppConfig.InvalidHandleValue, IntPtr.Zero, 4UI, 0UI, 5UI, "npmem")
                If IntPtr.Zero = _instanceMapping Then
                    If Marshal.GetLastWin32Error = 183 Then
                        _instanceMapping = API.OpenFileMapping(6, True, "npmem")
                        If IntPtr.Zero = _instanceMapping Then Exit Sub
                    Else
                        Exit Sub
                    End If
                End If

                ' A new mapping is mapped for only four bytes, enough for the Int32 written at
                ' offset 0; the flag byte is not touched.
                n = New UIntPtr(4UI)
                y = API.MapViewOfFile(_instanceMapping, &HF001FUI, 0UI, 0UI, n)

            Else
                n = New UIntPtr(5UI)
                y = API.MapViewOfFile(_instanceMapping, &HF001FUI, 0UI, 0UI, n)
                ' A flag of 1 means another start is already checking, so this one unmaps and
                ' leaves. Otherwise it sets the flag, reads the Int32 at offset 0 and unmaps,
                ' while the flag stays set through the wait below.
                If 1 = Marshal.ReadByte(y, 4) Then
                    API.UnmapViewOfFile(y)
                    Exit Sub
                End If
                Marshal.WriteByte(y, 4, 1)
                ni = Marshal.ReadInt32(y, 0)
                API.UnmapViewOfFile(y)

                ' exited becomes True when the exit code can't be read or differs from &H103,
                ' either at once or after waiting up to 2000 ms on a duplicate of the handle. It
                ' stays False when OpenProcess or DuplicateHandle yields nothing or the wait
                ' returns -1, and then this start leaves.
                Dim exited As Boolean
                Try
                    h = API.OpenProcess(&H100400, False, ni)
                    If IntPtr.Zero <> h Then
                        Dim code As UInteger

                        If API.GetExitCodeProcess(h, code) AndAlso &H103UI = code Then
                            Dim current As IntPtr = API.GetCurrentProcess

                            If API.DuplicateHandle(current, h, current, ie, 0, False, 2) AndAlso IntPtr.Zero <> ie AndAlso -1 <> API.WaitForSingleObject(ie, 2000) Then
                                exited = Not API.GetExitCodeProcess(h, code) OrElse &H103UI <> code
                            End If
                        Else
                            exited = True
                        End If
                    End If

                Finally
                    ' Both handles are checked for zero, since either call may not have run or may
                    ' have failed.
                    If IntPtr.Zero <> ie Then API.CloseHandle(ie)
                    If IntPtr.Zero <> h Then API.CloseHandle(h)
                End Try

                ' The flag is cleared through a fresh view in every case, so a later start is not
                ' turned away by a check that has already ended.
                y = API.MapViewOfFile(_instanceMapping, &HF001FUI, 0UI, 0UI, n)
                Marshal.WriteByte(y, 4, 0)
                If Not exited Then
                    API.UnmapViewOfFile(y)
                    Exit Sub
                End If
            End If
            ' Both paths meet here with y mapped: offset 0 now names this run for the next start
            ' to check, and the view is unmapped before Run.
            Marshal.WriteInt32(y, 0, AppConfig.Priority)
            API.UnmapViewOfFile(y)

            Run()

        Finally
            ' Runs on every exit, the Exit Sub paths included; ReportFatal or Ezee may have closed
            ' the mapping already, which CloseInstanceMapping allows.
            CloseInstanceMapping()
        End Try

    End Sub

    ''' <summary>
    ''' Fills ~n with the product name and ~c with 0x and the hexadecimal form of c, so c = 255
    ''' gives (0xFF) and c = -1 gives (0xFFFFFFFF).
    ''' </summary>
    Private Function CriticalErrorTitle(ByVal c As Integer) As String
        Return Localizer.Translate("~n Critical Error (~c)").Replace("~n", "AldaRix").Replace("~c", "0x" + Hex(c))
    End Function

    ''' <summary>
    ''' Each text helper translates the English template first and replaces ~n afterwards, so a
    ''' translation must keep ~n literally for the name to appear.
    ''' </summary>
    Private Function CriticalErrorText() As String
        Return Localizer.Translate("~n experienced critical error and will now terminate.").Replace("~n", "AldaRix")
    End Function

    Private Function ClipboardFailedText() As String
        Return Localizer.Translate("Copying error report to the clipboard failed.")
    End Function

    Private Function GenerateFailedText() As String
        Return Localizer.Translate("Generating ~n error report has failed.").Replace("~n", "AldaRix")
    End Function

    Private Function CopiedText() As String
        Return Localizer.Translate("~n error report has been copied to the clipboard.").Replace("~n", "AldaRix")
    End Function

    Private Function ClipboardFailedTitle() As String
        Return Localizer.Translate("~n Error Report Clipboard Copying Failure").Replace("~n", "AldaRix")
    End Function

    Private Function GenerateFailedTitle() As String
        Return Localizer.Translate("Generating ~n Error Report Failure").Replace("~n", "AldaRix")
    End Function

    Private Function CopiedTitle() As String
        Return Localizer.Translate("~n Error Report Copied").Replace("~n", "AldaRix")
    End Function

    Private Function ClosingErrorTitle() As String
        Return Localizer.Translate("~n Critical Error While Closing").Replace("~n", "AldaRix")
    End Function

    Private Function SaveReportQuestion() As String
        Return Localizer.Translate("Save error report?")
    End Function

    Private Function ClosingErrorText() As String
        Return Localizer.Translate("~n experienced critical error during closing.").Replace("~n", "AldaRix")
    End Function

    ''' <summary>
    ''' Shows a message only for ReportCopyFailed, ReportGenerateFailed and ReportCopied;
    ''' ReportSaved and ReportCancelled pass silently.
    ''' </summary>
    Private Sub ShowReportResult(ByVal i As Integer)

        Select Case i
            Case ReportCopyFailed
                MsgBox(ClipboardFailedText(), Localizer.LayoutStyle Or vbCritical, ClipboardFailedTitle())

            Case ReportGenerateFailed
                MsgBox(GenerateFailedText(), Localizer.LayoutStyle Or vbCritical, GenerateFailedTitle())

            Case ReportCopied
                MsgBox(CopiedText(), Localizer.LayoutStyle Or vbOKOnly, CopiedTitle())

        End Select

    End Sub

    ''' <summary>
    ''' Runs for the first fatal exception, called only from HandleFatalException when it found
    ''' StatusNone. It records z's HRESULT for the title and the exit code, releases everything
    ''' through ReleaseAll and parks the threads of open place windows. It then closes the exception
    ''' list with StatusFatal and reports on a separate STA thread while this one waits in Join. The
    ''' nested Finally blocks always close the mapping, drop the shutdown block reason and end the
    ''' process.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub ReportFatal(ByVal z As Exception)
        Dim hResult As Integer
        Dim shutdownBlocked As Boolean, windowHandle As IntPtr
        Dim s As Exception
        Dim save As Boolean = False
        Dim result As Integer

        Try
            Try
                Try
                    Try
                        ' A failure in these preparation steps is kept in s and added to the
                        ' report just before z instead of stopping the report; hResult stays 0 if
                        ' GetHRForException itself throws.
                        hResult = Marshal.GetHRForException(z)
                        shutdownBlocked = ReleaseAll(windowHandle)
                        ' Under Mono a form ignores WM_CLOSE while another one is modal: a place window left
                        ' open goes on reading X events on its thread and takes those the report's dialogs
                        ' wait for (the save window never drew), so its thread is parked, as a second fault's is.
                        For Each f As Form In Application.OpenForms.OfType(Of PlaceWindowBase)().ToArray()
                            ' Only windows on other threads are parked: BeginInvoke queues an
                            ' endless Sleep onto each such window's own thread. ToArray takes a
                            ' copy first, because the set of open forms may change while it is
                            ' walked.
                            If f.IsHandleCreated AndAlso f.InvokeRequired Then f.BeginInvoke(New MethodInvoker(Sub() Thread.Sleep(Timeout.Infinite)))
                        Next
                    Catch x As Exception
                        s = x
                    End Try

                    ' Stored before the reporter starts: from here HandleFatalException adds
                    ' nothing more to _exceptions and only parks faulting threads.
                    CrashState = StatusFatal

                    ' Under Mono the report's dialogs get a thread and a message loop of their own while this
                    ' thread waits: run from Mono's exception handler, any fault in their loop (the open forms
                    ' paint with the fonts ReleaseAll disposed) ended the process at once.
                    Dim reporter As New Thread(Sub()
                    ' The user is asked only while AppConfig.IsBusy holds and bit 1024 of
                    ' AppConfig.RetryAttempts is clear. No ends the reporter without a report.
                    ' When the condition fails, the report is copied to the clipboard without
                    ' asking.
                    If AppConfig.IsBusy AndAlso 0 = (AppConfig.RetryAttempts And 1024) Then
                        If vbYes = MsgBox(CriticalErrorText() + vbCrLf + vbCrLf + SaveReportQuestion(), Localizer.LayoutStyle Or vbYesNo Or vbCritical, CriticalErrorTitle(hResult)) Then
                            save = True
                        Else
                            Exit Sub
                        End If
                    End If

                    ' Under the list's lock, s and z go in after anything other threads queued,
                    ' and the text is built and saved or copied before the lock is released.
                    With _exceptions
                        SyncLock _exceptions
                            If s IsNot Nothing Then .Add(s)
                            .Add(z)

                            If save Then
                                result = SaveReport(_exceptions)
                            Else
                                result = CopyReport(_exceptions)
                            End If
                        End SyncLock
                    End With

                    ' A saved report gets the ordinary result message; a copy attempt gets the
                    ' critical text joined to its outcome.
                    If save Then
                        ShowReportResult(result)
                    Else
                        Select Case result
                            Case ReportCopyFailed
                                MsgBox(CriticalErrorText() + vbCrLf + vbCrLf + ClipboardFailedText(), Localizer.LayoutStyle Or vbCritical, CriticalErrorTitle(hResult))
                            Case ReportGenerateFailed
                                MsgBox(CriticalErrorText() + vbCrLf + vbCrLf + GenerateFailedText(), Localizer.LayoutStyle Or vbCritical, CriticalErrorTitle(hResult))
                            Case ReportCopied
                                MsgBox(CriticalErrorText() + vbCrLf + vbCrLf + CopiedText(), Localizer.LayoutStyle Or vbCritical, CriticalErrorTitle(hResult))
                            Case Else
                                MsgBox(CriticalErrorText(), Localizer.LayoutStyle Or vbCritical, CriticalErrorTitle(hResult))
                        End Select
                    End If
                    End Sub)
                    ' STA is needed for the clipboard and the save dialog; Join keeps this thread
                    ' in place until the reporter's message boxes close.
                    reporter.SetApartmentState(ApartmentState.STA) : reporter.Start() : reporter.Join()

                Catch
                Finally
                    CloseInstanceMapping()
                End Try

            Finally
                ' shutdownBlocked is True only when ReleaseAll created a block reason for
                ' windowHandle.
                If shutdownBlocked Then API.ShutdownBlockReasonDestroy(windowHandle)
            End Try

        Finally
            ' The exit code is z's HRESULT, or 0 if GetHRForException failed.
            Environment.Exit(hResult)
        End Try

    End Sub

    ''' <summary>
    ''' Releases the main window and shared resources before a report or exit. When a main window
    ''' exists and AppCore.fh is nonzero, the handle is passed back in y, a shutdown block reason is
    ''' created, and c.ncc runs; RaiseReleaseRequested is followed by c.ncz. It then raises the
    ''' shutdown events, disposes stores and caches, destroys the tray icon and Icon, and forces a
    ''' collection. Returns True only when the block reason was created, so the caller can destroy
    ''' it.
    ''' </summary>
    Private Function ReleaseAll(ByRef y As IntPtr) As Boolean
        Dim c As AppCore
        Dim v0 As Boolean
        Dim h As IntPtr, d As IDisposable

        c = ActiveWindow
        If c IsNot Nothing Then

            y = AppCore.fh
            If IntPtr.Zero <> y Then
                ' AndAlso skips ShutdownBlockReasonCreate when OsVersionIndex is 1 or less; the If
                ' turns the result into 1 or 0 and back into a Boolean.
                v0 = If(1 < SystemMonitor.OsVersionIndex AndAlso API.ShutdownBlockReasonCreate(y, Localizer.Translate("Synchronizing...")), 1, 0) <> 0
                c.ncc(y)
            End If
            StatefulForm.RaiseReleaseRequested()
            c.ncz()

        Else
            StatefulForm.RaiseReleaseRequested()
        End If
        StatefulForm.RaiseShutdownEvents()

        ' Each reference is skipped when Nothing; a fault during Run's early steps, for instance,
        ' leaves AppConfig.Database unset.
        d = AppConfig.Database
        If d IsNot Nothing Then d.Dispose()
        d = AppConfig.SH
        If d IsNot Nothing Then d.Dispose()
        d = AppConfig.DH8
        If d IsNot Nothing Then d.Dispose()
        d = AppConfig.MusicTags
        If d IsNot Nothing Then d.Dispose()

        SystemMonitor.ReleaseResources()
        ThumbnailCache.ReleaseHandles()
        RegistryAccess.CloseKeys()
        GraphicsResources.DisposeResources()

        h = IconTray
        If IntPtr.Zero <> h Then API.DestroyIcon(h)

        d = Icon
        If d IsNot Nothing Then d.Dispose()
        TrayIconFactory.DisposeResources()

        ' A full collection followed by a wait for finalizers, so the objects released above are
        ' finalized before the report is built or the process exits.
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Return v0

    End Function

    ''' <summary>
    ''' Ends the process with code 0, reporting first when a fault was recorded. It acts only when
    ''' CrashState is StatusNone, storing q there; otherwise it returns at once. StatusFatal then
    ''' closes the list, and a report follows only when the old value was StatusSaved or less: q
    ''' itself, or StatusSaved if a fault raised a smaller q. Every path past the first check ends
    ''' in Environment.Exit(0).
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Sub Ezee(ByVal q As Integer)
        Dim shutdownBlocked As Boolean
        Dim windowHandle As IntPtr
        Dim s As Exception

        If Interlocked.CompareExchange(CrashState, q, StatusNone) = StatusNone Then
            Try
                Try
                    Try
                        Try
                            shutdownBlocked = ReleaseAll(windowHandle)
                        Catch x As Exception
                            s = x
                        End Try

                        If Interlocked.Exchange(CrashState, StatusFatal) <= StatusSaved Then
                            Dim ask As Boolean

                            SyncLock _exceptions
                                If s IsNot Nothing Then
                                    _exceptions.Add(s)
                                ElseIf 0 >= _exceptions.Count Then
                                    ' With no exception from ReleaseAll and none recorded, this
                                    ' Return still runs all three Finally blocks, so the process
                                    ' exits without a message.
                                    Return
                                End If
                                ' Same condition as in ReportFatal. The question is shown only
                                ' after the lock is released, and the lock is taken again just for
                                ' SaveReport.
                                If AppConfig.IsBusy AndAlso 0 = (AppConfig.RetryAttempts And 1024) Then
                                    ask = True
                                Else
                                    q = CopyReport(_exceptions)
                                End If
                            End SyncLock

                            If ask Then
                                If vbYes = MsgBox(ClosingErrorText() + vbCrLf + vbCrLf + SaveReportQuestion(), Localizer.LayoutStyle Or vbYesNo Or vbCritical, ClosingErrorTitle()) Then
                                    SyncLock _exceptions
                                        q = SaveReport(_exceptions)
                                    End SyncLock
                                Else
                                    ' On No, the message is chosen from q as it came in, matched
                                    ' against the Report constants, since no report was made in
                                    ' this branch.
                                    Select Case q
                                        Case ReportGenerateFailed
                                            MsgBox(ClosingErrorText() + vbCrLf + vbCrLf + GenerateFailedText(), Localizer.LayoutStyle Or vbCritical, ClosingErrorTitle())
                                        Case ReportCopyFailed
                                            MsgBox(ClosingErrorText() + vbCrLf + vbCrLf + ClipboardFailedText(), Localizer.LayoutStyle Or vbCritical, ClosingErrorTitle())
                                        Case ReportCopied
                                            MsgBox(ClosingErrorText() + vbCrLf + vbCrLf + CopiedText(), Localizer.LayoutStyle Or vbOKOnly, ClosingErrorTitle())
                                        Case Else
                                            MsgBox(ClosingErrorText(), Localizer.LayoutStyle Or vbCritical, ClosingErrorTitle())
                                    End Select
                                    Return
                                End If
                            End If

                            ' q now holds the result of SaveReport or CopyReport.
                            ShowReportResult(q)
                        End If

                    Finally
                        CloseInstanceMapping()
                    End Try

                Finally
                    If shutdownBlocked Then API.ShutdownBlockReasonDestroy(windowHandle)
                End Try

            Finally
                Environment.Exit(0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mono's mouse-hover timer is one for every UI thread: the pointer entering a window starts it, leaving
    ''' one stops it, each on the thread of that window. Two threads setting it at once could leave it enabled
    ''' with no thread (ArgumentNullException in KillTimer at its next stop), and a stop changed the list of
    ''' timers of the thread that started it while that thread read it ("Collection was modified"): both threw
    ''' out of a message loop. This timer takes its place: it is in no thread's list, counts on a clock of its
    ''' own and is set under a lock of its own. Mono may set it under its Xlib lock; no lock is taken inside.
    ''' </summary>
    Private NotInheritable Class LockedHoverTimer : Inherits Windows.Forms.Timer
        ''' <summary>
        ''' One-shot clock: Enabled starts it with a due time of Interval and no period, so it fires
        ''' once per enable, and its callback runs on a thread-pool thread rather than a UI thread.
        ''' </summary>
        Private ReadOnly clock As New Threading.Timer(AddressOf Elapsed)
        ''' <summary>
        ''' The state Enabled reports. It stays True after the clock fires, so only setting False
        ''' and then True again arms the clock once more.
        ''' </summary>
        Private running As Boolean

        ''' <summary>
        ''' Swaps Mono's hover timer through reflection and returns at once when XplatUIX11 is
        ''' absent from the Windows Forms assembly. The new timer copies the interval and the Tick
        ''' delegate read from Timer's private Tick field, so Mono's handler runs on its ticks.
        ''' </summary>
        Friend Shared Sub Install()
            Dim x11 As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUIX11")
            If x11 Is Nothing Then Exit Sub
            x11.GetMethod("GetInstance").Invoke(Nothing, Nothing)
            Dim field As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            Dim stateField As Reflection.FieldInfo = x11.GetField("HoverState", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            ' Held as ValueType, not Object: Visual Basic would pass a copy of the boxed structure.
            Dim state As ValueType = stateField.GetValue(Nothing), timerField As Reflection.FieldInfo = state.GetType().GetField("Timer", field)
            Dim mono As Windows.Forms.Timer = timerField.GetValue(state), timer As New LockedHoverTimer With {.Interval = mono.Interval}
            AddHandler timer.Tick, CType(GetType(Windows.Forms.Timer).GetField("Tick", field).GetValue(mono), EventHandler)
            ' The timer goes into the boxed structure held by state, and that same box is written
            ' back to HoverState; until that write, Mono still uses its own timer.
            timerField.SetValue(state, timer) : stateField.SetValue(Nothing, state)
        End Sub

        ''' <summary>
        ''' Get reads running without the lock. Set changes the clock only when the value changes,
        ''' so a repeated True keeps the first due time and a repeated False does nothing. Interval
        ''' is read at enable time, so a new Interval applies from the next enable.
        ''' </summary>
        Public Overrides Property Enabled As Boolean
            Get
                Return running
            End Get
            Set(ByVal value As Boolean)
                SyncLock Me
                    If value <> running Then running = value : clock.Change(If(value, Interval, Timeout.Infinite), Timeout.Infinite)
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' running is checked again, so a tick firing just after Enabled became False raises
        ''' nothing; OnTick raises Tick on the clock's thread.
        ''' </summary>
        Private Sub Elapsed(ByVal state As Object)
            If running Then OnTick(EventArgs.Empty)
        End Sub
    End Class
End Module
