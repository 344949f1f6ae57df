' Displays one image in a window and can page through a sorted list of image files gathered from a
' path, with zooming, smooth scrolling and copying of a drawn selection to the clipboard.
' OpenFromList or OpenFile loads the first picture, and the private constructors hand it to
' LoadImage, which sets the scale limits, sizes and places the window on its monitor, and picks
' the bitmap to draw. Zoom requests only change _requestedScale; a low-priority worker resizes the
' source off the UI thread and passes the bitmap to ApplyRescale through Invoke. Keys, the wheel
' and drags move target offsets, and a window timer eases the drawn offsets toward them for
' OnPaint. _sourceImage, _baseImage and _displayImage belong to the viewer, and ReleaseImages
' disposes them before each new file and at shutdown.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices
Imports System.Threading

Friend NotInheritable Class windowImageViewer : Inherits StatefulForm

''' <summary>
''' Carries one finished resize from the worker to ApplyRescale; Scale lets the UI thread drop
''' results that a newer request has made stale.
''' </summary>
Private Structure RescaleState
Friend Scale As Double
Friend ScaledWidth, ScaledHeight As Int32
Friend Bitmap As Image
End Structure

''' <summary>
''' One shared instance serves every OpenFromList call.
''' </summary>
Private Shared Validator As New KeyValidator

''' <summary>
''' Accepts packs the extension's characters into an Int32 and looks that code up among seven sorted
''' keys.
''' </summary>
Private NotInheritable Class KeyValidator : Inherits NativeFileEnumerator.StringPathCollector
Private Shared ExtensionKeys() As Int32 = {
4345168, 4671814, 4870215, 5262919, 5721414, 1246774599, 1414088262}
''' <summary>
''' The lookup is a branchless three-step search: each step takes the sign bit of a difference as -1
''' or 0, so the index grows by 3, 2 and 1 only while the code is not below the key tested. For a
''' code below key 4 and key 2 but not below key 1, h becomes 0, then 0, then 1, and key 1 is
''' compared for equality.
''' </summary>
Protected Overrides Function Accepts(ByVal extension As String) As Boolean
Dim h As Int32 = extension.Length
' Packs the low byte of the first three characters into one Int32, so the extension needs at least
' three characters; a fourth is packed only when the length is exactly 4. A shorter one, as ".c",
' is in no table and is refused.
If h < 3 Then Return False
' Only the low byte of each character counts, so characters that share a low byte pack the same
' way.
Dim m As Int32 = ((255 And AscW(extension.Chars(0))) << 16) Or ((255 And AscW(extension.Chars(1))) << 8) Or
                 (255 And AscW(extension.Chars(2)))
' A fifth or later character is never read, so a longer extension is judged by its first three
' only.
If h = 4 Then m = (m << 8) Or (255 And AscW(extension.Chars(3)))
h = (1 + (((m - ExtensionKeys(4)) And Int32.MinValue) >> 31)) * 3
h += (1 + (((m - ExtensionKeys(h + 2)) And Int32.MinValue) >> 31)) << 1
h += 1 + (((m - ExtensionKeys(h + 1)) And Int32.MinValue) >> 31)
Return (ExtensionKeys(h) = m)
End Function
End Class ' KeyValidator

''' <summary>
''' Loads the first readable file of the sorted list. Unreadable entries are set to Nothing and
''' counted in k so navigation skips them later. A list of one, or one with every entry failed,
''' opens without list navigation.
''' </summary>
Friend Shared Function OpenFromList(ByVal path As String, ByVal owner As PlaceWindowBase) As windowImageViewer
Dim picture As Image = Nothing
Dim viewer As windowImageViewer = Nothing
Dim i As Int32, k As Int32
' An empty collection is reported as ArgumentNullException instead of opening a viewer.
Dim files As SortedFastList(Of String) = Validator.CollectPaths(path) : If files Is Nothing Then Throw New ArgumentNullException
files.Sort()
Try
Dim items As String() = files._items, count As Int32 = files.Count
Do
Try
path = items(i) : picture = FileHelper.qI(path) : Exit Do
Catch ex As Exception
' An exception is swallowed and the next entry tried only when API.eR returns True for it and
' entries remain; otherwise it propagates, and the Finally below disposes nothing since no picture
' exists yet.
If Not API.eR(ex) OrElse i >= count Then Throw
items(i) = Nothing : i += 1 : k += 1
End Try
Loop
If count = 1 OrElse k = count Then
viewer = New windowImageViewer(path, picture, owner._left, owner._top, owner._width, owner._height)
Else
viewer = New windowImageViewer(path, picture, files, i, k, owner._left, owner._top, owner._width, owner._height)
End If
Finally
' The picture is disposed only if no viewer took ownership of it, for example when the constructor
' throws.
If viewer Is Nothing AndAlso picture IsNot Nothing Then picture.Dispose()
End Try
Return viewer
End Function

''' <summary>
''' Opens a single file without list navigation; the Finally disposes the image if building the
''' viewer fails.
''' </summary>
Friend Shared Function OpenFile(ByVal path As String, ByVal owner As PlaceWindowBase) As windowImageViewer
Dim picture As Image = Nothing, viewer As windowImageViewer = Nothing
Try
picture = FileHelper.rI(path)
viewer = New windowImageViewer(path, picture, owner._left, owner._top, owner._width, owner._height)
Finally
If viewer Is Nothing AndAlso picture IsNot Nothing Then picture.Dispose()
End Try
Return viewer
End Function

''' <summary>
''' Sets the zoom limits from the image size, fits the image to the monitor's work area, then either
''' centers a window around it or maximizes. The window is sized and placed only on the first pass,
''' so a later call from Navigate keeps the user's window and only refits the image.
''' </summary>
Private Sub LoadImage(ByVal path As String, ByVal picture As Image, ByVal monitor As SystemMonitor.ScreenLayout.MonitorRect)
Dim sized As Boolean, wasMaximized As Boolean, clamped As Boolean, maximize As Boolean
_sourceImage = picture
_info = CType(_sourceImage.Tag, ImageInfo)
' For a 2000 by 1000 image, _minScale is max(0.05, 0.1) = 0.1, shrinking to 200 by 100 at most,
' and _maxScale is min(1.5, 3) = 1.5, growing to 3000 by 1500. An image under 100 pixels on either
' side gets both limits at 1; one over 3000 on either side gets _maxScale 1.
If BaseStep > _info.Width OrElse BaseStep > _info.Height Then
_minScale = 1
Else
_minScale = Math.Max(BaseStep / _info.Width, BaseStep / _info.Height)
If MaxDimension >= _info.Width AndAlso MaxDimension >= _info.Height Then GoTo SetMaxScale
End If
_maxScale = 1 : GoTo LimitsReady
SetMaxScale:
_maxScale = Math.Min(MaxDimension / _info.Width, MaxDimension / _info.Height)

LimitsReady:
' A full-size copy of the source is kept in _baseImage only when zoom is possible; it serves as
' the scale-1 display bitmap while the source is kept for resizing and copying.
If _maxScale <> 1 OrElse _minScale <> 1 Then
_baseImage = ImageTransforms.ResizeImage(_sourceImage, _info.Width, _info.Height)
_scalable = True
Else
_scalable = False
End If
_zoomEnabled = _scalable
Dim maxWidth As Int32, maxHeight As Int32, windowWidth As Int32, windowHeight As Int32
Dim borderWidth As Int32, borderHeight As Int32
' The border sizes are the window size minus the client size, so window size = scaled image +
' border.
With ClientSize : borderWidth = (Me.Width - .Width) : borderHeight = (Me.Height - .Height)
End With
If WindowState <> FormWindowState.Maximized Then GoTo Restored
wasMaximized = True : maximize = True
UseFullArea:
' When maximized the image may use the full work width and a height of work height minus border
' height plus twice the border width.
maxWidth = monitor.WorkWidth : maxHeight = (monitor.WorkHeight - borderHeight + (borderWidth << 1)) : GoTo FitImage
Restored:
maxWidth = (monitor.WorkWidth - borderWidth) : maxHeight = (monitor.WorkHeight - borderHeight)
FitImage:
Do
' Fits while keeping the aspect ratio: 4000 by 2000 into 1900 by 1000 gives height 2000*1900\4000
' = 950, which fits, so 1900 by 950 at scale 0.475. If the height overflowed, the height would be
' fixed instead and the width derived.
If _info.Width > maxWidth OrElse _info.Height > maxHeight Then
_scaledHeight = (_info.Height * maxWidth \ _info.Width)
If _scaledHeight > maxHeight Then
_scaledHeight = maxHeight : _scaledWidth = (_info.Width * maxHeight \ _info.Height)
Else
_scaledWidth = maxWidth
End If
' A fitted scale outside the zoom limits is clamped and the size recomputed from it; clamped then
' tells the sizing step below to maximize.
_scale = (CDbl(_scaledWidth) / _info.Width) : If Not (_scale > _maxScale) Then GoTo CheckMinScale
_scale = _maxScale
ApplyScale:
_scaledWidth = CInt(_info.Width * _scale) : _scaledHeight = CInt(_info.Height * _scale)
clamped = True : GoTo ScaleReady
CheckMinScale:
If Not (_scale < _minScale) Then GoTo ScaleReady
_scale = _minScale : GoTo ApplyScale
End If
' An image that already fits is shown at its own size.
_scaledWidth = _info.Width : _scaledHeight = _info.Height : _scale = 1

ScaleReady:
_requestedScale = _scale
' _requestedScale starts equal to _scale so that no rescale counts as pending.
If sized OrElse (_initialized AndAlso maximize) Then GoTo ShowImage
sized = True
windowWidth = _scaledWidth + borderWidth : windowHeight = _scaledHeight + borderHeight
' (w << 3) \ max < 8 holds exactly when w < max, so the window is centered if it stays under the
' fitting limit in at least one dimension.
If (windowWidth << 3) \ maxWidth < 8 OrElse (windowHeight << 3) \ maxHeight < 8 Then GoTo CenterWindow
If clamped Then Exit Do
' A downscaled image that fills the limit is fitted once more against the maximized area; the
' second pass always goes to ShowImage because sized is already set.
If _scale < 1 Then
If maximize Then Continue Do
maximize = True : GoTo UseFullArea
End If
Exit Do
Loop
' Clamped images and those filling the area exactly become maximized instead of being placed.
maximize = True : GoTo ShowImage
CenterWindow:
SetBoundsCore(monitor.WorkLeft + ((monitor.WorkWidth - windowWidth) >> 1), monitor.WorkTop +
              ((monitor.WorkHeight - windowHeight) >> 1), windowWidth, windowHeight, BoundsSpecified.All)
ShowImage:
' Offsets are recomputed for the new scaled size before any paint.
UpdateBounds()
_displayName = NameHelper.ZGM(path)
If _scale <> 1 Then
_displayImage = ImageTransforms.ResizeImage(_sourceImage, _scaledWidth, _scaledHeight) : UpdateScaledTitle()
Else
' At scale 1 the display bitmap is shared with _baseImage or _sourceImage, which is why disposal
' code compares references before disposing it.
If _scalable Then _displayImage = _baseImage Else _displayImage = _sourceImage
UpdatePlainTitle()
End If
' The window state is changed only after the display image and title are ready.
If maximize AndAlso Not wasMaximized Then WindowState = FormWindowState.Maximized
End Sub

''' <summary>
''' Blur is enabled as soon as the handle exists and only in full-screen configuration.
''' </summary>
Protected Overrides Sub CreateHandle()
MyBase.CreateHandle() : If AppConfig.IsFullScreen Then DesktopWindowManager.EnableBlur(Me._handle)
End Sub

Private Function ConfirmJumpToEnd() As Boolean
ConfirmJumpToEnd = (MsgBox(Localizer.Translate("Jump to the collection end?"), Localizer.LayoutStyle Or (MsgBoxStyle.YesNo Or
MsgBoxStyle.Question), Localizer.Translate("Jump?")) = MsgBoxResult.Yes)
' As on Windows, the viewer is active again when the question box closes, so the next key reaches it.
API.SetForegroundWindow(Handle)
End Function

Private Function ConfirmRewind() As Boolean
ConfirmRewind = (MsgBox(Localizer.Translate("Reached end of the collection. Rewind to the beginning?"),
Localizer.LayoutStyle Or (MsgBoxStyle.YesNo Or MsgBoxStyle.Question), Localizer.Translate("Rewind?")) =
MsgBoxResult.Yes)
API.SetForegroundWindow(Handle)
End Function

''' <summary>
''' Moves to the next or previous non-empty entry, wrapping around at either end after confirmation.
''' Entries that fail to load are set to Nothing and counted, and the loop goes on to the next.
''' Returning to the current index without finding another image leaves the viewer unchanged.
''' </summary>
Private Sub Navigate(Optional ByVal backward As Boolean = False)
Dim picture As Image = Nothing
Dim path As String
' count is the last index, so the end and the jump to the end stay inside the list.
Dim count As Int32 = _files.Count - 1, items As String() = _files._items, index As Int32 = _index
Do
' Going back from index 0 asks before jumping to the last entry; the jump bypasses the check
' against the current index.
If backward Then
If index > 0 Then index -= 1 : GoTo CheckIndex
If index <> 0 OrElse Not ConfirmJumpToEnd() Then GoTo Done
index = count : GoTo LoadEntry
End If
' Going forward from the last entry asks before rewinding to 0; a list of one entry just stops.
If index >= count Then GoTo AtEnd
index += 1
CheckIndex:
' Reaching _index again means every other entry was empty, so the current image stays.
If index <> _index Then GoTo LoadEntry
Return
AtEnd:
If index = 0 OrElse Not ConfirmRewind() Then GoTo Done
index = 0
LoadEntry:
' An empty slot moves the search one more step in the same direction.
path = items(index) : If path Is Nothing Then Continue Do
Try
Try
picture = FileHelper.rI(path)
Catch ex As Exception
If API.eR(ex) Then _failedCount += 1 : items(index) = Nothing : Continue Do
Throw
End Try
Try
StopTimer() : ReleaseImages()
Finally
' The fields are cleared even if the release throws, so no disposed image is drawn.
_displayImage = Nothing : _baseImage = Nothing : _sourceImage = Nothing
End Try
Dim monitorName As String = Nothing
LoadImage(path, picture, SystemMonitor.CurrentLayout.FindMonitorByRect(Me.Left, Me.Top, Me.Width, Me.Height, monitorName))
Finally
' The new picture is disposed only if LoadImage did not keep it as the source.
If picture IsNot Nothing AndAlso picture IsNot _sourceImage Then picture.Dispose()
End Try
Exit Do
Loop
' _index changes only after a successful load, so a failed walk leaves it on the shown image.
Me.Invalidate(False) : _index = index
If SystemMonitor.OsVersionIndex > 2 Then ShellLauncher.taskbar.SetProgressValue(Me._handle, CULng(index), CULng(_lastIndex))
Done:
End Sub

''' <summary>
''' Fills the localized format; ~p shows the scale as a percent rounded to two places, so 0.475
''' gives 47.5.
''' </summary>
Private Sub UpdateScaledTitle()
_titleText = _scaledTitleFormat.Replace("~n", _displayName).
             Replace("~p", Math.Round(100 * _scale, 2).ToString()).
             Replace("~w", _scaledWidth.ToString()).Replace("~h", _scaledHeight.ToString()).
             Replace("~ow", _info.Width.ToString()).Replace("~oh", _info.Height.ToString())
Text = _titleText
End Sub

Private Sub UpdatePlainTitle()
_titleText = _plainTitleFormat.Replace("~n", _displayName).Replace("~w", _info.Width.ToString()).
             Replace("~h", _info.Height.ToString())
Text = _titleText
End Sub

''' <summary>
''' _rescaling is set before the thread starts so that RequestScale does not start a second worker
''' meanwhile.
''' </summary>
<MethodImpl(MethodImplOptions.NoInlining)>
Private Sub StartRescaleThread()
_rescaling = True
Dim worker As New InvokerThread(New MethodInvoker(AddressOf RescaleWorker))
_rescaleThread = worker : worker.Start(ThreadPriority.Lowest)
End Sub

''' <summary>
''' Records a requested scale and shows a rescaling title. Asking for the scale already shown
''' cancels the pending change by restoring the last title. A new worker starts only when none is
''' rescaling and _rescaleThread is empty; the same step empties the pending slot.
''' </summary>
Private Sub RequestScale(ByVal v As Double)
If _requestedScale <> v Then
If v = _scale Then
_requestedScale = v : Text = _titleText
Else
_requestedScale = v
Text = _rescalingTitleFormat.Replace("~n", _displayName).Replace("~p", Math.Round(100 * v, 2).ToString())
If Not _rescaling AndAlso Interlocked.CompareExchange(Of InvokerThread)(_rescaleThread,
Interlocked.Exchange(Of InvokerThread)(_pendingThread, Nothing), Nothing) Is Nothing Then StartRescaleThread()
End If
End If
End Sub

''' <summary>
''' Adds the step to the pending scale, not the shown one, so repeated keys or wheel notches add up
''' before the worker runs; the result is clamped to the zoom limits.
''' </summary>
Private Sub ZoomBy(ByVal v As Double)
v += _requestedScale
If v < _minScale Then v = _minScale Else If v >= _maxScale Then v = _maxScale
RequestScale(v)
End Sub

''' <summary>
''' For each axis the drawn offset and its target range over [client - image, 0] when the image is
''' larger, so a 1200-pixel image in an 800-pixel client gives -400 to 0. A smaller image is
''' centered and pinned with min = max, and an equal one sits at 0.
''' </summary>
Private Sub UpdateBounds()
Dim size As Int32 = _clientWidth
If size = _scaledWidth Then
_offsetX = 0 : _targetX = 0 : _maxOffsetX = 0 : _minOffsetX = 0
ElseIf size > _scaledWidth Then
_offsetX = ((size - _scaledWidth) >> 1) : _targetX = _offsetX : _maxOffsetX = _offsetX : _minOffsetX = _offsetX
Else
_minOffsetX = size - _scaledWidth : _maxOffsetX = 0
If _offsetX > _maxOffsetX Then
_offsetX = _maxOffsetX
ElseIf _offsetX < _minOffsetX Then
_offsetX = _minOffsetX
End If
If _targetX > _maxOffsetX Then
_targetX = _maxOffsetX
ElseIf _targetX < _minOffsetX Then
_targetX = _minOffsetX
End If
End If
size = _clientHeight
If size = _scaledHeight Then
_offsetY = 0 : _targetY = 0 : _maxOffsetY = 0 : _minOffsetY = 0
ElseIf size > _scaledHeight Then
_offsetY = ((size - _scaledHeight) >> 1) : _targetY = _offsetY : _maxOffsetY = _offsetY : _minOffsetY = _offsetY
Else
_minOffsetY = size - _scaledHeight : _maxOffsetY = 0
If _offsetY > _maxOffsetY Then
_offsetY = _maxOffsetY
ElseIf _offsetY < _minOffsetY Then
_offsetY = _minOffsetY
End If
If _targetY > _maxOffsetY Then
_targetY = _maxOffsetY
ElseIf _targetY < _minOffsetY Then
_targetY = _minOffsetY
End If
End If
End Sub

''' <summary>
''' Client size is cached because UpdateBounds, ToggleZoom and ApplyRescale read these fields.
''' </summary>
Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
MyBase.OnSizeChanged(e)
With ClientSize : _clientWidth = .Width : _clientHeight = .Height
End With : UpdateBounds()
End Sub

''' <summary>
''' Runs on the UI thread through Invoke from the worker. A result whose scale no longer matches the
''' request is ignored, and the worker then disposes it. Otherwise the bitmap is swapped in and the
''' offsets are rescaled so the same image point stays at the client center.
''' </summary>
Private Sub ApplyRescale(ByVal k As Object)
Dim job As RescaleState = CType(k, RescaleState)
If job.Scale = _requestedScale Then
_scale = _requestedScale
' The old bitmap is disposed unless it is the shared _baseImage.
If _displayImage IsNot _baseImage Then _displayImage.Dispose()
_displayImage = job.Bitmap
Dim size As Int32, oldHeight As Int32, oldWidth As Int32
Dim oldMaxX As Int32 = _maxOffsetX, oldMaxY As Int32 = _maxOffsetY
oldWidth = _scaledWidth : oldHeight = _scaledHeight
_scaledWidth = job.ScaledWidth : _scaledHeight = job.ScaledHeight
size = _clientWidth
If size = _scaledWidth Then
_offsetX = 0 : _targetX = 0 : _maxOffsetX = 0 : _minOffsetX = 0
ElseIf size > _scaledWidth Then
_offsetX = ((size - _scaledWidth) >> 1) : _targetX = _offsetX : _maxOffsetX = _offsetX : _minOffsetX = _offsetX
Else
_minOffsetX = size - _scaledWidth : _maxOffsetX = 0
' With the new max at 0 this is -client * (new - old); doubled terms keep half-pixel accuracy.
' Client 800, old width 1000, offset -100 (center at image x 500), new width 2000: (-100*2000*2 -
' 800000) \ 2000 = -600, and 400 + 600 = 1000 = 500 * 2.
size = (-size * (_scaledWidth - oldWidth) - ((oldWidth * _maxOffsetX) << 1))
_offsetX = ((((_offsetX + oldMaxX) * _scaledWidth) << 1) + size) \ (oldWidth << 1)
If _offsetX > _maxOffsetX Then
_offsetX = _maxOffsetX
ElseIf _offsetX < _minOffsetX Then
_offsetX = _minOffsetX
End If
_targetX = ((((_targetX + oldMaxX) * _scaledWidth) << 1) + size) \ (oldWidth << 1)
If _targetX > _maxOffsetX Then
_targetX = _maxOffsetX
ElseIf _targetX < _minOffsetX Then
_targetX = _minOffsetX
End If
End If
size = _clientHeight
If size = _scaledHeight Then
_offsetY = 0 : _targetY = 0 : _maxOffsetY = 0 : _minOffsetY = 0
ElseIf size > _scaledHeight Then
_offsetY = ((size - _scaledHeight) >> 1) : _targetY = _offsetY : _maxOffsetY = _offsetY : _minOffsetY = _offsetY
Else
_minOffsetY = size - _scaledHeight : _maxOffsetY = 0
size = (-size * (_scaledHeight - oldHeight) - ((oldHeight * _maxOffsetY) << 1))
_offsetY = ((((_offsetY + oldMaxY) * _scaledHeight) << 1) + size) \ (oldHeight << 1)
If _offsetY > _maxOffsetY Then
_offsetY = _maxOffsetY
ElseIf _offsetY < _minOffsetY Then
_offsetY = _minOffsetY
End If
_targetY = ((((_targetY + oldMaxY) * _scaledHeight) << 1) + size) \ (oldHeight << 1)
If _targetY > _maxOffsetY Then
_targetY = _maxOffsetY
ElseIf _targetY < _minOffsetY Then
_targetY = _minOffsetY
End If
End If
' A display bitmap equal to _baseImage means scale 1, so the plain title is shown.
Me.Invalidate(False) : If _displayImage Is _baseImage Then UpdatePlainTitle() Else UpdateScaledTitle()
End If
End Sub

''' <summary>
''' Background loop that renders pending scale changes. Each cycle waits 150 ms and starts over if
''' the request changed meanwhile, so a burst of zoom steps costs one resize. After applying a
''' result it polls every 100 ms for about 3 seconds and restarts if a new request appears, so one
''' thread serves several zooms.
''' </summary>
Private Sub RescaleWorker()
Dim job As New RescaleState
Restart:
Do
job.Scale = _requestedScale : Thread.Sleep(150)
If _state = 2 Then
' Work continues only while _state is 2; any other value ends the thread.
If job.Scale <> _requestedScale Then Continue Do
Dim idleTicks As Int32
If job.Scale <> _scale Then
If job.Scale <> 1 Then
job.ScaledWidth = CInt(_info.Width * job.Scale) : job.ScaledHeight = CInt(_info.Height * job.Scale)
' A scale that rounds back to the original size uses _baseImage instead of a new bitmap.
If job.ScaledWidth = _info.Width AndAlso job.ScaledHeight = _info.Height Then GoTo UseBaseImage
Try
job.Bitmap = ImageTransforms.ResizeImage(_sourceImage, job.ScaledWidth, job.ScaledHeight)
' Continue Do passes through the Finally, which disposes the unused bitmap.
If job.Scale <> _requestedScale Then Continue Do
Invoke(_applyRescale, New Object() {job})
Finally
' After Invoke, a bitmap that ApplyRescale did not adopt is disposed here.
If job.Bitmap IsNot Nothing AndAlso job.Bitmap IsNot _displayImage Then job.Bitmap.Dispose()
End Try
GoTo Idle
End If
job.ScaledWidth = _info.Width : job.ScaledHeight = _info.Height
UseBaseImage:
job.Bitmap = _baseImage
Invoke(_applyRescale, New Object() {job})
End If
Idle:
idleTicks = 30
Do
Thread.Sleep(BaseStep)
If _state <> 2 Then Exit Do
If _scale <> _requestedScale Then GoTo Restart
If idleTicks <= 0 Then Exit Do
idleTicks -= 1
Loop
End If
' Clears _rescaling and moves this worker's registration into _pendingThread, so the slot is empty
' for RequestScale.
_rescaling = False : _pendingThread = Interlocked.Exchange(Of InvokerThread)(_rescaleThread, Nothing)
' The loop runs again only while _state is 2, a request is still outstanding, the pending slot
' came back empty and a worker has been registered in _rescaleThread since the exchange.
If _state <> 2 OrElse _scale = _requestedScale OrElse _pendingThread IsNot Nothing OrElse _rescaleThread Is Nothing Then Exit Do
_rescaling = True
Loop
_pendingThread = Nothing
End Sub

''' <summary>
''' Double-click toggles between actual size and fit to client. Client 1000 by 700 and image 2000 by
''' 1000 give min(0.5, 0.7) = 0.5; this fit value is not clamped to the zoom limits.
''' </summary>
Private Sub ToggleZoom()
_mouseDown = False
If _requestedScale <> 1 Then
RequestScale(1)
ElseIf _minScale <> 1 Then
RequestScale(Math.Min(CDbl(_clientWidth) / _info.Width, CDbl(_clientHeight) / _info.Height))
End If
End Sub

''' <summary>
''' Groups messages by msg &gt;&gt; 7: group 0 holds 0 to 127, group 2 holds 256 to 383, group 4
''' holds 512 to 639. Messages handled here return early, so the base handler never sees them; all
''' others reach MyBase.WndProc.
''' </summary>
Protected Overrides Sub WndProc(ByRef m As Message)
Dim msg As Int32 = m.Msg
Select Case (msg >> 7)
Case 0
If msg = 20 Then m.Result = AppConfig.ProcAddress3 : Return ' WM_ERASEBKGND
Case 2
If msg = 275 Then ' WM_TIMER
' Timer messages for other timer ids go to DefWndProc instead of the base WndProc.
If m.WParam = _timer Then OnTimerTick() : Return
MyBase.DefWndProc(m) : Return
End If
Case 4
Select Case msg
Case 512 ' WM_MOUSEMOVE
If _selecting Then
' While selecting, moves are sampled only when API.hTs of the last sample tick exceeds
' _moveInterval, thinning the stroke points.
If API.hTs(_lastMoveTick) > _moveInterval Then ExtendSelection(m.LParam)
Else
If Not _mouseDown Then Return
' Horizontal dragging also covers the vertical axis when both can scroll; axis 1 is used only for
' vertical scrolling alone.
If _minOffsetX <> 0 Then
DragMove(m.LParam, 0)
ElseIf _minOffsetY <> 0 Then
DragMove(m.LParam, 1)
End If
End If
Return
Case 513 ' WM_LBUTTONDOWN
OnLeftButtonDown(m.WParam, m.LParam) : Return
Case 514 ' WM_LBUTTONUP
If Not _mouseDown Then Return
_mouseDown = False
If _selecting Then
EndSelection()
ElseIf _minOffsetX <> 0 Then
DragRelease(m.LParam, 0)
ElseIf _minOffsetY <> 0 Then
DragRelease(m.LParam, 1)
End If
Return
Case 515 ' WM_LBUTTONDBLCLK
' No zoom toggling while selecting or when the image has no zoom range.
If Not _zoomEnabled Then Return
ToggleZoom()
Return
Case 522 ' WM_MOUSEWHEEL
OnMouseWheelMessage(m.WParam) : Return
End Select
End Select
MyBase.WndProc(m)
End Sub

<MethodImpl(MethodImplOptions.NoInlining)>
Private Sub PaintSelection(ByVal e As Graphics)
With e : .CompositingMode = Drawing2D.CompositingMode.SourceOver
.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighSpeed
.FillPath(_selectionBrush, _selectionPath)
End With
End Sub

''' <summary>
''' SourceCopy draws only the clipped region of the display bitmap shifted by the offsets; the
''' selection overlay appears only after more than 3 stroke points or a circle with radius over 4.
''' </summary>
Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
With e.Graphics : .CompositingMode = CompositingMode.SourceCopy
Dim r As Rectangle = (e.ClipRectangle)
.DrawImage(_displayImage, r, New Rectangle(r.X - _offsetX, r.Y - _offsetY, r.Width, r.Height),
GraphicsUnit.Pixel) : If _selecting AndAlso _strokeLength > 3 Then PaintSelection(e.Graphics)
End With
End Sub

''' <summary>
''' Empty because OnPaint covers the client area.
''' </summary>
Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
End Sub

''' <summary>
''' The point list is created once and reused; each stroke starts with the press point.
''' </summary>
Private Sub BeginFreehand()
_circleMode = False
If Not _hasPoints Then _hasPoints = True : _selectionPoints = New ShiftList(Of Drawing.Point)
_selectionPoints.Add(New Point(_mouseX, _mouseY)) : _pointCount = 1 : _strokeLength = 1
End Sub

''' <summary>
''' Zoom is off during a selection, and the scroll timer stops so the image stays still under the
''' stroke.
''' </summary>
Private Sub BeginSelection()
If Not _hasSelectionResources Then _hasSelectionResources = True : _selectionBrush = New SolidBrush(GraphicsResources.OverlayColor)
_zoomEnabled = False : _selecting = True : _selectionPath = New GraphicsPath
_lastMoveTick = API.GetTickCount() : _moveInterval = 25UI : StopTimer()
End Sub

''' <summary>
''' Uses the key flags and wheel delta of WM_MOUSEWHEEL. With Ctrl (flag 8), one 120-unit notch
''' zooms by 0.005. Otherwise the wheel scrolls vertically by delta &gt;&gt; 4, 7 pixels up or 8
''' down per notch. Shift (flag 4) or a vertically fixed image scrolls horizontally.
''' </summary>
Private Sub OnMouseWheelMessage(ByVal m As IntPtr)
Dim point As New API.ClientPoint : point.v = m
Dim keys As Int16 = point.a
If _zoomEnabled AndAlso (keys And 8) <> 0 Then
ZoomBy(point.b / 24000)
ElseIf Not _mouseDown Then
If _minOffsetY <> 0 Then
If (keys And 4) <> 0 Then
If _minOffsetX = 0 Then GoTo Done
GoTo ScrollHorizontally
End If
ScrollToY(_targetY + (point.b >> 4))
GoTo Done
End If
If _minOffsetX = 0 Then GoTo Done
ScrollHorizontally:
ScrollToX(_targetX + (point.b >> 4))
End If
Done:
End Sub

''' <summary>
''' The image follows the pointer: each move shifts the target by the change since the last sample,
''' and the anchor moves on only when the change is nonzero.
''' </summary>
Private Sub DragMove(ByVal m As IntPtr, ByVal axis As Int32)
Dim point As New API.ClientPoint : point.v = m
Dim delta As Int32
If axis = 0 Then
axis = point.a : delta = (axis - _dragX)
If delta <> 0 Then ScrollToX(_targetX + delta) : _dragX = axis
If _minOffsetY = 0 Then GoTo Done
End If
axis = point.b : delta = (axis - _dragY)
If delta <> 0 Then ScrollToY(_targetY + delta) : _dragY = axis
Done:
End Sub

''' <summary>
''' On release the image is thrown further by twice the whole drag, from the current drawn offset.
''' Pressed at x 300 and released at x 340 gives axis -80, so the target becomes offset + 80.
''' </summary>
Private Sub DragRelease(ByVal m As IntPtr, ByVal axis As Int32)
Dim point As New API.ClientPoint : point.v = m
If axis = 0 Then
axis = point.a
If axis <> _mouseX Then
axis = (_mouseX - axis) << 1
If axis <> 0 Then ScrollToX(_offsetX - axis)
End If
If _minOffsetY = 0 Then GoTo Done
End If
axis = point.b
If axis <> _mouseY Then
axis = (_mouseY - axis) << 1
If axis <> 0 Then ScrollToY(_offsetY - axis)
End If
Done:
End Sub

''' <summary>
''' Selection starts only when no rescale is pending and bit 32 of AppConfig.RetryAttempts is clear.
''' Shift starts a freehand stroke, Ctrl a circle, and Shift wins if both are held. Otherwise the
''' press starts a drag, and aligning the targets with the drawn offsets stops any running scroll.
''' </summary>
Private Sub OnLeftButtonDown(ByVal wParam As IntPtr, ByVal lParam As IntPtr)
Dim point As New API.ClientPoint : point.v = lParam : _mouseX = point.a : _mouseY = point.b : _mouseDown = True
If _scale = _requestedScale AndAlso ((AppConfig.RetryAttempts And 32) <> 32) Then
point.v = wParam
Dim keys As Int16 = point.a
If (keys And 4) <> 0 Then
BeginFreehand()
Else
If (keys And 8) = 0 Then GoTo StartDrag
_circleMode = True
End If
BeginSelection()
Return
End If
StartDrag:
_targetX = _offsetX : _targetY = _offsetY : _dragX = _mouseX : _dragY = _mouseY
End Sub

''' <summary>
''' A circle is centered on the press point with its radius reaching the pointer; only a squared
''' distance over 16 (radius over 4) makes a circle, and _strokeLength 4 or 0 shows or hides it. A
''' freehand stroke adds the pointer as a point, and the path is rebuilt once more than 3 points
''' exist.
''' </summary>
Private Sub ExtendSelection(ByVal m As IntPtr)
Dim point As New API.ClientPoint : point.v = m
Dim path As Drawing2D.GraphicsPath
Dim startX As Int32, startY As Int32
Dim x As Int32 = point.a, y As Int32 = point.b
startX = _mouseX : startY = _mouseY
Dim diameter As Single, radius As Single
If _circleMode Then
startX = _mouseX : startY = _mouseY : x = startX - x : y = startY - y : x = x * x + y * y
If x > 16 Then
radius = CSng(Math.Sqrt(x))
diameter = radius * 2
path = _selectionPath : path.Reset() : path.AddEllipse(startX - radius, startY - radius, diameter, diameter)
_strokeLength = 4 : GoTo Redraw
End If
_strokeLength = 0 : GoTo Done
End If

startX -= x : startY -= y
' Moves over 80 squared pixels (about 9 pixels) keep sampling every 25 ms; shorter moves slow it
' to 100 ms.
If (startX * startX + startY * startY) > 80 Then _moveInterval = 25UI Else _moveInterval = 100UI
_selectionPoints.Add(New Point(x, y)) : _mouseX = x : _mouseY = y : _pointCount += 1 : _strokeLength += 1
If _pointCount <= 3 Then GoTo Done
path = _selectionPath : path.Reset() : path.AddCurve(_selectionPoints.ToArray())

Redraw:
Me.Invalidate(False)

Done:
_lastMoveTick = API.GetTickCount()
End Sub

''' <summary>
''' Ends the stroke, restores zoom as the image allows, and copies a long enough selection.
''' </summary>
Private Sub EndSelection()
Try
_selecting = False : _zoomEnabled = _scalable
' Copies only a stroke longer than 3; the Finally disposes the path either way.
If _strokeLength > 3 Then CopySelection()
Finally
_selectionPath.Dispose() : _selectionPath = Nothing
End Try
Me.Invalidate(False)
' Circle mode never adds points, so the list is cleared only after freehand strokes.
If Not _circleMode Then _selectionPoints.Clear()
End Sub

''' <summary>
''' Left and Right scroll by 100 pixels, and at the edge already reached, or when the image cannot
''' scroll sideways, they switch to the previous or next file. Navigation keys are ignored during a
''' drag and, without a list, do nothing.
''' </summary>
Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
Select Case (e.KeyData And Keys.KeyCode)
Case Keys.Left
If Not _mouseDown Then
If _targetX = _maxOffsetX Then
If _hasList Then Navigate(True)
ElseIf _minOffsetX <> _maxOffsetX Then
ScrollToX(_targetX + BaseStep)
End If
End If
Case Keys.Right
If Not _mouseDown Then
If _targetX = _minOffsetX Then
If _hasList Then Navigate(False)
ElseIf _minOffsetX <> _maxOffsetX Then
ScrollToX(_targetX - BaseStep)
End If
End If
Case Keys.Up
If Not _mouseDown AndAlso _minOffsetY <> 0 Then ScrollToY(_targetY + BaseStep)
Case Keys.Down
If Not _mouseDown AndAlso _minOffsetY <> 0 Then ScrollToY(_targetY - BaseStep)
Case Keys.Escape
Me.Close()
Case Keys.OemMinus
If _zoomEnabled Then ZoomBy(-0.05)
Case Keys.Oemplus
If _zoomEnabled Then ZoomBy(0.05)
Case Keys.D0, Keys.NumPad0
If _zoomEnabled Then RequestScale(1)
Case Keys.Back
If Not _mouseDown AndAlso _hasList Then Navigate(True)
Case Keys.Space
If Not _mouseDown AndAlso _hasList Then Navigate(False)
Case Else
MyBase.OnKeyDown(e)
End Select
End Sub

Private Sub StopTimer()
' Exchange ensures a timer is killed once even if StopTimer runs twice.
Dim timer As IntPtr = Interlocked.Exchange(_timer, IntPtr.Zero)
If timer <> IntPtr.Zero Then API.KillTimer(Me._handle, timer)
End Sub

''' <summary>
''' Eases each offset toward its target by 1/16 of the gap plus 1: offset 0 with target -160 steps
''' by 11 to -11. The timer stops once neither axis moves.
''' </summary>
Private Sub OnTimerTick()
Dim moved As Boolean
Dim current As Int32, target As Int32 = _targetX
current = _offsetX
If current <> target Then
If current > target Then current -= (((current - target) >> 4) + 1) Else current += (((target - current) >> 4) + 1)
_offsetX = current : moved = True
End If
target = _targetY : current = _offsetY
If current <> target Then
If current > target Then current -= (((current - target) >> 4) + 1) Else current += (((target - current) >> 4) + 1)
_offsetY = current
ElseIf Not moved Then
StopTimer() : Return
End If
Me.Invalidate(False)
End Sub

''' <summary>
''' The returned id is stored in _timer, which WndProc compares against WParam and StopTimer kills.
''' </summary>
Private Sub StartTimer()
_timer = API.SetTimer(Me._handle, _timer, 15UI, 1)
End Sub

''' <summary>
''' Clamps the target into the scroll range, returns if the target is unchanged, and starts the
''' timer only if none is running.
''' </summary>
Private Sub ScrollToY(ByVal y As Int32)
If y > _maxOffsetY Then
If _targetY = _maxOffsetY Then Exit Sub
_targetY = _maxOffsetY
ElseIf y < _minOffsetY Then
If _targetY = _minOffsetY Then Exit Sub
_targetY = _minOffsetY
Else
If _targetY = y Then Exit Sub
_targetY = y
End If
If _timer = IntPtr.Zero Then StartTimer()
End Sub

Private Sub ScrollToX(ByVal x As Int32)
If x > _maxOffsetX Then
If _targetX = _maxOffsetX Then Exit Sub
_targetX = _maxOffsetX
ElseIf x < _minOffsetX Then
If _targetX = _minOffsetX Then Exit Sub
_targetX = _minOffsetX
Else
If _targetX = x Then Exit Sub
_targetX = x
End If
If _timer = IntPtr.Zero Then StartTimer()
End Sub

''' <summary>
''' Maps the selection from client to source pixels and copies that part of the source, masked by
''' the shape, to the clipboard. The path is transformed in place, which EndSelection tolerates
''' because it disposes it next.
''' </summary>
Private Sub CopySelection()
Dim bounds As RectangleF
Dim path As Drawing2D.GraphicsPath = _selectionPath
Dim mx As New Matrix()
Try
' The translation is applied first, then the scale: at scale 0.5 and offset -100, client x 300
' becomes 400 and then 800 in the source.
mx.Translate(CSng(-_offsetX), CSng(-_offsetY), Drawing2D.MatrixOrder.Prepend)
Dim factor As Single = CSng(1 / _scale) : mx.Scale(factor, factor, Drawing2D.MatrixOrder.Append)
path.Transform(mx)
Finally
mx.Dispose()
End Try

bounds = path.GetBounds()
If bounds.Width > 0 AndAlso bounds.Height > 0 Then
' Clipped to the image so a stroke reaching past the edges copies only real pixels.
bounds.Intersect(New RectangleF(0.0F, 0.0F, CSng(_info.Width), CSng(_info.Height)))
Dim w As Int32 = CInt(bounds.Width)
If w > 0 Then
Dim h As Int32 = CInt(bounds.Height)
If h > 0 Then
Dim maskBrush As Brush = GraphicsResources.BlackBrush
Using copy As Bitmap = ImageTransforms.CreateTaggedBitmap(w, h)
Using gr As Graphics = Graphics.FromImage(copy)
gr.CompositingMode = CompositingMode.SourceCopy
gr.CompositingQuality = CompositingQuality.HighQuality
gr.InterpolationMode = InterpolationMode.HighQualityBicubic
gr.PixelOffsetMode = PixelOffsetMode.None
gr.DrawImage(_sourceImage, 0.0F, 0.0F, bounds, GraphicsUnit.Pixel)
End Using

Using mask As New Bitmap(w, h, PixelFormat.Format32bppPArgb)
Using gr As Graphics = Graphics.FromImage(mask)
gr.CompositingMode = CompositingMode.SourceCopy
gr.CompositingQuality = CompositingQuality.HighQuality
gr.InterpolationMode = InterpolationMode.HighQualityBicubic
gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
gr.TranslateTransform(-bounds.X, -bounds.Y)
' The shared brush is locked while filling, serializing with other code that locks the same brush.
Monitor.Enter(maskBrush)
Try
gr.FillPath(maskBrush, path)
Finally
Monitor.Exit(maskBrush)
End Try
End Using

' The copied pixels and the anti-aliased shape mask go to MultiplyAlpha before the copy reaches
' the clipboard.
GraphicsHelpers.MultiplyAlpha(copy, mask, w, h)
End Using

ClipboardHelper.CopyImageOnUiThread(copy)
End Using
End If
End If
End If
End Sub

''' <summary>
''' Stops the rescale worker first, so it cannot draw from images being disposed. A worker found in
''' _rescaleThread or _pendingThread is stopped unless it is the calling thread. The fields are not
''' cleared here; callers set them to Nothing.
''' </summary>
Private Sub ReleaseImages()
Dim display As Image, baseImage As Image
If _rescaling Then
Dim worker As InvokerThread = Interlocked.Exchange(Of InvokerThread)(_rescaleThread, Nothing)
If worker Is Nothing OrElse worker.IsWorkerThreadCurrent() Then GoTo CheckPending

StopWorker:
worker.StopWorker()
GoTo Stopped

CheckPending:
worker = Interlocked.Exchange(Of InvokerThread)(_pendingThread, Nothing)
If worker IsNot Nothing AndAlso Not worker.IsWorkerThreadCurrent() Then GoTo StopWorker

Stopped:
_rescaling = False
End If

display = _displayImage : baseImage = _baseImage
' The display bitmap is disposed separately only when it is not the shared base copy.
If display IsNot Nothing AndAlso display IsNot baseImage Then display.Dispose()
If baseImage IsNot Nothing Then baseImage.Dispose()
display = _sourceImage : If display IsNot Nothing Then display.Dispose()
End Sub

Protected Overrides Sub OnShutdown()
StopTimer() : ReleaseImages()
If _hasSelectionResources Then
If _selectionPath IsNot Nothing Then _selectionPath.Dispose()
If _selectionBrush IsNot Nothing Then _selectionBrush.Dispose()
End If
' The fields are cleared only when Startup.CrashState is at most 1.
If Startup.CrashState <= 1 Then _displayImage = Nothing : _baseImage = Nothing : _sourceImage = Nothing : _selectionPath = Nothing : _selectionBrush = Nothing : _selectionPoints = Nothing
End Sub

#Region " Fields "
''' <summary>
''' Smallest side allowed when zooming out, key scroll step in pixels and worker poll interval in
''' milliseconds.
''' </summary>
Private Const BaseStep As Int32 = 100
''' <summary>
''' Largest width or height allowed when zooming in.
''' </summary>
Private Const MaxDimension As Int32 = 3000
Private _displayName As String, _titleText As String
Private _displayImage, _baseImage, _sourceImage As Image

Private _files As SortedFastList(Of String)
Private _initialized As Boolean, _zoomEnabled As Boolean, _selecting As Boolean, _circleMode As Boolean,
_mouseDown As Boolean, _rescaling As Boolean
Private _hasList As Boolean, _hasSelectionResources As Boolean
Private _hasPoints As Boolean, _scalable As Boolean, _moveInterval As UInt32
''' <summary>
''' _scale is the scale of the drawn bitmap; _requestedScale is the pending one, and they differ
''' while a rescale is outstanding.
''' </summary>
Private _scale As Double, _requestedScale As Double, _maxScale As Double
Private _minScale As Double

''' <summary>
''' _lastIndex feeds the taskbar progress maximum; _index is the entry currently shown.
''' </summary>
Private _lastIndex As Int32, _index As Int32
Private _failedCount As Int32
Private _dragX As Int32, _dragY As Int32
''' <summary>
''' _offsetX and _offsetY are where the image's top-left corner is drawn, _targetX and _targetY
''' where the timer is easing it, and the min and max fields bound both.
''' </summary>
Private _offsetX As Int32, _offsetY As Int32, _scaledWidth As Int32, _scaledHeight As Int32, _mouseX As Int32, _mouseY As Int32,
_pointCount As Int32, _strokeLength As Int32, _maxOffsetX As Int32, _maxOffsetY As Int32,
_targetX As Int32, _targetY As Int32, _clientWidth As Int32, _clientHeight As Int32, _minOffsetX As Int32, _minOffsetY As Int32

#Region " GDI "
Private _selectionPath As Drawing2D.GraphicsPath, _selectionPoints As ShiftList(Of Drawing.Point)
Private _lastMoveTick As UInt32, _rescaleThread As InvokerThread, _pendingThread As InvokerThread
Private _timer As IntPtr, _selectionBrush As Brush
#End Region
Private _info As ImageInfo
#End Region

''' <summary>
''' List navigation is enabled before LoadImage, and _initialized is set only after it, so the first
''' load sizes and places the window.
''' </summary>
Private Sub New(ByVal path As String, ByVal picture As Image, ByVal files As SortedFastList(Of String),
ByVal index As Int32, ByVal failed As Int32,
ByVal x As Int32, ByVal y As Int32, ByVal w As Int32, ByVal h As Int32)
Me._failedCount = failed : Me.InitializeViewer() : Me._files = files : Me._lastIndex = (files.Count - 1) : Me._index = index : Me._hasList = True
Dim monitorName As String = Nothing
Me.LoadImage(path, picture, SystemMonitor.CurrentLayout.FindMonitorByRect(x, y, w, h, monitorName)) : Me._initialized = True
End Sub

''' <summary>
''' Without a list, _hasList stays False and navigation keys do nothing.
''' </summary>
Private Sub New(ByVal path As String, ByVal picture As Image,
ByVal x As Int32, ByVal y As Int32, ByVal w As Int32, ByVal h As Int32)
Me.InitializeViewer()
Dim monitorName As String = Nothing
Me.LoadImage(path, picture, SystemMonitor.CurrentLayout.FindMonitorByRect(x, y, w, h, monitorName)) : Me._initialized = True
End Sub

''' <summary>
''' Painting is fully custom and double-buffered; full-screen mode adds transparent back color
''' support. The form is neither selectable nor a container, and manual start position keeps the
''' bounds LoadImage sets.
''' </summary>
Private Sub InitializeViewer()
With Me : .SetStyle(If(AppConfig.IsFullScreen,
          ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or
          ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer,
          ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
          ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer), True)
.SetStyle(ControlStyles.ContainerControl Or
          ControlStyles.Selectable, False) : End With
Me.MinimumSize = ScaledForm.ScaleSize(200, 200) : Me.StartPosition = FormStartPosition.Manual :
Me.Icon = TrayIconFactory.OrbitIcon : Me.AutoScaleMode = AutoScaleMode.None
End Sub

''' <summary>
''' Formats are translated once per viewer; ~n, ~p, ~w, ~h, ~ow and ~oh are replaced when titles are
''' built.
''' </summary>
Private _scaledTitleFormat As String = Localizer.Translate("~n - ~p% [~w:~h px] [~ow:~oh px]"),
        _plainTitleFormat As String = Localizer.Translate("~n - [~w:~h]"),
        _rescalingTitleFormat As String = Localizer.Translate("~n - Rescaling to ~p%...")
''' <summary>
''' Cached so each Invoke from the worker reuses one delegate.
''' </summary>
Private _applyRescale As New Action(Of Object)(AddressOf ApplyRescale)
End Class ' windowImageViewer
