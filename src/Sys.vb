Imports System.Runtime.InteropServices, System.Threading

Friend Module SystemMonitor
Friend Const KindNone = 0
Friend Const KindDefault = 1
Friend Const KindWide = 2
Friend Const OsLegacy = 0, OsXp = 1, OsVista = 2, OsWin7 = 3, OsWin8 = 4, OsWin81 = 5, OsWin10 = 6
Dim _sessionNotifyRegistered As Boolean
Dim _nextTitleCheck As UInteger, _titleProcessId As Integer, _lastTitleWindow As IntPtr, _lastForegroundWindow As IntPtr, _lastWindowTitle As String
Friend ArrowCursor As IntPtr, HandCursor As IntPtr, BaseMessageFont, ScaledMessageFont As Font, ActiveWindowTitle As String
Friend TrackingForeground As Boolean, IconFontFamilyLarge, IconFontFamily, CaptionFontFamily As String, IconFontSizeLarge, IconFontSize, IconFontSizeSmall As Single
Friend IconFontStyle As FontStyle, AccentColor As Color, IsRemoteSession As Boolean, CurrentLayout As ScreenLayout
Friend HasPendingRefresh, CompositionOn, IsWin64OrServer, UsesBasicColors, IsAccentOverridden, UsesCustomAccent, CompositionSupported As Boolean, WeekStartIndex, WeekEndIndex As UInt16
Friend SmallIconSize, IconSize As Int32, DpiScale, GraphicsDpiScale As Single, IsCompositionCheckPending, IsHighDpi As Boolean, OsVersionIndex As Integer
Private _foregroundProcessId As Integer, _trackedProcessId As Integer
Dim _titleHookActive, _foregroundHookActive As Boolean, _foregroundHook, _titleHook As IntPtr, _classBufferHandle As GCHandle, _classBufferPointer As IntPtr
Dim _classBuffer(0 To 1) As Int64, _foregroundCallback As WinEventProc = AddressOf OnForegroundChanged, _titleCallback As WinEventProc = AddressOf OnTitleChanged
Friend Is64Bit As Boolean = (IntPtr.Size = 8)

Private Delegate Sub WinEventProc(ByVal hook As IntPtr, ByVal eventType As UInteger, ByVal hwnd As IntPtr, ByVal objectId As Integer, ByVal childId As Integer, ByVal eventThread As UInteger, ByVal eventTime As UInteger)

Friend Sub RaiseDesktopChanged()
 RaiseEvent DesktopChanged()
End Sub

Friend Sub RaiseStatusText(ByVal text As String)
 RaiseEvent StatusTextChanged(text)
End Sub

Friend Sub RaiseSessionChanged()
 RaiseEvent SessionChanged()
End Sub

Friend Sub RaiseThemeChanged()
 RaiseEvent ThemeChanged()
End Sub

Friend Sub RaiseTransparencyChanged()
 RaiseEvent TransparencyChanged()
End Sub

Private Sub OnTitleChanged(ByVal hook As IntPtr, ByVal eventType As UInteger, ByVal hwnd As IntPtr, ByVal objectId As Integer, ByVal childId As Integer, ByVal eventThread As UInteger, ByVal eventTime As UInteger)
 If objectId <> 0 OrElse childId <> 0 Then Exit Sub
 If TrackingForeground AndAlso eventTime > _nextTitleCheck Then
  _nextTitleCheck = eventTime + 100UI
  If _lastTitleWindow <> hwnd Then
   API.GetWindowThreadProcessId(hwnd, _titleProcessId)
   If _titleProcessId <> _trackedProcessId Then Exit Sub
   If Not API.ZWS(hwnd) Then Exit Sub
   _lastTitleWindow = hwnd
  End If
  _lastWindowTitle = API.MX(hwnd)
  If Not String.Equals(ActiveWindowTitle, _lastWindowTitle) Then ActiveWindowTitle = _lastWindowTitle : AppCore.tm()
 End If
End Sub

Private Sub OnForegroundChanged(ByVal hook As IntPtr, ByVal eventType As UInteger, ByVal hwnd As IntPtr, ByVal objectId As Integer, ByVal childId As Integer, ByVal eventThread As UInteger, ByVal eventTime As UInteger)
 If API.RealGetWindowClassW(hwnd, _classBufferPointer, 8) = 7UL Then
  Select Case _classBuffer(0)
   Case 30399731283263571L
    If _classBuffer(1) = 360783478892L Then
     If Not ShellLauncher.IsCursorOverTray() Then Exit Sub
     If AppConfig.IsInitialized Then
      AppConfig.IsInitialized = False
      If TrackingForeground Then _trackedProcessId = 0 : TrackingForeground = False : AppCore.tm()
      RaiseEvent ForegroundLost() : Exit Sub
     End If
     AppConfig.IsInitialized = True
     RaiseEvent ForegroundChanged() : Exit Sub
    End If
   Case 28992399350038608L
    If _classBuffer(1) = 472452759661L Then
     If Not AppConfig.IsInitialized Then AppConfig.IsInitialized = True : RaiseEvent ForegroundChanged()
     Exit Sub
    End If
   Case 30118312141586519L
    If _classBuffer(1) = 373669625957L Then
     If Not AppConfig.IsInitialized Then AppConfig.IsInitialized = True : RaiseEvent ForegroundChanged()
     Exit Sub
    End If
  End Select
 End If
 API.GetWindowThreadProcessId(hwnd, _foregroundProcessId)
 If AppConfig.Priority <> _foregroundProcessId Then
  If _titleHookActive Then
   If Not TrackingForeground OrElse _lastForegroundWindow <> hwnd Then
    _lastForegroundWindow = hwnd
    If API.ZWS(hwnd) Then
     _trackedProcessId = _foregroundProcessId : TrackingForeground = True : ActiveWindowTitle = API.MX(hwnd)
    Else
     If Not TrackingForeground Then Exit Sub
     _trackedProcessId = 0 : TrackingForeground = False
    End If
    AppCore.tm()
   End If
  End If
 Else
  If Not AppConfig.IsInitialized Then AppConfig.IsInitialized = True : RaiseEvent ForegroundChanged()
  Exit Sub
 End If
 If AppConfig.IsInitialized Then AppConfig.IsInitialized = False : RaiseEvent ForegroundLost()
End Sub

Private Sub RemoveTitleHook()
 Try : UnhookWinEvent(_titleHook) : Catch : Finally : _titleHookActive = False : _trackedProcessId = 0 : TrackingForeground = False : End Try
End Sub

Friend Sub SetForegroundHook(ByVal enable As Boolean)
 If enable Then
  If Not _titleHookActive Then
   Try
    _titleHook = SetWinEventHook(&H800C, &H800C, IntPtr.Zero, _titleCallback, 0, 0, 1)
    If _titleHook <> IntPtr.Zero Then _titleHookActive = True
   Catch
   End Try
  End If
 Else
  If _titleHookActive Then RemoveTitleHook()
 End If
End Sub

Friend Sub InstallCreateHook()
 If Not _foregroundHookActive Then
  _classBufferHandle = GCHandle.Alloc(_classBuffer, GCHandleType.Pinned)
  Try
   _classBufferPointer = _classBufferHandle.AddrOfPinnedObject
   _foregroundHook = SetWinEventHook(3, 3, IntPtr.Zero, _foregroundCallback, 0, 0, 1)
  Catch
  Finally
   If _foregroundHook <> IntPtr.Zero Then _foregroundHookActive = True Else If _classBufferHandle.IsAllocated Then _classBufferHandle.Free()
  End Try
 End If
 If Not _foregroundHookActive Then If AppConfig.Database.SetIfChanged(Of Boolean)("pwd", True, False) Then MsgBox(Localizer.Translate("~n could not start listening to requested system events.").Replace("~n", "AldaRix") & vbCrLf & vbCrLf & Localizer.Translate("This can reduce its functionality.") & vbCrLf & vbCrLf & Localizer.Translate("This message will be shown only once."), Localizer.LayoutStyle Or MsgBoxStyle.Critical, Localizer.Translate("Events Listening Access Denied"))
End Sub

<DllImport("user32.dll")> _
<System.Security.SuppressUnmanagedCodeSecurity()> _
Private Function UnhookWinEvent(ByVal hook As IntPtr) As Boolean
End Function

<DllImport("user32.dll")> _
<System.Security.SuppressUnmanagedCodeSecurity()> _
Private Function SetWinEventHook(ByVal eventMin As UInteger, ByVal eventMax As UInteger, ByVal hmodWinEventProc As IntPtr, ByVal callback As WinEventProc, ByVal processId As Integer, ByVal threadId As Integer, ByVal flags As UInteger) As IntPtr
End Function

Friend Function IsShiftDown() As Boolean
'GetKeyState returns a value which is a combination of the 15th and 16th bits,
'indicating the state of the given key
 Return GetKeyState(16) < 0
End Function

<DllImport("user32.dll", CharSet:=CharSet.Unicode)> _
<System.Security.SuppressUnmanagedCodeSecurity()> _
Private Function GetKeyState(ByVal key As Integer) As Short
End Function

Friend Function IsCtrlDown() As Boolean
'GetKeyState returns a value which is a combination of the 15th and 16th bits,
'indicating the state of the given key
 Return GetKeyState(17) < 0
End Function

Friend Function IsCapsLockOn() As Boolean
'GetKeyState returns a value which is a combination of the 15th and 16th bits,
'indicating the state of the given key
 Return GetKeyState(20) < 0
End Function

Private Function UpdateCompositionState() As Boolean
 Dim enabled As Boolean
 If IsCompositionAvailable() Then CompositionSupported = True : DesktopWindowManager.DwmIsCompositionEnabled(enabled) : If enabled <> CompositionOn Then CompositionOn = enabled : Return True Else Return False
 CompositionSupported = False
 If CompositionOn Then CompositionOn = False : Return True Else Return False
End Function

Friend Sub RefreshComposition()
 If OsVersionIndex > OsXp Then
  IsCompositionCheckPending = False : If UpdateCompositionState() Then AppCore.tr() : RaiseEvent AeroStateChanged()
 End If
End Sub

Friend Sub UpdateColors()
 Dim schemeChanged As Boolean
 If IsCompositionCheckPending Then IsCompositionCheckPending = False : If UpdateCompositionState() Then RaiseEvent AeroStateChanged()
 If CompositionOn Then
  Dim colorization As Color
  If DesktopWindowManager.TryGetColorization(colorization) AndAlso UsesBasicColors Then
   If Not IsAccentOverridden Then IsAccentOverridden = True : UsesCustomAccent = AppConfig.IsDebugMode : schemeChanged = True
  Else
   If IsAccentOverridden Then IsAccentOverridden = False : UsesCustomAccent = False : schemeChanged = True
  End If
  If colorization.ToArgb <> AccentColor.ToArgb Then
   AccentColor = colorization
applyAccent: GraphicsResources.InitializeThemeBrushes() : RaiseEvent CompositionChanged(schemeChanged)
  End If
 Else
  If IsAccentOverridden Then IsAccentOverridden = False : schemeChanged = True : UsesCustomAccent = False
  AccentColor = SystemColors.Desktop
  GoTo applyAccent
 End If
 If schemeChanged Then RaiseEvent ColorSchemeChanged()
End Sub

Private Function IsCompositionAvailable() As Boolean
 If OsVersionIndex < OsWin8 AndAlso Not API.tta() Then Return False
 Return True
End Function

Friend Function SwapLayout(ByRef previous As ScreenLayout) As Integer
 Dim result As Integer, screenKeys As CharBuffer, screenHash, deviceHash As String
 screenKeys = New CharBuffer(256)
 Dim layout As ScreenLayout, workKeys As CharBuffer, deviceKeys As CharBuffer
 workKeys = New CharBuffer(256)
 deviceKeys = New CharBuffer(256)
 layout = New ScreenLayout(screenKeys, workKeys, deviceKeys)
 deviceHash = If(deviceKeys.Length > 0, HashUtil.CompactHash(deviceKeys.ToString), "N")
 screenHash = HashUtil.CompactHash(screenKeys.ToString)
 With CurrentLayout
  If Not String.Equals(screenHash, .ScreenKey) Then
   If Not String.Equals(deviceHash, .DeviceKey) Then
    layout.DeviceKey = deviceHash
    result = 3
   Else
    layout.DeviceKey = .DeviceKey
    result = 1
   End If
   layout.ScreenKey = screenHash
   layout.WorkAreaKey = HashUtil.CompactHash(workKeys.ToString)
storeLayout:
   layout.FullKey = screenHash & "," & deviceHash
   previous = Interlocked.Exchange(CurrentLayout, layout)
  Else
   If Not String.Equals(deviceHash, .DeviceKey) Then
    layout.DeviceKey = deviceHash : layout.ScreenKey = .ScreenKey : layout.WorkAreaKey = .WorkAreaKey
    result = 2 : GoTo storeLayout
   End If
  End If
 End With
 Return result
End Function

Friend Sub RaiseLayoutChanged(ByVal layout As ScreenLayout, ByVal reason As Integer)
 RaiseEvent LayoutChanged(layout, reason)
End Sub

Friend Sub RaiseLayoutChanged(ByVal layout As ScreenLayout, ByVal reason As Integer, ByVal name As String)
 RaiseEvent LayoutNamedChanged(layout, reason, name)
End Sub

Private Sub RegisterSessionNotification()
 If OsVersionIndex >= OsVista Then _sessionNotifyRegistered = API.zrSAr(AppCore.fh, 0)
End Sub

Private Sub UnregisterSessionNotification()
 Try : API.zrSUr(AppCore.fh) : Finally : _sessionNotifyRegistered = False : End Try
End Sub

Friend Sub DetectOsVersion()
 Dim version As API.VersionInfo, osIndex As Integer
 version = API.GetVersion()
 Select Case version.a
  Case 6 : Select Case version.b
            Case 3 : osIndex = OsWin81 : Case 1 : osIndex = OsWin7 : Case 0 : osIndex = OsVista : Case Else : osIndex = OsWin8
           End Select
  Case Is < 10 : osIndex = If(version.a < 5, OsLegacy, OsXp) : Case Else : osIndex = OsWin10
 End Select : OsVersionIndex = osIndex
 IsWin64OrServer = If(Is64Bit OrElse API.IsOS(30), True, False)
End Sub

Friend Sub InitializeDisplay()
 Dim style As FontStyle, metric As Int32
 If OsVersionIndex > OsXp AndAlso (OsVersionIndex <= OsWin8 OrElse API.SetProcessDpiAwareness(1) <> 0) Then API.SetProcessDPIAware()
 Dim screenDc As IntPtr = API.GetDC(IntPtr.Zero), familyName As String, fontSize As Single, gs As Graphics
 Try
  If IntPtr.Zero <> screenDc Then
   DpiScale = (API.GetDeviceCaps(screenDc, 88) + API.GetDeviceCaps(screenDc, 90)) / 192.0F
   gs = Graphics.FromHdcInternal(screenDc)
   Try : GraphicsDpiScale = (gs.DpiX + gs.DpiY) / 192.0F : Finally : gs.Dispose() : End Try
  End If
 Finally
  If IntPtr.Zero <> screenDc Then API.ReleaseDC(IntPtr.Zero, screenDc)
 End Try
 If DpiScale < 1.0F Then DpiScale = 1.0F Else If DpiScale > 1.0F Then IsHighDpi = True
 If GraphicsDpiScale < 1.0F Then GraphicsDpiScale = 1.0F
 metric = API.GetSystemMetrics(11) : IconSize = API.GetSystemMetrics(12) : If metric > IconSize Then IconSize = metric
 If IconSize < 16 Then IconSize = 16
 metric = API.GetSystemMetrics(49) : SmallIconSize = API.GetSystemMetrics(50) : If metric > SmallIconSize Then SmallIconSize = metric
 If SmallIconSize < 16 Then SmallIconSize = 16
 Dim messageFont As Font = SystemFonts.MessageBoxFont, family As FontFamily
 ' Mono's message font is 11 pt where Windows' is 9 pt, and the dialogs' auto-sized controls would run over their neighbours.
 If Type.GetType("Mono.Runtime") IsNot Nothing Then messageFont = New Font(messageFont.FontFamily, 9.0F)
 Try
  family = messageFont.FontFamily
  Try : fontSize = FontMetricsHelper.ComputeLineScale(messageFont, family) : familyName = family.Name : Finally : family.Dispose() : End Try
 Finally
  messageFont.Dispose()
 End Try
 Dim baseFont As Font = New Font(familyName, fontSize, style, GraphicsUnit.Point)
 Try
  ScaledMessageFont = If(GraphicsDpiScale = DpiScale, baseFont, New Font(familyName, fontSize * DpiScale, style, GraphicsUnit.Point)) : BaseMessageFont = baseFont
 Catch
  If BaseMessageFont IsNot baseFont Then baseFont.Dispose()
  Throw
 End Try
 ArrowCursor = API.LoadCursorW(IntPtr.Zero, New IntPtr(32512)) : HandCursor = API.LoadCursorW(IntPtr.Zero, New IntPtr(32649))
End Sub

Friend Sub InitializeSystemState()
 Dim firstDay As Int32, systemFont As Font, family As FontFamily
 GC.SuppressFinalize(_foregroundCallback) : GC.SuppressFinalize(_titleCallback)
 firstDay = CInt(GraphicsResources.UiCulture.DateTimeFormat.FirstDayOfWeek)
 Select Case firstDay
  Case DayOfWeek.Sunday : WeekStartIndex = 5US : WeekEndIndex = 6US
  Case DayOfWeek.Monday : WeekStartIndex = 6US : WeekEndIndex = 0US
  Case Else : WeekStartIndex = CUShort(firstDay - 1) : WeekEndIndex = CUShort(firstDay - 2)
 End Select
 systemFont = SystemFonts.IconTitleFont
 Try
  family = systemFont.FontFamily
  Try : IconFontFamily = family.Name : IconFontSize = FontMetricsHelper.ComputeLineScale(systemFont, family) : Finally : family.Dispose() : End Try
  IconFontSizeSmall = IconFontSize * 0.75F
  IconFontStyle = systemFont.Style
  IconFontFamilyLarge = IconFontFamily : IconFontSizeLarge = IconFontSize * 1.2F
 Finally
  systemFont.Dispose()
 End Try
 systemFont = SystemFonts.CaptionFont
 Try
  family = systemFont.FontFamily
  Try : CaptionFontFamily = family.Name : Finally : family.Dispose() : End Try
 Finally
  systemFont.Dispose()
 End Try
 If OsVersionIndex > OsXp Then
  CompositionSupported = IsCompositionAvailable() : UsesBasicColors = If(OsVersionIndex < OsWin8, True, False)
  If Not CompositionSupported Then GoTo checkSession
  If DesktopWindowManager.DwmIsCompositionEnabled(CompositionOn) = 0 Then
   If CompositionOn AndAlso DesktopWindowManager.TryGetColorization(AccentColor) Then
    If UsesBasicColors Then IsAccentOverridden = True : If AppConfig.IsDebugMode Then UsesCustomAccent = True
    GoTo checkSession
   End If
  End If
 End If
 AccentColor = SystemColors.Desktop
checkSession:
 If (API.GetSystemMetrics(&H1000) And 1) <> 0 Then IsRemoteSession = True
 Dim screenKeys As CharBuffer, workKeys As CharBuffer, deviceKeys As CharBuffer
 screenKeys = New CharBuffer(256) : workKeys = New CharBuffer(256) : deviceKeys = New CharBuffer(256)
 CurrentLayout = New ScreenLayout(screenKeys, workKeys, deviceKeys) : CurrentLayout.ScreenKey = HashUtil.CompactHash(screenKeys.ToString) : CurrentLayout.WorkAreaKey = HashUtil.CompactHash(workKeys.ToString)
 CurrentLayout.DeviceKey = If(deviceKeys.Length > 0, HashUtil.CompactHash(deviceKeys.ToString), "N") : CurrentLayout.FullKey = CurrentLayout.ScreenKey & "," & CurrentLayout.DeviceKey
 RegisterSessionNotification()
End Sub

Friend Sub ReleaseResources()
 If _titleHookActive Then RemoveTitleHook()
 If _sessionNotifyRegistered Then UnregisterSessionNotification()
 If _foregroundHookActive Then
  _foregroundHookActive = False
  Try
   UnhookWinEvent(_foregroundHook)
  Finally
   If _classBufferHandle.IsAllocated Then _classBufferHandle.Free()
   GC.ReRegisterForFinalize(_foregroundCallback)
  End Try
 End If
 GC.ReRegisterForFinalize(_titleCallback)
 Dim scaledFont As Font, baseFont As Font = BaseMessageFont
 scaledFont = ScaledMessageFont
 If scaledFont IsNot Nothing Then scaledFont.Dispose() : If scaledFont Is baseFont Then Exit Sub
 If baseFont IsNot Nothing Then baseFont.Dispose()
End Sub

Friend Event CompositionChanged(ByVal schemeChanged As Boolean)
Friend Event ColorSchemeChanged()
Friend Event ForegroundChanged()
Friend Event ForegroundLost()
Friend Event LayoutChanged(ByVal layout As ScreenLayout, ByVal reason As Integer)
Friend Event LayoutNamedChanged(ByVal layout As ScreenLayout, ByVal reason As Integer, ByVal name As String)
Friend Event AeroStateChanged()
Friend Event ThemeChanged()
Friend Event StatusTextChanged(ByVal text As String)
Friend Event TransparencyChanged()
Friend Event DesktopChanged()
Friend Event SessionChanged()

Friend NotInheritable Class ScreenLayout
Friend Const KindPrimary = 4, KindSecondary = 3
Friend ScreenKey, WorkAreaKey, DeviceKey, FullKey As String
Private _names() As String
Friend Monitors(), SortedMonitors() As MonitorRect
Friend MonitorCount As Int32, PrimaryMonitor As MonitorRect
Friend Function TryGetMonitorByName(ByVal name As String, ByRef monitor As MonitorRect) As Boolean
 If String.Equals("PRM", name) Then monitor = Me.PrimaryMonitor : Return True
 Dim index As Int32 = Me.MonitorCount
 If index > 8 Then
  index = Array.BinarySearch(Me._names, 0, index, name, GraphicsResources.OrdinalStringSorter)
  If index < 0 Then Return False
  monitor = Me.Monitors(index) : Return True
 End If
 If index > 0 Then
  Dim names() As String = Me._names
  Do
   index -= 1
   If String.Equals(name, names(index)) Then monitor = Me.Monitors(index) : Return True
  Loop While index > 0
 End If
 Return False
End Function
Friend Function FindMonitorByRect(ByVal x As Int32, ByVal y As Int32, ByVal w As Int32, ByVal h As Int32, ByRef name As String) As MonitorRect
 Dim index As Int32 = Me.MonitorCount, primary As MonitorRect = Me.PrimaryMonitor
 Dim remaining, bottomEdge, rightEdge As Int32, current, best As MonitorRect, overlap As Int32, bestOverlap As Int32 = 0, bestIndex As Int32 = 0
 If index > 0 Then
  rightEdge = x + w : bottomEdge = y + h : remaining = w * h
  Dim monitors() As MonitorRect = Me.Monitors
  current = primary : best = primary
  Do
   overlap = Math.Max(current.Left, x) : Dim overlapRight As Int32 = Math.Min(current.Right, rightEdge)
   If overlapRight > overlap Then
    Dim overlapTop As Int32 = Math.Max(current.Top, y), overlapBottom As Int32 = Math.Min(current.Bottom, bottomEdge)
    If overlapBottom > overlapTop Then
     overlap = (overlapRight - overlap) * (overlapBottom - overlapTop)
     If overlap > bestOverlap Then bestIndex = index : best = current : remaining -= overlap : If overlap >= remaining Then Exit Do Else bestOverlap = overlap
    End If
   End If
   If index <= 0 Then Exit Do Else index -= 1 : current = monitors(index)
  Loop
  If best IsNot primary Then name = Me._names(bestIndex) : Return best
 End If
 name = "PRM" : Return primary
End Function
Friend NotInheritable Class MonitorRect
 Friend Top, Left, Width, Height, Right, Bottom, WorkTop, WorkLeft, WorkWidth, WorkHeight, WorkRight, WorkBottom As Int32, DeviceName As String
 Public Sub New(ByVal a As Int32, ByVal b As Int32, ByVal c As Int32, ByVal d As Int32, ByVal f As Int32, ByVal g As Int32, ByVal h As Int32, ByVal p As Int32, ByVal v As Int32, ByVal k As Int32, ByVal x As String)
  Me.Left = a : Me.Top = b : Me.Width = c : Me.Height = d : Me.Right = Me.Left + Me.Width : Me.Bottom = Me.Top + Me.Height : Me.WorkLeft = f : Me.WorkTop = g : Me.WorkWidth = h : Me.WorkHeight = p : Me.WorkRight = v : Me.WorkBottom = k : Me.DeviceName = x
 End Sub
 Public Shared Operator =(ByVal a As MonitorRect, ByVal b As MonitorRect) As Boolean
  If a IsNot b Then If a Is Nothing OrElse b Is Nothing OrElse a.Width <> b.Width OrElse a.Height <> b.Height OrElse a.Left <> b.Left OrElse a.Top <> b.Top OrElse a.WorkWidth <> b.WorkWidth OrElse a.WorkHeight <> b.WorkHeight OrElse a.WorkLeft <> b.WorkLeft OrElse a.WorkTop <> b.WorkTop Then Return False
  Return True
 End Operator
 Public Shared Operator <>(ByVal a As MonitorRect, ByVal b As MonitorRect) As Boolean
  If a IsNot b Then If a Is Nothing OrElse b Is Nothing OrElse a.Width <> b.Width OrElse a.Height <> b.Height OrElse a.Left <> b.Left OrElse a.Top <> b.Top OrElse a.WorkWidth <> b.WorkWidth OrElse a.WorkHeight <> b.WorkHeight OrElse a.WorkLeft <> b.WorkLeft OrElse a.WorkTop <> b.WorkTop Then Return True
  Return False
 End Operator
 Public Overloads Overrides Function GetHashCode() As Integer
  Return (Me.Width << 16 Or Me.Height And &HFFFF) Xor (Me.Left << 16 Or Me.Top And &HFFFF)
 End Function
 Public Overloads Overrides Function Equals(ByVal o As [Object]) As Boolean
  Return Me = TryCast(o, MonitorRect) 'NB this operator comparison does work!
 End Function
End Class
Friend Sub New(ByVal screenKeys As CharBuffer, ByVal workKeys As CharBuffer, ByVal deviceKeys As CharBuffer)
 Dim names() As String, foundPrimary As Boolean, point As API.NativePoint = CType(Nothing, API.NativePoint), rects() As MonitorRect, count As Int32, adapterIndex As UInt32, seen As SortedFastList(Of String)
 Dim bounds As API.NativeRect, work As API.NativeRect, monitorDevice, adapter As API.DisplayDevice, monitorIndex As UInt32, monitor As IntPtr, height, width As Int32
 Dim idBuffer As CharBuffer, workHeight, workWidth As Int32, workSuffix As String, capacity As Int32 = -1, mode As API.DeviceMode, key As String
 Dim info As API.MonitorInfoBlock = New API.MonitorInfoBlock
 Dim widthText, heightText, sizeSuffix, adapterName, deviceId As String, sortedCopy() As MonitorRect
 idBuffer = New CharBuffer(256)
 mode.s = CShort(Marshal.SizeOf(GetType(API.DeviceMode))) : adapter.l = Marshal.SizeOf(GetType(API.DisplayDevice)) : monitorDevice.l = adapter.l
 If Not IsRemoteSession Then
  If API.EnumDisplayDevices(IntPtr.Zero, adapterIndex, adapter, 0) Then
   Do
    If (adapter.F And 8UI) <> 8UI Then
     adapterName = adapter.n
     If API.EnumDisplayDevices(adapterName, 0, monitorDevice, 1) Then
      monitorIndex = 0UI
      Do
       monitorIndex += 1UI
       If (monitorDevice.F And 3UI) = 3UI Then
        deviceId = monitorDevice.i
        If seen Is Nothing Then
         seen = New SortedFastList(Of String)(GraphicsResources.OrdinalStringSorter, 8) : seen.Add(deviceId)
        ElseIf Not seen.TryAdd(deviceId) Then
         Continue Do
        End If
        idBuffer.Append(deviceId)
       End If
      Loop While API.EnumDisplayDevices(adapterName, monitorIndex, monitorDevice, 1)
      If idBuffer.Length > 0 Then
       If API.EnumDisplaySettings(adapterName, -1, mode) Then
        point.a = mode.x : point.b = mode.y
        monitor = API.MonitorFromPoint(point, 0)
        If IntPtr.Zero <> monitor AndAlso API.GetMonitorInfoW(monitor, info) Then
         key = HashUtil.CompactHash(idBuffer.ToString)
         width = mode.w : height = mode.h : widthText = width.ToString : heightText = height.ToString : sizeSuffix = "," & widthText & "x" & heightText
         work = info.w : workWidth = work.Width : workHeight = work.Height
         If width <> workWidth OrElse height <> workHeight Then
          workSuffix = ":" & info.w.Left.ToString & "," & info.w.Top.ToString & "," & workWidth.ToString & "," & workHeight.ToString
          deviceKeys.Append(key) : deviceKeys.Append(sizeSuffix) : deviceKeys.Append(workSuffix)
         Else
          workSuffix = Nothing
         End If
         screenKeys.Append(key) : screenKeys.Append(widthText) : screenKeys.Append(heightText)
         workKeys.Append(key)
         If (info.f And 1) = 1 Then
          foundPrimary = True
          Me.PrimaryMonitor = New MonitorRect(mode.x, mode.y, mode.w, mode.h, work.Left, work.Top, workWidth, workHeight, work.Right, work.Bottom, workSuffix)
         Else
          If count > capacity Then
           capacity = API.cca(capacity)
           ReDim Preserve rects(capacity)
           ReDim Preserve names(capacity)
          End If
          names(count) = key
          rects(count) = New MonitorRect(mode.x, mode.y, mode.w, mode.h, work.Left, work.Top, workWidth, workHeight, work.Right, work.Bottom, workSuffix)
          count += 1
         End If
        End If
       End If
       idBuffer.Clear()
      End If
     End If
    End If
    adapterIndex += 1UI
   Loop While API.EnumDisplayDevices(IntPtr.Zero, adapterIndex, adapter, 0)
  End If
 End If
 If Not foundPrimary Then
  monitor = API.MonitorFromPoint(point, 1)
  If IntPtr.Zero = monitor OrElse Not API.GetMonitorInfoW(monitor, info) Then
   If Not API.GetWindowRect(API.GetDesktopWindow(), info.m) OrElse Not API.sps(48, 0, info.w, 0) Then Throw New Exception()
  End If
  work = info.w : workWidth = work.Width : workHeight = work.Height
  bounds = info.m : width = bounds.Width : widthText = width.ToString : height = bounds.Height : heightText = height.ToString
  sizeSuffix = "," & widthText & "x" & heightText
  If width <> workWidth OrElse height <> workHeight Then
   workSuffix = ":" & info.w.Left.ToString & "," & info.w.Top.ToString & "," & workWidth.ToString & "," & workHeight.ToString
   deviceKeys.Append("PRM") : deviceKeys.Append(sizeSuffix) : deviceKeys.Append(workSuffix)
  Else
   workSuffix = Nothing
  End If
  workKeys.Append("PRM")
  screenKeys.Append("PRM") : screenKeys.Append(widthText) : screenKeys.Append(heightText)
  Me.PrimaryMonitor = New MonitorRect(bounds.Left, bounds.Top, width, height, work.Left, work.Top, workWidth, workHeight, work.Right, work.Bottom, workSuffix)
 End If
 If count <= 0 Then Return
 Me._names = names : Me.Monitors = rects : Me.MonitorCount = count
 workWidth = count - 1
 If count < capacity Then ReDim Preserve names(workWidth) : ReDim Preserve rects(workWidth)
 If count > 7 Then
  ReDim sortedCopy(workWidth) : Array.Copy(rects, sortedCopy, count) : Me.SortedMonitors = sortedCopy
  Array.Sort(names, rects, 0, count, GraphicsResources.OrdinalStringSorter)
 Else
  Me.SortedMonitors = rects
 End If
End Sub
End Class
End Module
