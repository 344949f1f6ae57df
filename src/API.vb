Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Win32 declarations, their structures, and the small managed helpers the whole program calls.
''' </summary>
Friend Module API

#Region "Constants"
    Friend Const WM_SETCURSOR As Integer = &H20
#End Region

#Region "Structures"
    ''' <summary>
    ''' RECT. Width and Height are derived from the edges.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure NativeRect
        Friend Left As Integer, Top As Integer, Right As Integer, Bottom As Integer
        Friend Sub New(ByVal l As Integer, ByVal t As Integer, ByVal r As Integer, ByVal b As Integer)
            Left = l : Top = t : Right = r : Bottom = b
        End Sub
        Friend ReadOnly Property Width As Integer
            Get
                Return Right - Left
            End Get
        End Property
        Friend ReadOnly Property Height As Integer
            Get
                Return Bottom - Top
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' POINT: a is x, b is y.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure NativePoint
        Friend a As Integer, b As Integer
        Friend Sub New(ByVal x As Integer, ByVal y As Integer)
            a = x : b = y
        End Sub
    End Structure

    ''' <summary>
    ''' Two Int32 halves (a low, b high) over one UInt64 vU.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Friend Structure Node
        <FieldOffset(0)> Friend a As Integer
        <FieldOffset(4)> Friend b As Integer
        <FieldOffset(0)> Friend vU As ULong
    End Structure

    ''' <summary>
    ''' A byte written to a reads back as the Char b.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Friend Structure CharByteUnion
        <FieldOffset(0)> Friend a As Byte
        <FieldOffset(0)> Friend b As Char
    End Structure

    ''' <summary>
    ''' A message parameter v read as its low word a and high word b (signed, as client coordinates).
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Friend Structure ClientPoint
        <FieldOffset(0)> Friend v As IntPtr
        <FieldOffset(0)> Friend a As Int16
        <FieldOffset(2)> Friend b As Int16
    End Structure

    ''' <summary>
    ''' DISPLAY_DEVICEW: l size, n name, d description, F state flags, i id, k registry key.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Friend Structure DisplayDevice
        Friend l As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Friend n As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Friend d As String
        Friend F As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Friend i As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Friend k As String
    End Structure

    ''' <summary>
    ''' DEVMODEW (display part): s size, x/y position, w/h pixels, db bits per pixel.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Friend Structure DeviceMode
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Friend dn As String
        Friend sv As Short, dv As Short, s As Short, de As Short
        Friend fl As Integer
        Friend x As Integer, y As Integer, o As Integer, fo As Integer
        Friend co As Short, du As Short, yr As Short, tt As Short, cl As Short
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Friend fn As String
        Friend lp As Short
        Friend db As Integer, w As Integer, h As Integer, df As Integer, fq As Integer
        Friend im As Integer, ii As Integer, mt As Integer, dt As Integer, r1 As Integer, r2 As Integer, pw As Integer, ph As Integer
    End Structure

    ''' <summary>
    ''' MONITORINFO: m monitor bounds, w work area, f flags (1 primary). New sets the size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend NotInheritable Class MonitorInfoBlock
        Friend s As Integer = 40
        Friend m As NativeRect
        Friend w As NativeRect
        Friend f As Integer
    End Class

    ''' <summary>
    ''' OSVERSIONINFOW: a major, b minor, u build.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Friend Structure VersionInfo
        Friend s As Integer, a As Integer, b As Integer, u As Integer, p As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Friend c As String
    End Structure

    ''' <summary>
    ''' OVERLAPPED: e is the event signalled when the operation completes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure EventRecord
        Friend i As IntPtr, h As IntPtr
        Friend o As Integer, oh As Integer
        Friend e As IntPtr
    End Structure

    ''' <summary>
    ''' A pair of values, a and b.
    ''' </summary>
    Friend Structure CountedSlot(Of T1, T2)
        Friend a As T1
        Friend b As T2
        Friend Sub New(ByVal x As T1, ByVal y As T2)
            a = x : b = y
        End Sub
    End Structure

    ''' <summary>
    ''' A native wait handle shared with another thread: s() signals it, c() closes it.
    ''' </summary>
    Friend Class HandleHolder
        Friend ReadOnly h As IntPtr
        Friend Sub New()
        End Sub
        Friend Sub New(ByVal handle As IntPtr)
            h = handle
        End Sub
        Friend Sub s()
            SetEvent(h)
        End Sub
        Friend Sub c()
            CloseHandle(h)
        End Sub
    End Class

    ''' <summary>
    ''' The handle a worker thread waits on.
    ''' </summary>
    Friend NotInheritable Class ThreadHandle : Inherits HandleHolder
        Friend Sub New(ByVal handle As IntPtr)
            MyBase.New(handle)
        End Sub
    End Class

    ''' <summary>
    ''' Imported by some files; holds nothing.
    ''' </summary>
    Friend NotInheritable Class DW
    End Class

    Friend NotInheritable Class ValueChecker
        ''' <summary>
        ''' True when s is four comma-separated whole numbers (left, top, right, bottom), each
        ''' from 0 to max.
        ''' </summary>
        Friend Shared Function qm(ByVal s As String, ByVal max As Integer) As Boolean
            Dim parts() As String = s.Split(","c), v As Integer
            If parts.Length <> 4 Then Return False
            For Each p As String In parts
                If Not Integer.TryParse(p.Trim, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, v) OrElse v > max Then Return False
            Next
            Return True
        End Function
    End Class
#End Region

#Region "user32"
    Friend Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal flags As UInteger) As Boolean
    Friend Declare Function ShowWindowAsync Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    Friend Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    Friend Declare Function GetDesktopWindow Lib "user32.dll" () As IntPtr
    Friend Declare Function GetWindowRect Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef rect As NativeRect) As Boolean
    Friend Declare Function MapWindowPoints Lib "user32.dll" (ByVal hWndFrom As IntPtr, ByVal hWndTo As IntPtr, ByRef point As NativePoint, ByVal count As UInteger) As Integer
    Friend Declare Function ValidateRect Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal rect As IntPtr) As Boolean
    Friend Declare Function UpdateLayeredWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hdcDst As IntPtr, ByVal pptDst As IntPtr, ByVal psize As IntPtr, ByVal hdcSrc As IntPtr, ByVal pptSrc As IntPtr, ByVal crKey As Integer, ByVal pblend As IntPtr, ByVal flags As UInteger) As Boolean
    Friend Declare Unicode Function Sl32 Lib "user32.dll" Alias "SetWindowLongW" (ByVal hWnd As IntPtr, ByVal index As Integer, ByVal value As Integer) As Integer
    Friend Declare Unicode Function PostMessage Lib "user32.dll" Alias "PostMessageW" (ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    Friend Declare Unicode Function PostMessage Lib "user32.dll" Alias "PostMessageW" (ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal lParam As String) As Boolean
    Friend Declare Unicode Function SendMessage Lib "user32.dll" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Declare Function SetTimerW Lib "user32.dll" Alias "SetTimer" (ByVal hWnd As IntPtr, ByVal id As IntPtr, ByVal elapse As UInteger, ByVal timerProc As IntPtr) As IntPtr
    Friend Declare Function KillTimer Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal id As IntPtr) As Boolean
    Friend Declare Function GetCursorPos Lib "user32.dll" (ByRef point As NativePoint) As Boolean
    Friend Declare Function SetCursor Lib "user32.dll" (ByVal cursor As IntPtr) As IntPtr
    Friend Declare Unicode Function LoadCursorW Lib "user32.dll" (ByVal instance As IntPtr, ByVal name As IntPtr) As IntPtr
    Friend Declare Function ReleaseCapture Lib "user32.dll" () As Boolean
    Friend Declare Function GetSystemMetrics Lib "user32.dll" (ByVal index As Integer) As Integer
    Friend Declare Unicode Function sps Lib "user32.dll" Alias "SystemParametersInfoW" (ByVal action As UInteger, ByVal param As UInteger, ByRef rect As NativeRect, ByVal winIni As UInteger) As Boolean
    Friend Declare Function GetDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
    Friend Declare Function GetWindowDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
    Friend Declare Function ReleaseDC Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As Integer
    Friend Declare Function DestroyIcon Lib "user32.dll" (ByVal icon As IntPtr) As Boolean
    Friend Declare Function DrawIconEx Lib "user32.dll" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal icon As IntPtr, ByVal cx As Integer, ByVal cy As Integer, ByVal stepIndex As UInteger, ByVal flickerBrush As IntPtr, ByVal flags As UInteger) As Boolean
    Friend Declare Function CreateIconFromResourceEx Lib "user32.dll" (ByVal bits As IntPtr, ByVal size As Integer, ByVal icon As Boolean, ByVal version As UInteger, ByVal cx As Integer, ByVal cy As Integer, ByVal flags As UInteger) As IntPtr
    Friend Declare Unicode Function EnumDisplayDevices Lib "user32.dll" Alias "EnumDisplayDevicesW" (ByVal device As IntPtr, ByVal index As UInteger, ByRef info As DisplayDevice, ByVal flags As UInteger) As Boolean
    Friend Declare Unicode Function EnumDisplayDevices Lib "user32.dll" Alias "EnumDisplayDevicesW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal device As String, ByVal index As UInteger, ByRef info As DisplayDevice, ByVal flags As UInteger) As Boolean
    Friend Declare Unicode Function EnumDisplaySettings Lib "user32.dll" Alias "EnumDisplaySettingsW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal device As String, ByVal mode As Integer, ByRef info As DeviceMode) As Boolean
    Friend Declare Function MonitorFromPoint Lib "user32.dll" (ByVal point As NativePoint, ByVal flags As UInteger) As IntPtr
    Friend Declare Unicode Function GetMonitorInfoW Lib "user32.dll" (ByVal monitor As IntPtr, <[In], Out> ByVal info As MonitorInfoBlock) As Boolean
    Friend Declare Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef processId As Integer) As Integer
    Friend Declare Unicode Function RealGetWindowClassW Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal buffer As IntPtr, ByVal count As UInteger) As UInteger
    Friend Declare Function ZWS Lib "user32.dll" Alias "IsWindowVisible" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Unicode Function GetWindowTextLengthW Lib "user32.dll" (ByVal hWnd As IntPtr) As Integer
    Private Declare Unicode Function GetWindowTextW Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal text As Text.StringBuilder, ByVal count As Integer) As Integer
    Friend Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean
    Friend Declare Function SetProcessDefaultLayout Lib "user32.dll" (ByVal layout As UInteger) As Boolean
    Friend Declare Unicode Function ShutdownBlockReasonCreate Lib "user32.dll" (ByVal hWnd As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal reason As String) As Boolean
    Friend Declare Function ShutdownBlockReasonDestroy Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
#End Region

#Region "kernel32"
    Friend Declare Function GetTickCount Lib "kernel32.dll" () As UInteger
    Friend Declare Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean
    Friend Declare Function WaitForSingleObject Lib "kernel32.dll" (ByVal handle As IntPtr, ByVal milliseconds As Integer) As Integer
    Private Declare Function SetEvent Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean
    Friend Declare Unicode Function cE Lib "kernel32.dll" Alias "CreateEventW" (ByVal attributes As IntPtr, ByVal manualReset As Boolean, ByVal initialState As Boolean, ByVal name As IntPtr) As IntPtr
    Friend Declare Unicode Function fFCN Lib "kernel32.dll" Alias "FindFirstChangeNotificationW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal path As String, ByVal watchSubtree As Boolean, ByVal filter As Integer) As IntPtr
    Friend Declare Function fCN Lib "kernel32.dll" Alias "FindNextChangeNotification" (ByVal handle As IntPtr) As Boolean
    Friend Declare Function rd Lib "kernel32.dll" Alias "ReadDirectoryChangesW" (ByVal directory As IntPtr, ByVal buffer As IntPtr, ByVal length As Integer, ByVal watchSubtree As Boolean, ByVal filter As Integer, ByVal bytesReturned As IntPtr, ByVal overlapped As IntPtr, ByVal completion As IntPtr) As Boolean
    Friend Declare Function GlobalAlloc Lib "kernel32.dll" (ByVal flags As UInteger, ByVal bytes As IntPtr) As IntPtr
    Friend Declare Function GlobalFree Lib "kernel32.dll" (ByVal memory As IntPtr) As IntPtr
    Friend Declare Unicode Function CreateFileMapping Lib "kernel32.dll" Alias "CreateFileMappingW" (ByVal file As IntPtr, ByVal attributes As IntPtr, ByVal protect As UInteger, ByVal sizeHigh As UInteger, ByVal sizeLow As UInteger, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String) As IntPtr
    Friend Declare Unicode Function OpenFileMapping Lib "kernel32.dll" Alias "OpenFileMappingW" (ByVal access As UInteger, ByVal inherit As Boolean, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String) As IntPtr
    Friend Declare Function MapViewOfFile Lib "kernel32.dll" (ByVal mapping As IntPtr, ByVal access As UInteger, ByVal offsetHigh As UInteger, ByVal offsetLow As UInteger, ByVal bytes As UIntPtr) As IntPtr
    Friend Declare Function UnmapViewOfFile Lib "kernel32.dll" (ByVal address As IntPtr) As Boolean
    Friend Declare Function OpenProcess Lib "kernel32.dll" (ByVal access As UInteger, ByVal inherit As Boolean, ByVal processId As Integer) As IntPtr
    Friend Declare Function GetExitCodeProcess Lib "kernel32.dll" (ByVal process As IntPtr, ByRef code As UInteger) As Boolean
    Friend Declare Function GetCurrentProcess Lib "kernel32.dll" () As IntPtr
    Friend Declare Function DuplicateHandle Lib "kernel32.dll" (ByVal sourceProcess As IntPtr, ByVal source As IntPtr, ByVal targetProcess As IntPtr, ByRef target As IntPtr, ByVal access As UInteger, ByVal inherit As Boolean, ByVal options As UInteger) As Boolean
    Friend Declare Function CreateTimerQueueTimer Lib "kernel32.dll" (ByRef timer As IntPtr, ByVal queue As IntPtr, ByVal callback As AppConfig.IndexedCallback, ByVal parameter As IntPtr, ByVal dueTime As UInteger, ByVal period As UInteger, ByVal flags As UInteger) As Boolean
    Friend Declare Function DeleteTimerQueueTimer Lib "kernel32.dll" (ByVal queue As IntPtr, ByVal timer As IntPtr, ByVal completionEvent As IntPtr) As Boolean
    Friend Declare Unicode Function LoadLibraryEx Lib "kernel32.dll" Alias "LoadLibraryExW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal path As String, ByVal file As IntPtr, ByVal flags As UInteger) As IntPtr
    Friend Declare Function FreeLibrary Lib "kernel32.dll" (ByVal library As IntPtr) As Boolean
#End Region

#Region "gdi32"
    Friend Declare Function CreateSolidBrush Lib "gdi32.dll" (ByVal color As Integer) As IntPtr
    Friend Declare Function CreateCompatibleDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As IntPtr
    Friend Declare Function CreateCompatibleBitmap Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal cx As Integer, ByVal cy As Integer) As IntPtr
    Friend Declare Function SelectObject Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal obj As IntPtr) As IntPtr
    Friend Declare Function DeleteObject Lib "gdi32.dll" (ByVal obj As IntPtr) As Boolean
    Friend Declare Function DeleteDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As Boolean
    Friend Declare Function GetDeviceCaps Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal index As Integer) As Integer
#End Region

#Region "shell32, shlwapi, shcore, msimg32, wtsapi32, uxtheme, winmm, ntdll"
    Friend Declare Unicode Function SHParseDisplayName Lib "shell32.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal bindContext As IntPtr, ByRef idList As IntPtr, ByVal attributesIn As UInteger, ByVal attributesOut As IntPtr) As Integer
    Friend Declare Sub ILFree Lib "shell32.dll" (ByVal idList As IntPtr)
    Friend Declare Unicode Function lOc Lib "shlwapi.dll" Alias "StrCmpLogicalW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal x As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal y As String) As Integer
    Friend Declare Function IsOS Lib "shlwapi.dll" (ByVal os As UInteger) As Boolean
    Friend Declare Function SetProcessDpiAwareness Lib "shcore.dll" (ByVal value As Integer) As Integer
    Private Declare Function AlphaBlend Lib "msimg32.dll" (ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal wDest As Integer, ByVal hDest As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal wSrc As Integer, ByVal hSrc As Integer, ByVal blend As Integer) As Boolean
    Friend Declare Function zrSAr Lib "wtsapi32.dll" Alias "WTSRegisterSessionNotification" (ByVal hWnd As IntPtr, ByVal flags As UInteger) As Boolean
    Friend Declare Function zrSUr Lib "wtsapi32.dll" Alias "WTSUnRegisterSessionNotification" (ByVal hWnd As IntPtr) As Boolean
    Friend Declare Function tta Lib "uxtheme.dll" Alias "IsThemeActive" () As Boolean
    Private Declare Function SetWindowThemeAttribute Lib "uxtheme.dll" (ByVal hWnd As IntPtr, ByVal kind As Integer, ByRef options As Node, ByVal size As UInteger) As Integer
    Friend Declare Unicode Function mciSendString Lib "winmm.dll" Alias "mciSendStringW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal command As String, ByVal returnString As IntPtr, ByVal returnLength As UInteger, ByVal callback As IntPtr) As Integer
    Friend Declare Unicode Function mciGetDeviceID Lib "winmm.dll" Alias "mciGetDeviceIDW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal device As String) As Integer
    Private Declare Function RtlGetVersion Lib "ntdll.dll" (ByRef info As VersionInfo) As Integer
#End Region

#Region "Managed helpers"
    ''' <summary>
    ''' SetTimer for a window. A zero id takes the slot's own id (slot + 1), so timers of one window
    ''' in different slots never share an id. Returns the id that WM_TIMER carries in WParam, or zero.
    ''' </summary>
    Friend Function SetTimer(ByVal hWnd As IntPtr, ByVal id As IntPtr, ByVal ms As UInteger, ByVal slot As Integer) As IntPtr
        If id = IntPtr.Zero Then id = New IntPtr(slot + 1)
        If SetTimerW(hWnd, id, ms, IntPtr.Zero) = IntPtr.Zero Then Return IntPtr.Zero
        Return id
    End Function

    ''' <summary>
    ''' The real version numbers, also on systems where GetVersionEx reports an older one.
    ''' </summary>
    Friend Function GetVersion() As VersionInfo
        Dim v As VersionInfo
        v.s = Marshal.SizeOf(GetType(VersionInfo))
        RtlGetVersion(v)
        Return v
    End Function

    ''' <summary>
    ''' AlphaBlend of the w x h source DC onto hdc, both at 0,0. blend is a BLENDFUNCTION.
    ''' </summary>
    Friend Function gab(ByVal hdc As IntPtr, ByVal w As Integer, ByVal h As Integer, ByVal source As IntPtr, ByVal blend As Integer) As Boolean
        Return AlphaBlend(hdc, 0, 0, w, h, source, 0, 0, w, h, blend)
    End Function

    ''' <summary>
    ''' Draws no caption icon and no system menu on the window (WTA_NONCLIENT).
    ''' </summary>
    Friend Sub C5Q(ByVal hWnd As IntPtr)
        Dim o As Node
        o.a = 6 : o.b = 6
        SetWindowThemeAttribute(hWnd, 1, o, 8UI)
    End Sub

    ''' <summary>
    ''' The window's title text.
    ''' </summary>
    Friend Function MX(ByVal hWnd As IntPtr) As String
        Dim n As Integer = GetWindowTextLengthW(hWnd)
        If n <= 0 Then Return String.Empty
        Dim b As New Text.StringBuilder(n + 1)
        GetWindowTextW(hWnd, b, n + 1)
        Return b.ToString
    End Function

    ''' <summary>
    ''' The exception for a Win32 error code.
    ''' </summary>
    Friend Function gle(ByVal code As Integer) As Exception
        Return New ComponentModel.Win32Exception(code)
    End Function

    ''' <summary>
    ''' Next upper bound for a growing array holding index n (at least 7; doubles).
    ''' </summary>
    Friend Function cca(ByVal n As Integer) As Integer
        If n < 7 Then Return 7
        If n >= &H3FFFFFFF Then Return n
        Return n * 2 + 1
    End Function

    ''' <summary>
    ''' Bad or unreadable content: image data GDI+ refuses, malformed or truncated data.
    ''' </summary>
    Friend Function eD(ByVal e As Exception) As Boolean
        Return TypeOf e Is IO.InvalidDataException OrElse TypeOf e Is FormatException OrElse TypeOf e Is OutOfMemoryException OrElse TypeOf e Is ArgumentException OrElse TypeOf e Is ExternalException
    End Function

    ''' <summary>
    ''' A file or path that cannot be reached: access refused or a path form not supported.
    ''' </summary>
    Friend Function eF(ByVal e As Exception) As Boolean
        Return TypeOf e Is UnauthorizedAccessException OrElse TypeOf e Is Security.SecurityException OrElse TypeOf e Is NotSupportedException
    End Function

    ''' <summary>
    ''' Errors of reading a file that a caller may pass over: I/O errors, eD and eF.
    ''' </summary>
    Friend Function eR(ByVal e As Exception) As Boolean
        Return TypeOf e Is IO.IOException OrElse eD(e) OrElse eF(e)
    End Function

    ''' <summary>
    ''' Removes key from the list under its lock and wakes every thread waiting on the list.
    ''' </summary>
    Friend Sub mpr(Of T As IEquatable(Of T))(ByVal list As SortedFastList(Of T), ByVal key As T)
        SyncLock list
            list.Remove(key)
            Monitor.PulseAll(list)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Now as a UTC FILETIME (100 ns units since 1601).
    ''' </summary>
    Friend Function gT() As ULong
        Return CULng(DateTime.UtcNow.ToFileTimeUtc())
    End Function

    ''' <summary>
    ''' Milliseconds since the tick count start, across the 49.7-day wrap.
    ''' </summary>
    Friend Function hTs(ByVal start As UInteger) As UInteger
        Return CUInt((CLng(GetTickCount()) - CLng(start)) And &HFFFFFFFFL)
    End Function

    ''' <summary>
    ''' Seconds since local midnight.
    ''' </summary>
    Friend Function hrs() As Integer
        Return CInt(DateTime.Now.TimeOfDay.Ticks \ TimeSpan.TicksPerSecond)
    End Function

    ''' <summary>
    ''' True when b starts with the 8-byte PNG signature.
    ''' </summary>
    Friend Function mpg(ByVal b() As Byte) As Boolean
        Return b.Length >= 8 AndAlso BitConverter.ToUInt64(b, 0) = &HA1A0A0D474E5089UL
    End Function

    ''' <summary>
    ''' In a right-to-left UI, text that must read left to right (paths) gets U+202A, as
    ''' Localizer.Translate does for untranslated text.
    ''' </summary>
    Friend Function LTR(ByVal s As String) As String
        If Localizer.RTL Then Return ChrW(&H202A) & s
        Return s
    End Function
#End Region

End Module
