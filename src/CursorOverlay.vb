Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Module CursorOverlay
    ''' <summary>
    ''' CreateParams reads position and size from module fields, so ShowCursorOverlay must set them
    ''' before the handle is created.
    ''' </summary>
    Private NotInheritable Class OverlayForm : Inherits StatefulForm
        Protected Overrides ReadOnly Property CreateParams As CreateParams
            Get
                Dim cp As CreateParams = MyBase.CreateParams
                With cp
                    .Style = &HC8000000
                    .ExStyle = &H800AC
                    .ClassStyle = &H288
                    .X = CursorOverlay._left
                    .Y = CursorOverlay._top
                    .Width = CursorOverlay._width
                    .Height = CursorOverlay._height
                    .Caption = "Cursor"
                End With
                Return cp
            End Get
        End Property
        ''' <summary>
        ''' The listed messages return without default processing. The window shows only what
        ''' UpdateLayeredWindow supplies.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case &H3, &H5, &H20
                    Return
                Case &HF
                    ' A null rectangle marks the whole client area valid without any drawing.
                    API.ValidateRect(_handle, IntPtr.Zero)
                    Return
                Case &H14
                    m.Result = AppConfig.ProcAddress3
                    Return
                Case &H83, &H85, &HA7, &HA8, &HA9, &HAB, &HAC, &HAD
                    Return
                Case &H7B
                    Return
                Case &H117, &H125, &H20E, &H214, &H216, &H2A1
                    Return
                Case &H317, &H318
                    ' The memory DC and the overlay size are passed to gab only when LParam has
                    ' bit value 4 set.
                    If (m.LParam.ToInt64() And 4L) = 4L Then API.gab(m.WParam, CursorOverlay._width, CursorOverlay._height, CursorOverlay._memDC, &H1FF0000)
                    Return
            End Select
            MyBase.WndProc(m)
        End Sub
        Protected Overrides Sub OnShutdown()
            ' Exchanging to 0 releases even from the setup state -1, whereas StopOverlay releases
            ' only from 1 or 2.
            If Threading.Interlocked.Exchange(CursorOverlay._overlayState, 0) <> 0 Then CursorOverlay.ReleaseOverlay()
        End Sub
    End Class
    ''' <summary>
    ''' _overlayState is 0 for none, -1 while being built, 1 when shown and 2 when hidden.
    ''' </summary>
    Private _overlay As OverlayForm, _overlayState, _offsetX, _offsetY, _left, _top, _width, _height As Integer, _hook, _memDC, _bitmap, _oldBitmap, _blend, _size, _windowDC As IntPtr
    <DllImport("user32.dll", EntryPoint:="SetWindowsHookExW", ExactSpelling:=True, CharSet:=CharSet.Unicode, BestFitMapping:=False, ThrowOnUnmappableChar:=False), Security.SuppressUnmanagedCodeSecurity>
    Private Function SetWindowsHookExW(t As Integer, p As AppConfig.NativeFactory, i As IntPtr, m As UInteger) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="CallNextHookEx", ExactSpelling:=True, BestFitMapping:=False, ThrowOnUnmappableChar:=False), Security.SuppressUnmanagedCodeSecurity>
    Private Function CallNextHookEx(h As IntPtr, c As Integer, w As IntPtr, l As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="UnhookWindowsHookEx", ExactSpelling:=True, BestFitMapping:=False, ThrowOnUnmappableChar:=False), Security.SuppressUnmanagedCodeSecurity>
    Private Function UnhookWindowsHookEx(h As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' The delegate is held in a module field so it is not collected while the native hook can
    ''' still call it.
    ''' </summary>
    Private _hookProc As New AppConfig.NativeFactory(AddressOf MouseHookProc)
    Private Function MouseHookProc(m As Integer, w As IntPtr, l As IntPtr) As IntPtr
        ' The first two integers of the hook data are used as screen x and y. The window keeps the
        ' hotspot under the cursor, and it is moved even while hidden.
        If _overlayState > 0 Then API.SetWindowPos(_overlay._handle, IntPtr.Zero, Marshal.ReadInt32(l, 0) - _offsetX, Marshal.ReadInt32(l, 4) - _offsetY, 0, 0, 26197)
        Return CallNextHookEx(IntPtr.Zero, m, w, l)
    End Function
    ''' <summary>
    ''' cx, cy is the image point placed under the cursor. For example, a cursor at (500, 300) with
    ''' cx 10 and cy 20 puts the window at (490, 280). Returns True only when the state ends at 1,
    ''' so a call while hidden returns False and changes nothing.
    ''' </summary>
    Friend Function ShowCursorOverlay(i As Image, cx As Int32, cy As Int32, w As Int32, h As Int32, Optional g As Byte = 255) As Boolean
        ' Only the caller that moves the state from 0 to -1 builds the overlay.
        If Threading.Interlocked.CompareExchange(_overlayState, -1, 0) = 0 Then
            Try
                Dim t1 As API.NativePoint
                If API.GetCursorPos(t1) Then
                    _hook = SetWindowsHookExW(14, _hookProc, IntPtr.Zero, 0)
                    If IntPtr.Zero <> _hook Then
                        _width = w : _height = h : _left = t1.a - cx : _top = t1.b - cy : _offsetX = cx : _offsetY = cy
                        _blend = API.GlobalAlloc(0, AppConfig.ProcAddress6)
                        Dim c As IntPtr = _blend
                        ' g goes into the third byte of the blend block passed to
                        ' UpdateLayeredWindow and defaults to 255.
                        Marshal.WriteByte(c, 0, 0) : Marshal.WriteByte(c, 1, 0) : Marshal.WriteByte(c, 2, g) : Marshal.WriteByte(c, 3, 1)
                        _size = API.GlobalAlloc(0, AppConfig.ProcAddress7)
                        Dim d As IntPtr = _size
                        Marshal.WriteInt32(d, 0, w) : Marshal.WriteInt32(d, 4, h)
                        _overlay = New OverlayForm With {.Icon = Startup.Icon}
                        ' Reading Handle creates the window, using the fields set above.
                        _windowDC = API.GetWindowDC(_overlay.Handle) : _memDC = API.CreateCompatibleDC(_windowDC) : _bitmap = API.CreateCompatibleBitmap(_windowDC, w, h) : _oldBitmap = API.SelectObject(_memDC, _bitmap)
                        Using gr = Graphics.FromHdcInternal(_memDC)
                            With gr
                                ' SourceCopy writes the image pixels, alpha included, instead of
                                ' blending them with the new bitmap's contents.
                                .InterpolationMode = InterpolationMode.NearestNeighbor : .PixelOffsetMode = PixelOffsetMode.None : .CompositingMode = CompositingMode.SourceCopy
                                .DrawImage(i, 0, 0)
                            End With
                        End Using
                        API.UpdateLayeredWindow(_overlay._handle, IntPtr.Zero, IntPtr.Zero, d, _memDC, GraphicsResources.ZeroBuffer, 0, c, 2)
                        _overlayState = 1
                    End If
                End If
            Finally
                ' On success the state is already 1 and stays there. Otherwise -1 returns to 0 and
                ' whatever was allocated is released.
                If Threading.Interlocked.CompareExchange(_overlayState, 0, -1) <> 1 Then ReleaseOverlay()
            End Try
        End If
        Return _overlayState = 1
    End Function
    Private Sub ReleaseOverlay()
        ' Everything else is created only after the hook succeeded, so a zero hook means there is
        ' nothing to free. The exchange also turns a second concurrent release into a no-op.
        Dim p1 As IntPtr = Threading.Interlocked.Exchange(_hook, IntPtr.Zero)
        If p1 <> IntPtr.Zero Then
            UnhookWindowsHookEx(p1)
            Dim pw1 = Threading.Interlocked.Exchange(Of OverlayForm)(_overlay, Nothing)
            If pw1 IsNot Nothing Then
                With pw1
                    Dim p2 As IntPtr = _memDC
                    p1 = _bitmap
                    ' The original bitmap is selected back first, because a GDI object cannot be
                    ' deleted while it is selected into a DC.
                    If p1 <> IntPtr.Zero Then API.SelectObject(p2, _oldBitmap) : API.DeleteObject(p1)
                    If p2 <> IntPtr.Zero Then API.DeleteDC(p2)
                    p2 = _windowDC
                    ' The window DC is released before Dispose destroys the window it belongs to.
                    If p2 <> IntPtr.Zero Then API.ReleaseDC(._handle, p2)
                    p1 = _blend
                    If p1 <> IntPtr.Zero Then API.GlobalFree(p1)
                    p1 = _size
                    If p1 <> IntPtr.Zero Then API.GlobalFree(p1)
                    .Dispose()
                End With
            End If
        End If
    End Sub
    Friend Sub StopOverlay()
        If Threading.Interlocked.Exchange(_overlayState, 0) > 0 Then ReleaseOverlay()
    End Sub
    Friend Sub HideOverlay()
        ' Hide and show only swap between 1 and 2, so they do nothing while no overlay exists.
        If Threading.Interlocked.CompareExchange(_overlayState, 2, 1) = 1 Then API.SetWindowPos(_overlay._handle, IntPtr.Zero, 0, 0, 0, 0, 26263)
    End Sub
    Friend Sub ShowOverlay()
        If Threading.Interlocked.CompareExchange(_overlayState, 1, 2) = 2 Then API.SetWindowPos(_overlay._handle, IntPtr.Zero, 0, 0, 0, 0, 26199)
    End Sub
End Module
