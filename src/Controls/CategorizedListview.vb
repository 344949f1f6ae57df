' Draws a scrolling list of items grouped under category headers. The whole content is rendered
' once into an off-screen bitmap (canvas), and the visible slice is then copied to the window. D7
' lays out and repaints the full bitmap. Hover, selection and right-click changes repaint only the
' affected rows through RedrawItem or RedrawItems, and FindItemAt maps a pointer y to a row.
' Wheel, keys and drag only set targetOffset; a 15 ms window timer then moves scrollOffset toward
' it in ScrollStep, and BlitView draws each frame straight to the screen. canvasLock guards the
' canvas, and paintState tells OnPaint whether a full layout is due (0 or 2), done (1) or the
' control is disposed (-1).
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Namespace Controls
    Friend NotInheritable Partial Class CategorizedListview
        Inherits Control

        ''' <summary>
        ''' One row of the list. It is owned by the inner dictionary of its category in Categories
        ''' and is keyed there by an id that SelectedId, hoverId and hitId refer to.
        ''' </summary>
        Friend NotInheritable Class ListItem

            ''' <summary>
            ''' Hidden rows take no height in D7 or FindItemAt. Selected picks the row background in
            ''' DrawItem. A Kind of 0 means no badge and full-width text rectangles, while Kind 1 to
            ''' 4 each draw one badge bitmap. icon is disposed by ReleaseResources, so the list
            ''' takes over the image it is given.
            ''' </summary>
            Friend icon As Image, Selected As Boolean, Hidden As Boolean, Kind As Byte, Title As String, Subtitle As String, Info As String, Tag As Object

            ''' <summary>
            ''' Every argument is optional; an omitted Kind becomes 0, so the row shows no badge.
            ''' </summary>
            Public Sub New(Optional itemTitle As String = Nothing, Optional itemSubtitle As String = Nothing, Optional image As Image = Nothing, Optional itemKind As Byte = Nothing, Optional itemTag As Object = Nothing, Optional itemInfo As String = Nothing)
                Title = itemTitle
                Subtitle = itemSubtitle
                icon = image
                Kind = itemKind
                Tag = itemTag
                Info = itemInfo
            End Sub

        End Class
        ''' <summary>
        ''' Raised when a click or right-click lands outside every row while a row was selected, and
        ''' after RemoveSelected drops the selected row.
        ''' </summary>
        Friend Event SelectionCleared()
        ''' <summary>
        ''' Raised for the Delete key only; the control removes nothing itself, and the handler is
        ''' expected to call RemoveSelected.
        ''' </summary>
        Friend Event DeleteRequested()
        ''' <summary>
        ''' Carries screen coordinates read from GetCursorPos, not client coordinates.
        ''' </summary>
        Friend Event ContextMenuRequested(x As Int32, y As Int32)
        ''' <summary>
        ''' category is the key of the category dictionary and id the item's key inside it, as found
        ''' by the last FindItemAt.
        ''' </summary>
        Friend Event ItemSelected(category As String, id As Int32)
        ''' <summary>
        ''' Hidden until D7 finds the content taller than the view; its Value is a percentage, not
        ''' pixels.
        ''' </summary>
        Friend WithEvents VerticalBar As New ListScrollBar

        ''' <summary>
        ''' Under Mono the bar moves its thumb by ScrollWindow, which waits on the one X connection for
        ''' the NoExpose (or GraphicsExpose) of its copy; the place windows' UI threads read that
        ''' connection too and drop such an event, so the wait would never end. A drag, a Value set
        ''' from code and a press or hold on the track or arrows (each step raises Scroll first, then
        ''' sets Value; here the step's Value is set under the lock) hold Mono's Xlib lock, under which
        ''' those threads read, while the thumb moves.
        ''' </summary>
        Friend NotInheritable Class ListScrollBar : Inherits VScrollBar
            Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
                SyncLock TextBoxes.XlibLockedTarget.XlibLock : MyBase.OnMouseMove(e) : End SyncLock
            End Sub
            Protected Overrides Sub OnScroll(se As ScrollEventArgs)
                MyBase.OnScroll(se)
                SyncLock TextBoxes.XlibLockedTarget.XlibLock : Value = se.NewValue : End SyncLock
            End Sub
        End Class
        ''' <summary>
        ''' Badge bitmaps for Kind 1 to 4, created once in the constructor and drawn by DrawItem at
        ''' kindImageX.
        ''' </summary>
        Private kindImage4 As Image
        Private kindImage1 As Image
        Private kindImage3 As Image
        Private kindImage2 As Image
        Private smallFont As New Font(SystemMonitor.CaptionFontFamily, mDPI.ScaledFloat12, FontStyle.Regular, GraphicsUnit.Pixel)
        Private largeFont As New Font(SystemMonitor.CaptionFontFamily, mDPI.ScaledFloat14, FontStyle.Regular, GraphicsUnit.Pixel)
        ''' <summary>
        ''' Draws the horizontal rule across every category header; rebuilt with the brushes in
        ''' CreateBrushes.
        ''' </summary>
        Private linePen As Pen

        ''' <summary>
        ''' timerId is zero while no scroll timer runs; ScrollStep, DestroyHandle and
        ''' ReleaseResources swap it to zero before killing the timer. hitCategory is the category
        ''' key of the row last found by FindItemAt.
        ''' </summary>
        Private backgroundColor As Color, highlightBrush As Brush, highlightTextBrush As Brush, textBrush As Brush, grayTextBrush As Brush, headerTextBrush As Brush, backgroundBrush As Brush, fadeBrush As Brush, timerId As IntPtr, hitCategory As String

        ''' <summary>
        ''' Asks for a 15 ms timer on this window and keeps the returned id, which WndProc compares
        ''' with WParam. Callers start it only while timerId is zero, so at most one timer runs.
        ''' </summary>
        Private Sub StartScrollTimer()
            timerId = API.SetTimer(windowHandle, timerId, 15, 1)
        End Sub


        ''' <summary>
        ''' The handle is cached so that the timer calls and DestroyHandle can use it without going
        ''' through the Handle property.
        ''' </summary>
        Protected Overrides Sub CreateHandle()
            MyBase.CreateHandle()
            windowHandle = MyBase.Handle
        End Sub

        ''' <summary>
        ''' Starts at 1; Dispose swaps it to 0 so ReleaseResources runs at most once.
        ''' </summary>
        Private notDisposed As Int32 = 1

        ''' <summary>
        ''' Vertical positions here are canvas coordinates, with 0 at the top of the first header.
        ''' scrollOffset is the canvas y at the top of the view, targetOffset is where scrolling is
        ''' heading, and maxOffset is the largest scrollOffset. A row whose top is t is on screen
        ''' when visibleTop &lt;= t &lt;= visibleBottom. For example, with scrollOffset 100,
        ''' LayoutSpan 48 and viewHeight 300, tops 53 to 399 are visible. hoverId, SelectedId and
        ''' hitId hold -1 for none.
        ''' </summary>
        Private canScroll As Boolean, dragging As Boolean, hitItem As ListItem, hoverItem As ListItem, paintState As Int32, iconX As Int32, kindImageX As Int32, lastMouseY As Int32, mouseY As Int32, dragTarget As Int32, targetOffset As Int32, scrollOffset As Int32, maxOffset As Int32, itemWidth As Int32, contentHeight As Int32, contentTop As Int32, visibleTop As Int32, visibleBottom As Int32, viewHeight As Int32, hitId As Int32, hoverId As Int32, hoverTop As Int32, selectedTop As Int32, selectedBottom As Int32, hitTop As Int32, hitBottom As Int32, titleRect As Rectangle = Nothing, titleRectWithKind As Rectangle = Nothing, viewRect As Rectangle = Nothing, subtitleRect As Rectangle = Nothing, subtitleRectWithKind As Rectangle = Nothing, canvasImage As Image, selectedBackground As Image, hoverBackground As Image, selectedHoverBackground As Image, canvas As Graphics
        ''' <summary>
        ''' Maps a category name to its items by id. Headers and rows are drawn and hit-tested in
        ''' the dictionaries' enumeration order. D7 and AddCategory lock on this object.
        ''' </summary>
        Friend Categories As Dictionary(Of String, Dictionary(Of Int32, ListItem)) = New Dictionary(Of String, Dictionary(Of Int32, ListItem))(16)
        ''' <summary>
        ''' Used as a lock around canvas and canvasImage: every user waits on it with WaitOne and
        ''' releases it with Set, including from a Finally block.
        ''' </summary>
        Private canvasLock As EventSignal = New EventSignal(True)
        ''' <summary>
        ''' SelectedId is -1 when nothing is selected; SelectedItem then is Nothing. Both change
        ''' together in the mouse handlers and RemoveSelected.
        ''' </summary>
        Friend SelectedId As Int32 = -1, SelectedItem As ListItem

        Public Sub New()
            ' Opaque and UserPaint leave all drawing to OnPaint, which fills the whole clip
            ' itself. ResizeRedraw invalidates the control on every resize.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.Opaque Or ControlStyles.ResizeRedraw Or ControlStyles.UserMouse Or ControlStyles.UserPaint, True)
            Me.SetStyle(ControlStyles.ContainerControl Or ControlStyles.SupportsTransparentBackColor, False)

            With VerticalBar
                ' In right-to-left layouts the bar sits on the left, which is why D7 shifts the
                ' view right by the bar's width.
                If Localizer.RTL Then
                    .Dock = DockStyle.Left
                Else
                    .Dock = DockStyle.Right
                End If
                ' The bar works in percent, 0..100, not in pixels. VerticalBar_Scroll and
                ' ScrollStep convert between the two through maxOffset. A user moves the bar only
                ' up to Maximum - LargeChange + 1, so that is 100.
                .Maximum = 100 + .LargeChange - 1
                .Visible = False
            End With
            MyBase.Controls.Add(VerticalBar)

            ' The badge argument does not follow the Kind number: Kind 3 gets bitmap 1, Kind 4
            ' gets 3, Kind 2 gets 0 and Kind 1 gets 2.
            kindImage3 = TrayIconFactory.CreateSmallKindBitmap(1)
            kindImage4 = TrayIconFactory.CreateSmallKindBitmap(3)
            kindImage2 = TrayIconFactory.CreateSmallKindBitmap(0)
            kindImage1 = TrayIconFactory.CreateSmallKindBitmap(2)

            ' The delegate is kept in a field so that ReleaseResources can remove the very same
            ' handler. VB field initialisers have already run here, so it is set.
            AddHandler SystemMonitor.CompositionChanged, compositionHandler

        End Sub
        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                ' &H113 is WM_TIMER. Only the scroll timer's tick is acted on. Every WM_TIMER,
                ' including a tick of any other id, is kept from the base WndProc.
                Case &H113
                    Select Case m.WParam
                        Case timerId
                            ScrollStep()
                    End Select
                Case Else
                    MyBase.WndProc(m)
            End Select
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Select Case e.Button
                Case MouseButtons.Left
                    ' A left press only starts a drag; selecting waits for the release in
                    ' OnMouseUp so that a drag does not change the selection.
                    lastMouseY = e.Y
                    dragging = True
                Case MouseButtons.Right
                    ' If a row is hovered, the last FindItemAt result (hitId, hitItem, hitTop) is
                    ' reused and OrElse skips the search; otherwise the row under the pointer is
                    ' looked up now.
                    If Not hoverId = -1 OrElse FindItemAt(e.Y) Then
                        ' Right-clicking the row already selected keeps the selection and raises
                        ' no ItemSelected, but still asks for the context menu below.
                        If Not SelectedId = hitId Then
                            hitItem.Selected = True
                            If Not SelectedId = -1 Then
                                SelectedItem.Selected = False
                                ' One call repaints the old selection plain and the new one
                                ' hovered, then updates the screen once.
                                RedrawItems(SelectedItem, selectedTop, False, hitItem, hitTop, True)
                            Else
                                RedrawItem(hitItem, hitTop, True)
                            End If
                            selectedTop = hitTop
                            SelectedId = hitId
                            SelectedItem = hitItem
                            ' Clearing the hover makes the next mouse move redraw the row under
                            ' the pointer as hovered again, through the hoverId = -1 path of
                            ' OnMouseMove.
                            hoverId = -1
                            hoverItem = Nothing
                            RaiseEvent ItemSelected(hitCategory, hitId)
                        End If
                    ElseIf Not SelectedId = -1 Then
                        SelectedItem.Selected = False
                        RedrawItem(SelectedItem, selectedTop, False)
                        SelectedId = -1
                        SelectedItem = Nothing
                        RaiseEvent SelectionCleared()
                    End If

                    Dim cursorPos As API.NativePoint = Nothing
                    ' The menu is requested both after a row is hit and after a click on empty
                    ' space.
                    If API.GetCursorPos(cursorPos) Then
                        RaiseEvent ContextMenuRequested(cursorPos.a, cursorPos.b)
                    End If
            End Select


            MyBase.OnMouseDown(e)
        End Sub


        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If dragging AndAlso e.Button = MouseButtons.Left Then
                dragging = False

                ' Only a single click selects. While dragging, OnMouseMove does not track hover,
                ' so the row chosen is the one that was hovered when the button went down.
                If e.Clicks = 1 Then
                    If Not hoverId = -1 Then
                        If Not SelectedId = hitId Then
                            hitItem.Selected = True
                            If Not SelectedId = -1 Then
                                SelectedItem.Selected = False
                                RedrawItems(SelectedItem, selectedTop, False, hitItem, hitTop, True)
                            Else
                                RedrawItem(hitItem, hitTop, True)
                            End If
                            selectedTop = hitTop
                            SelectedId = hitId
                            SelectedItem = hitItem
                            ' hoverId stays on the clicked row, because the pointer is still over
                            ' it and the row was just drawn hovered.
                            hoverId = hitId
                            RaiseEvent ItemSelected(hitCategory, hoverId)
                        End If
                    ElseIf Not SelectedId = -1 Then
                        SelectedItem.Selected = False
                        RedrawItem(SelectedItem, selectedTop, False)
                        SelectedId = -1
                        SelectedItem = Nothing
                        RaiseEvent SelectionCleared()
                    End If
                End If
            End If

            MyBase.OnMouseUp(e)
        End Sub


        ''' <summary>
        ''' One timer tick of the scroll animation. It moves scrollOffset 1/16 of the remaining
        ''' distance toward targetOffset, and at least 1 px more when the distance is 64 px or less.
        ''' A distance under 2 px snaps. For example, from 0 toward 200 the first step is 200
        ''' &gt;&gt; 4 = 12 px; at a distance of 50 it is (50 &gt;&gt; 4) + 1 = 4 px.
        ''' </summary>
        Private Sub ScrollStep()
            Dim current As Int32 = scrollOffset, target As Int32 = targetOffset

            ' Already at the target, so the visible range is refreshed and the timer stops.
            ' Interlocked.Exchange ensures only one caller kills a given timer id.
            If current = target Then
                visibleTop = (current - mDPI.LayoutSpan) + 1
                visibleBottom = (current + viewHeight) - 1

                Dim oldTimer As IntPtr = Interlocked.Exchange(timerId, IntPtr.Zero)
                If Not oldTimer = IntPtr.Zero Then API.KillTimer(windowHandle, oldTimer)
            Else

                Dim distance As Int32
                If current > target Then
                    distance = (current - target)
                    If distance < 2 Then
                        current = target
                    Else
                        If distance > 64 Then
                            current -= distance >> 4
                        Else
                            current -= (distance >> 4) + 1
                        End If
                    End If
                Else
                    distance = (target - current)
                    If distance < 2 Then
                        current = target
                    Else
                        If distance > 64 Then
                            current += distance >> 4
                        Else
                            current += (distance >> 4) + 1
                        End If
                    End If
                End If
                visibleTop = (current - mDPI.LayoutSpan) + 1
                visibleBottom = (current + viewHeight) - 1
                scrollOffset = current
                ' Each frame goes straight to the screen from the canvas, with no WM_PAINT.
                BlitView()
            End If
            ' The bar position is sent back in percent. The end and the start are set exactly, so
            ' a maxOffset of 0 never reaches the division. For example, scrollOffset 100 of
            ' maxOffset 200 gives 50.
            If current = maxOffset Then
                current = 100
            ElseIf Not current = 0 Then
                current = (scrollOffset * 100) \ maxOffset
            End If
            ' The same Xlib lock as in ListScrollBar is held while the thumb moves.
            SyncLock TextBoxes.XlibLockedTarget.XlibLock : VerticalBar.Value = current : End SyncLock

        End Sub


        ''' <summary>
        ''' Maps the bar's percent to pixels. With maxOffset 200, a NewValue of 50 gives 100 px,
        ''' while First and Last give 0 and maxOffset exactly. The view jumps there without
        ''' animation. targetOffset is set too, so a running timer does not pull the view back.
        ''' </summary>
        Private Sub VerticalBar_Scroll(sender As Object, e As ScrollEventArgs) Handles VerticalBar.Scroll
            If canScroll Then
                Dim offset As Int32
                Select Case e.Type
                    Case ScrollEventType.First
                        offset = 0
                    Case ScrollEventType.Last
                        offset = maxOffset
                    Case Else
                        offset = (maxOffset * e.NewValue) \ 100
                End Select
                targetOffset = offset
                If Not offset = scrollOffset Then
                    scrollOffset = offset
                    visibleTop = (offset - mDPI.LayoutSpan) + 1
                    visibleBottom = (offset + viewHeight) - 1
                    BlitView()
                End If
            End If
        End Sub

        ''' <summary>
        ''' A positive delta scrolls toward the top, because it is subtracted from the offset. The
        ''' target is clamped to 0..maxOffset, and the timer then animates the move.
        ''' </summary>
        Private Sub ScrollBy(delta As Int32)
            Dim offset As Int32 = scrollOffset
            offset -= delta
            If offset < 0 Then
                offset = 0
            ElseIf offset > maxOffset Then
                offset = maxOffset
            End If

            If Not targetOffset = offset Then
                targetOffset = offset
                If timerId = IntPtr.Zero Then StartScrollTimer()
            End If
        End Sub


        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            ' A standard wheel notch of 120 becomes 12 px, and the animation spreads it over
            ' several ticks.
            If canScroll Then ScrollBy(e.Delta \ 10)
            MyBase.OnMouseWheel(e)
        End Sub


        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            ' If a composition change left paintState at 2, a resize puts it back to 1; any other
            ' state is left as it is.
            Interlocked.CompareExchange(paintState, 1, 2)
            MyBase.OnSizeChanged(e)
        End Sub


        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            If dragging Then
                mouseY = e.Y
                ' The target follows the pointer's movement since the last event, not the current
                ' offset, so fast drags accumulate. Dragging up (mouseY decreasing) scrolls down.
                dragTarget = targetOffset + (lastMouseY - mouseY)
                lastMouseY = mouseY
                If dragTarget > maxOffset Then
                    dragTarget = maxOffset
                ElseIf dragTarget < 0 Then
                    dragTarget = 0
                End If
                If Not dragTarget = scrollOffset Then
                    targetOffset = dragTarget
                    If timerId = IntPtr.Zero Then StartScrollTimer()
                End If
            Else
                ' With no drag, hover follows the pointer. Only the rows whose state changes are
                ' repainted.
                If FindItemAt(e.Y) Then
                    If Not hoverId = hitId Then
                        If Not hoverId = -1 Then
                            RedrawItems(hoverItem, hoverTop, False, hitItem, hitTop, True)
                        Else
                            RedrawItem(hitItem, hitTop, True)
                        End If
                        hoverId = hitId
                        hoverItem = hitItem
                        hoverTop = hitTop
                    End If
                Else
                    If Not hoverId = -1 Then
                        RedrawItem(hoverItem, hoverTop, False)
                        hoverId = -1
                        hoverItem = Nothing
                    End If
                End If
            End If

            MyBase.OnMouseMove(e)
        End Sub


        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            ClearHover()
            MyBase.OnMouseLeave(e)
        End Sub


        Protected Overrides Sub OnLostFocus(e As EventArgs)
            ClearHover()
            MyBase.OnLostFocus(e)
        End Sub


        ''' <summary>
        ''' Shared by mouse-leave and focus loss; it repaints the hovered row plain and forgets it.
        ''' </summary>
        Private Sub ClearHover()
            If Not hoverId = -1 Then
                RedrawItem(hoverItem, hoverTop, False)
                hoverId = -1
                hoverItem = Nothing
            End If
        End Sub


        ''' <summary>
        ''' Repaints one row on the canvas at canvas y top. The row is cleared first so that the old
        ''' highlight does not show through. The screen is updated right away only when that row is
        ''' in view; otherwise the new pixels appear when it is scrolled in.
        ''' </summary>
        Private Sub RedrawItem(<[In]> item As ListItem, top As Int32, hovered As Boolean)
            If canvasLock.WaitOne Then
                Try
                    With canvas
                        .TranslateTransform(0.0F, CSng(top), MatrixOrder.Prepend)
                        .FillRectangle(backgroundBrush, 0, 0, itemWidth, mDPI.LayoutSpan)
                        DrawItem(item, hovered)
                        .ResetTransform()
                    End With
                Finally
                    canvasLock.Set()
                End Try
                If top >= visibleTop AndAlso top <= visibleBottom Then
                    InvalidateItem(top)
                    MyBase.Update()
                End If
            End If
        End Sub


        ''' <summary>
        ''' Repaints two rows under one hold of canvasLock and updates the screen once. Unlike
        ''' RedrawItem it does not clear the rows first, because DrawItem fills the whole row
        ''' background itself.
        ''' </summary>
        Private Sub RedrawItems(<[In]> oldItem As ListItem, oldTop As Int32, oldHovered As Boolean, newItem As ListItem, newTop As Int32, newHovered As Boolean)
            If canvasLock.WaitOne Then
                Try
                    With canvas
                        .TranslateTransform(0.0F, CSng(oldTop), MatrixOrder.Prepend)
                        DrawItem(oldItem, oldHovered)
                        .ResetTransform()
                        .TranslateTransform(0.0F, CSng(newTop), MatrixOrder.Prepend)
                        DrawItem(newItem, newHovered)
                        .ResetTransform()
                    End With
                Finally
                    canvasLock.Set()
                End Try
                ' Each row is invalidated only if it is in view, and Update runs once for both.
                If oldTop >= visibleTop AndAlso oldTop <= visibleBottom Then
                    InvalidateItem(oldTop)
                    If newTop >= visibleTop AndAlso newTop <= visibleBottom Then InvalidateItem(newTop)
                    MyBase.Update()
                ElseIf newTop >= visibleTop AndAlso newTop <= visibleBottom Then
                    InvalidateItem(newTop)
                    MyBase.Update()
                End If
            End If
        End Sub


        ''' <summary>
        ''' Acts when an item is selected. Categories are searched in enumeration
        ''' order and the first category holding that id wins.
        ''' </summary>
        Friend Sub RemoveSelected()
            ' The selected row goes, whatever row the pointer last hit.
            If Not SelectedId = -1 Then
                ' Any exception during the search or removal is swallowed, leaving the selection
                ' as it was.
                Try
                    Dim categoryName As String, found As Boolean
                    ' The outer loop stops at the first category holding SelectedId, so later
                    ' categories with the same id are not touched.
                    For Each category In Categories
                        For Each entry In category.Value
                            If entry.Key = SelectedId Then
                                categoryName = category.Key
                                found = True
                                Exit For
                            End If
                        Next
                        If found Then Exit For
                    Next
                    ' Remove returns False if the id was already gone; then nothing is cleared or
                    ' redrawn.
                    If found AndAlso Categories(categoryName).Remove(SelectedId) Then
                        SelectedId = -1
                        SelectedItem = Nothing
                        ' The rows below the removed one move up, so the whole canvas is laid out
                        ' and drawn again.
                        Me.D7()
                        RaiseEvent SelectionCleared()
                    End If
                Catch
                End Try
            End If
        End Sub

        Protected Overrides Sub OnPreviewKeyDown(e As PreviewKeyDownEventArgs)
            MyBase.OnPreviewKeyDown(e)
            ' Scroll keys work only when the content is taller than the view; Delete is reported
            ' either way.
            If canScroll Then

                Select Case e.KeyData And Keys.KeyCode
                    Case Keys.Delete
                        RaiseEvent DeleteRequested()
                    Case Keys.Up
                        ' A line is 45 px; PageUp and PageDown move by one view height.
                        ScrollBy(45)
                    Case Keys.Down
                        ScrollBy(-45)
                    Case Keys.PageUp
                        ScrollBy(viewHeight)
                    Case Keys.PageDown
                        ScrollBy(-viewHeight)
                    Case Keys.Home
                        ' Home passes the current offset, so the target becomes 0. End passes
                        ' scrollOffset - maxOffset, so the target becomes maxOffset. For example,
                        ' at 80 of 200, End gives a delta of -120 and a target of 200.
                        ScrollBy(scrollOffset)
                    Case Keys.End
                        ScrollBy(scrollOffset - maxOffset)
                End Select
            Else
                If (e.KeyData And Keys.KeyCode) = Keys.Delete Then
                    RaiseEvent DeleteRequested()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lays the rows out again and redraws the whole canvas: a category header band of
        ''' MarginPlusOne, then one LayoutSpan row for every item that is not hidden. Brushes and
        ''' the row backgrounds are made on the first call and again after a composition change
        ''' (paintState 0 or 2); afterwards paintState is 1, so OnPaint only copies the canvas.
        ''' </summary>
        Friend Sub D7()
            ' paintState is -1 and Categories is Nothing once ReleaseResources has run, so a late
            ' call after disposal does nothing.
            If paintState < 0 OrElse Categories Is Nothing Then Exit Sub
            Dim clientWidth As Int32 = MyBase.ClientSize.Width, clientHeight As Int32 = MyBase.ClientSize.Height
            ' A minimised or zero-sized control has nothing to lay out, and a zero-sized bitmap
            ' could not be made.
            If clientWidth <= 0 OrElse clientHeight <= 0 Then Exit Sub
            SyncLock Categories
                ' Content height: one header band per category and one row per shown item.
                Dim height As Int32 = 0, hoverShown As Boolean
                For Each category In Categories
                    height += mDPI.MarginPlusOne
                    For Each entry In category.Value
                        If Not entry.Value.Hidden Then height += mDPI.LayoutSpan
                    Next
                Next
                contentHeight = height
                viewHeight = clientHeight
                ' The bar shows only when the content is taller than the client area, and then the
                ' rows are narrowed by its width.
                canScroll = height > clientHeight
                VerticalBar.Visible = canScroll
                If canScroll Then itemWidth = clientWidth - VerticalBar.Width Else itemWidth = clientWidth
                If itemWidth < 1 Then itemWidth = 1
                ' With content 500 px tall and a client area of 300, maxOffset is 200. Both
                ' offsets are clamped so that content which shrank does not leave the view past
                ' its end.
                maxOffset = Math.Max(0, height - clientHeight)
                If scrollOffset > maxOffset Then scrollOffset = maxOffset
                If targetOffset > maxOffset Then targetOffset = maxOffset
                visibleTop = (scrollOffset - mDPI.LayoutSpan) + 1
                visibleBottom = (scrollOffset + viewHeight) - 1
                ' In right-to-left layouts the bar is docked left, so the view starts after it.
                If Localizer.RTL AndAlso canScroll Then contentTop = VerticalBar.Width Else contentTop = 0
                viewRect = New Rectangle(contentTop, 0, itemWidth, viewHeight)

                ' Row geometry: the 32 px icon sits GapPx from the near edge, the texts start after
                ' it, and an item with a Kind keeps a 16 px badge at the far edge.
                Dim textWidth As Int32 = itemWidth - mDPI.GapPlus32 - mDPI.GapPx
                Dim kindWidth As Int32 = mDPI.Px16 + mDPI.GapPx
                If Localizer.RTL Then
                    iconX = itemWidth - mDPI.GapPx - mDPI.Px32
                    kindImageX = mDPI.GapPx
                    titleRect = New Rectangle(mDPI.GapPx, mDPI.HalfLayoutOffset, textWidth, mDPI.Px18)
                    titleRectWithKind = New Rectangle(mDPI.GapPx + kindWidth, mDPI.HalfLayoutOffset, textWidth - kindWidth, mDPI.Px18)
                Else
                    iconX = mDPI.GapPx
                    kindImageX = itemWidth - kindWidth
                    titleRect = New Rectangle(mDPI.GapPlus32, mDPI.HalfLayoutOffset, textWidth, mDPI.Px18)
                    titleRectWithKind = New Rectangle(mDPI.GapPlus32, mDPI.HalfLayoutOffset, textWidth - kindWidth, mDPI.Px18)
                End If
                ' The subtitle's line (about 14 px for the 12 px font) must fit whole, or LineLimit drops it.
                subtitleRect = New Rectangle(titleRect.X, mDPI.HalfLayoutOffset + mDPI.Px18, titleRect.Width, mDPI.Px16)
                subtitleRectWithKind = New Rectangle(titleRectWithKind.X, mDPI.HalfLayoutOffset + mDPI.Px18, titleRectWithKind.Width, mDPI.Px16)

                If canvasLock.WaitOne Then
                    Try
                        If backgroundBrush Is Nothing OrElse Not paintState = 1 Then CreateBackgrounds()
                        ' The canvas is at least as tall as the client area, so OnPaint and
                        ' BlitView always copy from inside the bitmap even when the content is
                        ' short.
                        Dim canvasHeight As Int32 = Math.Max(height, clientHeight)
                        ' The bitmap and its Graphics are replaced only when the size changes;
                        ' otherwise the old ones are redrawn in place.
                        If canvasImage Is Nothing OrElse Not canvasImage.Width = itemWidth OrElse Not canvasImage.Height = canvasHeight Then
                            If Not canvas Is Nothing Then canvas.Dispose()
                            If Not canvasImage Is Nothing Then canvasImage.Dispose()
                            canvasImage = New Bitmap(itemWidth, canvasHeight, Imaging.PixelFormat.Format32bppPArgb)
                            canvas = Graphics.FromImage(canvasImage)
                            canvas.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                            canvas.InterpolationMode = InterpolationMode.HighQualityBicubic
                        End If
                        With canvas
                            .ResetTransform()
                            ' SourceCopy overwrites pixels instead of blending. DrawItem and
                            ' DrawCategoryHeader switch to SourceOver only for the parts that need
                            ' blending.
                            .CompositingMode = CompositingMode.SourceCopy
                            .FillRectangle(backgroundBrush, 0, 0, itemWidth, canvasHeight)
                            Dim top As Int32 = 0
                            For Each category In Categories
                                .TranslateTransform(0.0F, CSng(top), MatrixOrder.Prepend)
                                ' An empty category shows its header faded.
                                DrawCategoryHeader(Localizer.Translate(category.Key), GraphicsResources.CenteredEllipsisFormat, category.Value.Count = 0)
                                .ResetTransform()
                                top += mDPI.MarginPlusOne
                                For Each entry In category.Value
                                    Dim item As ListItem = entry.Value
                                    If Not item.Hidden Then
                                        ' The selected and hovered rows' tops are re-read during
                                        ' the pass, because removals or hiding may have moved
                                        ' them.
                                        If item Is SelectedItem Then selectedTop = top
                                        If item Is hoverItem Then hoverTop = top : hoverShown = True
                                        .TranslateTransform(0.0F, CSng(top), MatrixOrder.Prepend)
                                        DrawItem(item, item Is hoverItem)
                                        .ResetTransform()
                                        top += mDPI.LayoutSpan
                                    End If
                                Next
                            Next
                        End With
                    Finally
                        canvasLock.Set()
                    End Try
                End If
                ' Rows moved, so the last hit no longer describes them.
                hitTop = -1
                hitBottom = -1
                ' A hovered row that is gone, or none yet (hoverId starts at 0), is no hover.
                If Not hoverShown Then hoverId = -1 : hoverItem = Nothing
            End SyncLock
            ' The bar is synced to the clamped offset in percent; with no scrollable range it
            ' shows 0.
            SyncLock TextBoxes.XlibLockedTarget.XlibLock : VerticalBar.Value = If(maxOffset > 0, (scrollOffset * 100) \ maxOffset, 0) : End SyncLock
            ' Setting 1 tells OnPaint that the canvas is current, so paints only copy it.
            ' Invalidate repaints the whole control.
            paintState = 1
            MyBase.Invalidate()
        End Sub

        ''' <summary>
        ''' Brushes, and with composition the three row backgrounds (selected, hovered, selected and
        ''' hovered): a tint of the highlight colour framed by it.
        ''' </summary>
        Private Sub CreateBackgrounds()
            ' The backgrounds are built after the brushes because CreateRowBackground clears to
            ' the backgroundColor that CreateBrushes sets.
            CreateBrushes()
            If Not selectedBackground Is Nothing Then selectedBackground.Dispose()
            If Not hoverBackground Is Nothing Then hoverBackground.Dispose()
            If Not selectedHoverBackground Is Nothing Then selectedHoverBackground.Dispose()
            selectedBackground = Nothing
            hoverBackground = Nothing
            selectedHoverBackground = Nothing
            ' Without composition no images are made; DrawItem then fills highlighted rows with
            ' highlightBrush instead.
            If SystemMonitor.CompositionSupported Then
                selectedBackground = CreateRowBackground(GraphicsResources.HighlightShadeColor, GraphicsResources.HighlightColor)
                hoverBackground = CreateRowBackground(GraphicsResources.AccentShadeColor, GraphicsResources.AccentTintColor)
                selectedHoverBackground = CreateRowBackground(GraphicsResources.HighlightTintColor, GraphicsResources.HighlightColor)
            End If
        End Sub

        ''' <summary>
        ''' Builds one row-sized image: the background colour, then the fill, then a frame of BasePx
        ''' width inset by half its width so the stroke lies inside the bitmap. With BasePx 2 the
        ''' frame's centre line runs from 1 to Width - 1.
        ''' </summary>
        Private Function CreateRowBackground(fill As Color, frame As Color) As Image
            Dim b As New Bitmap(Math.Max(itemWidth, 1), mDPI.LayoutSpan, Imaging.PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(backgroundColor)
                Using fillBrush As New SolidBrush(fill)
                    g.FillRectangle(fillBrush, 0, 0, b.Width, b.Height)
                End Using
                Using framePen As New Pen(frame, mDPI.BasePx)
                    g.DrawRectangle(framePen, mDPI.HalfBasePx, mDPI.HalfBasePx, b.Width - mDPI.BasePx, b.Height - mDPI.BasePx)
                End Using
            End Using
            Return b
        End Function

        ''' <summary>
        ''' Both fields are checked, so a half-cleared selection counts as none.
        ''' </summary>
        Friend Function HasSelection() As Boolean
            If SelectedId = -1 OrElse SelectedItem Is Nothing Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Repaints the selected row hovered, for callers that changed the item's text or icon, and
        ''' updates the screen only if that row is in view.
        ''' </summary>
        Friend Sub RedrawSelected()
            If Not SelectedId = -1 AndAlso Not SelectedItem Is Nothing Then
                If canvasLock.WaitOne Then
                    Try
                        With canvas
                            .TranslateTransform(0.0F, CSng(selectedTop), MatrixOrder.Prepend)
                            DrawItem(SelectedItem, True)
                            .ResetTransform()
                        End With
                    Finally
                        canvasLock.Set()
                    End Try
                    If selectedTop >= visibleTop AndAlso selectedTop <= visibleBottom Then
                        InvalidateItem(selectedTop)
                        MyBase.Update()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Every field is set to Nothing in Finally even if a Dispose throws, so CreateBrushes
        ''' always starts from an empty set.
        ''' </summary>
        Private Sub DisposeBrushes()
            Try
                If Not highlightBrush Is Nothing Then highlightBrush.Dispose()
                If Not highlightTextBrush Is Nothing Then highlightTextBrush.Dispose()
                If Not textBrush Is Nothing Then textBrush.Dispose()
                If Not grayTextBrush Is Nothing Then grayTextBrush.Dispose()
                If Not linePen Is Nothing Then linePen.Dispose()
                If Not headerTextBrush Is Nothing Then headerTextBrush.Dispose()
                If Not backgroundBrush Is Nothing Then backgroundBrush.Dispose()
                If Not fadeBrush Is Nothing Then fadeBrush.Dispose()
            Finally
                highlightBrush = Nothing
                highlightTextBrush = Nothing
                textBrush = Nothing
                grayTextBrush = Nothing
                linePen = Nothing
                headerTextBrush = Nothing
                backgroundBrush = Nothing
                fadeBrush = Nothing
            End Try
        End Sub


        Private Sub CreateBrushes()

            DisposeBrushes()
            Dim lineColor As Color
            ' With composition, highlighted rows use the images from CreateBackgrounds, so
            ' highlightBrush and highlightTextBrush stay Nothing. DrawItem uses them only on the
            ' other path.
            If SystemMonitor.CompositionSupported Then

                lineColor = GraphicsResources.HighlightColor
                backgroundColor = Color.FromArgb(&HFFFFFFFF)
                linePen = New Pen(lineColor, mDPI.BasePx)
                headerTextBrush = New SolidBrush(lineColor)
                fadeBrush = New SolidBrush(Color.FromArgb(-922746881))
                textBrush = New SolidBrush(Color.FromArgb(-16777216))
                grayTextBrush = New SolidBrush(Color.FromArgb(-6645094))
            Else
                highlightBrush = New SolidBrush(SystemColors.Highlight)
                highlightTextBrush = New SolidBrush(SystemColors.HighlightText)
                backgroundColor = SystemColors.Window
                lineColor = SystemColors.WindowText
                linePen = New Pen(lineColor, mDPI.BasePx)
                headerTextBrush = New SolidBrush(lineColor)
                fadeBrush = New SolidBrush(ColorHelper.WithAlpha(200, backgroundColor))
                ' On this path the body text and the headers share one brush object.
                textBrush = headerTextBrush
                grayTextBrush = New SolidBrush(SystemColors.GrayText)

            End If
            backgroundBrush = New SolidBrush(backgroundColor)
        End Sub


        Private Sub HandleCompositionChanged(enabled As Boolean)
            ' Acts only when the canvas was current (1), setting 2 so the next paint runs D7,
            ' which rebuilds brushes and backgrounds because paintState is not 1. Refresh runs on
            ' the control's thread through Invoke.
            If Interlocked.CompareExchange(paintState, 2, 1) = 1 Then Invoke(refreshInvoker)
        End Sub

        ''' <summary>
        ''' Adding an existing name does nothing, so a category is never reset by a repeat call. The
        ''' new category appears after the next D7.
        ''' </summary>
        Friend Sub AddCategory(categoryName As String)
            With Categories
                SyncLock Categories
                    If Not .ContainsKey(categoryName) Then .Add(categoryName, New Dictionary(Of Int32, ListItem)())
                End SyncLock
            End With
        End Sub


        ''' <summary>
        ''' Maps a client y to the row under it, in the same order and with the same header and row
        ''' heights that D7 draws. On success it leaves hitCategory, hitId, hitItem, hitTop and
        ''' hitBottom describing that row.
        ''' </summary>
        Private Function FindItemAt(y As Int32) As Boolean
            y += scrollOffset

            ' This is a quick path while the pointer stays inside the last hit row. The range is
            ' empty when both bounds are -1 or both 0, as they are at the start, and D7 empties it
            ' whenever rows move.
            If y >= hitTop AndAlso y < hitBottom Then Return True
            hitTop = 0

            For Each category In Categories
                ' A pointer over a header band matches no row. For example, with a 30 px header
                ' and 48 px rows, canvas y 0 to 29 misses and y 30 to 77 hits the first shown
                ' item.
                hitTop += mDPI.MarginPlusOne
                For Each entry In category.Value
                    With entry.Value
                        If Not .Hidden Then
                            hitBottom = hitTop + mDPI.LayoutSpan
                            If y >= hitTop AndAlso y < hitBottom Then
                                hitCategory = category.Key
                                hitId = entry.Key
                                hitItem = entry.Value
                                Return True
                            End If
                            hitTop += mDPI.LayoutSpan
                        End If
                    End With
                Next
            Next
            ' A miss also empties the cached range, so the next call searches again.
            hitTop = -1
            hitBottom = -1

            Return False

        End Function


        ''' <summary>
        ''' Draws one row at the canvas origin; callers translate the canvas to the row's top first
        ''' and reset it after.
        ''' </summary>
        Private Sub DrawItem(item As ListItem, Optional hovered As Boolean = False)
            With canvas

                ' Text antialiasing and icon alpha need blending. The rest of the canvas drawing
                ' runs in SourceCopy, which is restored at the end. It is set before the row
                ' background too (it is opaque, so the result is the same), since under Mono an
                ' image drawn in SourceCopy clears the whole canvas outside it.
                .CompositingMode = CompositingMode.SourceOver

                ' With composition, the selected, hovered and both-together states each have their
                ' own image. Without it, a single highlight fill covers selected or hovered rows,
                ' and the text then switches to highlightTextBrush.
                If SystemMonitor.CompositionSupported Then
                    If item.Selected Then
                        If hovered Then
                            .DrawImage(selectedHoverBackground, 0, 0, itemWidth, mDPI.LayoutSpan)
                        Else
                            .DrawImage(selectedBackground, 0, 0, itemWidth, mDPI.LayoutSpan)
                        End If
                    ElseIf hovered Then
                        .DrawImage(hoverBackground, 0, 0, itemWidth, mDPI.LayoutSpan)
                    Else
                        .FillRectangle(backgroundBrush, 0, 0, itemWidth, mDPI.LayoutSpan)
                    End If
                Else
                    If item.Selected OrElse hovered Then
                        .FillRectangle(highlightBrush, 0, 0, itemWidth, mDPI.LayoutSpan)
                    Else
                        .FillRectangle(backgroundBrush, 0, 0, itemWidth, mDPI.LayoutSpan)
                    End If
                End If

                ' Kind 0 uses the full-width text rectangles. Any other Kind uses the narrower
                ' ones that leave room for the badge, even a Kind outside 1 to 4, which draws no
                ' badge.
                If item.Kind = Nothing Then
                    If SystemMonitor.CompositionSupported OrElse (Not item.Selected AndAlso Not hovered) Then
                        If Not item.Title Is Nothing AndAlso item.Title.Length > 0 Then .DrawString(item.Title, largeFont, textBrush, titleRect, GraphicsResources.EllipsisLineCenterFormat)
                        If Not item.Subtitle Is Nothing AndAlso item.Subtitle.Length > 0 Then .DrawString(item.Subtitle, smallFont, grayTextBrush, subtitleRect, GraphicsResources.EllipsisLineCenterFormat)
                    Else
                        If Not item.Title Is Nothing AndAlso item.Title.Length > 0 Then .DrawString(item.Title, largeFont, highlightTextBrush, titleRect, GraphicsResources.EllipsisLineCenterFormat)
                        If Not item.Subtitle Is Nothing AndAlso item.Subtitle.Length > 0 Then .DrawString(item.Subtitle, smallFont, highlightTextBrush, subtitleRect, GraphicsResources.EllipsisLineCenterFormat)
                    End If
                Else
                    If SystemMonitor.CompositionSupported OrElse (Not item.Selected AndAlso Not hovered) Then
                        If Not item.Title Is Nothing AndAlso item.Title.Length > 0 Then .DrawString(item.Title, largeFont, textBrush, titleRectWithKind, GraphicsResources.EllipsisLineCenterFormat)
                        If Not item.Subtitle Is Nothing AndAlso item.Subtitle.Length > 0 Then .DrawString(item.Subtitle, smallFont, grayTextBrush, subtitleRectWithKind, GraphicsResources.EllipsisLineCenterFormat)
                    Else
                        If Not item.Title Is Nothing AndAlso item.Title.Length > 0 Then .DrawString(item.Title, largeFont, highlightTextBrush, titleRectWithKind, GraphicsResources.EllipsisLineCenterFormat)
                        If Not item.Subtitle Is Nothing AndAlso item.Subtitle.Length > 0 Then .DrawString(item.Subtitle, smallFont, highlightTextBrush, subtitleRectWithKind, GraphicsResources.EllipsisLineCenterFormat)
                    End If

                    Select Case item.Kind
                        Case 3
                            .DrawImage(kindImage3, kindImageX, mDPI.HalfLayoutSpan16, mDPI.Px16, mDPI.Px16)
                        Case 2
                            .DrawImage(kindImage2, kindImageX, mDPI.HalfLayoutSpan16, mDPI.Px16, mDPI.Px16)
                        Case 1
                            .DrawImage(kindImage1, kindImageX, mDPI.HalfLayoutSpan16, mDPI.Px16, mDPI.Px16)
                        Case 4
                            .DrawImage(kindImage4, kindImageX, mDPI.HalfLayoutSpan16, mDPI.Px16, mDPI.Px16)
                    End Select
                End If

                ' The icon is drawn last, over the background, scaled to Px32 square.
                If Not item.icon Is Nothing Then .DrawImage(item.icon, iconX, mDPI.HalfLayoutOffset, mDPI.Px32, mDPI.Px32)

                .CompositingMode = CompositingMode.SourceCopy

            End With
        End Sub

        ''' <summary>
        ''' Draws a header band at the canvas origin: a rule across its middle, then the caption
        ''' centred over a patch of background that hides the rule behind the text.
        ''' </summary>
        Private Sub DrawCategoryHeader(caption As String, format As StringFormat, faded As Boolean)
            With canvas
                .DrawLine(linePen, 0, mDPI.HalfMarginPx, itemWidth, mDPI.HalfMarginPx)
                If Not caption Is Nothing AndAlso caption.Length > 0 Then
                    Dim textSize As SizeF = .MeasureString(caption, smallFont), textWidth As Int32 = CInt(textSize.Width), textHeight As Int32 = CInt(textSize.Height), bounds As New Rectangle((itemWidth - textWidth) >> 1, (mDPI.MarginPlusOne - textHeight) >> 1, textWidth, textHeight)
                    .FillRectangle(backgroundBrush, bounds)
                    .CompositingMode = CompositingMode.SourceOver
                    .DrawString(caption, smallFont, headerTextBrush, bounds, format)

                    ' A faded header is drawn normally and then covered across the whole band by
                    ' fadeBrush, which is translucent on the non-composition path (alpha 200 of
                    ' the background).
                    If faded Then .FillRectangle(fadeBrush, 0, 0, itemWidth, mDPI.MarginPlusOne)

                    .CompositingMode = CompositingMode.SourceCopy
                End If
            End With
        End Sub

        ''' <summary>
        ''' Copies the visible slice of the canvas straight onto the window, used for each animation
        ''' frame and bar move. If the canvas stays locked for 100 ms the frame is skipped, and a
        ''' later one catches up.
        ''' </summary>
        Private Sub BlitView()
            If paintState >= 0 AndAlso canvasLock.WaitOne(100) Then
                With MyBase.CreateGraphics
                    Try
                        .InterpolationMode = InterpolationMode.NearestNeighbor
                        .CompositingQuality = CompositingQuality.HighSpeed
                        .PixelOffsetMode = PixelOffsetMode.None
                        .DrawImage(canvasImage, viewRect, New Rectangle(0, scrollOffset, itemWidth, viewHeight), GraphicsUnit.Pixel)
                    Finally
                        .Dispose()
                        canvasLock.Set()
                    End Try
                End With
            End If
        End Sub

        ''' <summary>
        ''' Turns a row's canvas top into client y and invalidates that row. A row cut by the top
        ''' edge is shortened: with y -10 and a 48 px row, 38 px from 0 are invalidated.
        ''' </summary>
        Private Sub InvalidateItem(y As Int32)
            y -= scrollOffset
            Dim bounds As Rectangle

            If y < 0 Then
                bounds = New Rectangle(0, 0, itemWidth, mDPI.LayoutSpan + y)
            Else
                bounds = New Rectangle(0, y, itemWidth, mDPI.LayoutSpan)
            End If

            MyBase.Invalidate(bounds)
        End Sub

        ''' <summary>
        ''' Both delegates are made once and kept, so Invoke and RemoveHandler get the same objects
        ''' each time.
        ''' </summary>
        Private refreshInvoker As System.Windows.Forms.MethodInvoker = New System.Windows.Forms.MethodInvoker(AddressOf Refresh)
        Private compositionHandler As SystemMonitor.CompositionChangedEventHandler = New SystemMonitor.CompositionChangedEventHandler(AddressOf HandleCompositionChanged)

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            ' State -1 (disposed) paints nothing; 0 and 2 first run a full layout through D7.
            Dim state As Int32 = paintState
            Select Case state
                Case 0, 1, 2
                    If Not state = 1 Then D7()

                    Dim clip As Rectangle = e.ClipRectangle
                    ' The clip is cleared first so that the part shows background if the canvas
                    ' lock cannot be taken within 100 ms.
                    g.FillRectangle(backgroundBrush, clip)
                    ' The client clip is shifted by scrollOffset to find the same area on the
                    ' canvas.
                    Dim source As New Rectangle(clip.X, clip.Y + scrollOffset, clip.Width, clip.Height)

                    If canvasLock.WaitOne(100) Then
                        g.DrawImage(canvasImage, clip, source, GraphicsUnit.Pixel)
                        canvasLock.Set()
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' The timer belongs to the window, so it is stopped before the handle goes away, and ticks
        ''' cannot reach a destroyed window.
        ''' </summary>
        Protected Overrides Sub DestroyHandle()
            If Not windowHandle = IntPtr.Zero Then
                Dim oldTimer As IntPtr = Interlocked.Exchange(timerId, IntPtr.Zero)
                If Not oldTimer = IntPtr.Zero Then API.KillTimer(windowHandle, oldTimer)
                windowHandle = IntPtr.Zero
            End If

            MyBase.DestroyHandle()
        End Sub

        Private windowHandle As IntPtr


        ''' <summary>
        ''' paintState -1 is set first so that D7, BlitView and OnPaint stop using the resources
        ''' freed below.
        ''' </summary>
        Private Sub ReleaseResources()
            paintState = -1
            Try
                ' Unhooking here keeps the composition event from calling into a disposed control.
                RemoveHandler SystemMonitor.CompositionChanged, compositionHandler
                Dim oldTimer As IntPtr = Interlocked.Exchange(timerId, IntPtr.Zero)
                If Not oldTimer = IntPtr.Zero Then API.KillTimer(windowHandle, oldTimer)

                Try
                    For Each category In Categories
                        For Each entry In category.Value
                            With entry.Value
                                ' One failing icon does not stop the disposal of the rest.
                                Try
                                    If Not .icon Is Nothing Then .icon.Dispose()
                                Catch
                                Finally
                                    .icon = Nothing
                                End Try
                            End With
                        Next
                        category.Value.Clear()
                    Next
                    Categories.Clear()
                Catch
                End Try

                If Not VerticalBar Is Nothing Then VerticalBar.Dispose()
                If Not smallFont Is Nothing Then smallFont.Dispose()
                If Not largeFont Is Nothing Then largeFont.Dispose()
                If Not linePen Is Nothing Then linePen.Dispose()
                If Not highlightBrush Is Nothing Then highlightBrush.Dispose()
                If Not highlightTextBrush Is Nothing Then highlightTextBrush.Dispose()
                If Not canvasImage Is Nothing AndAlso Not headerTextBrush Is textBrush Then canvasImage.Dispose()
                If Not textBrush Is Nothing Then textBrush.Dispose()
                If Not grayTextBrush Is Nothing Then grayTextBrush.Dispose()
                If Not headerTextBrush Is Nothing Then headerTextBrush.Dispose()
                If Not backgroundBrush Is Nothing Then backgroundBrush.Dispose()
                If Not fadeBrush Is Nothing Then fadeBrush.Dispose()
                If Not canvas Is Nothing Then canvas.Dispose()
                If Not selectedBackground Is Nothing Then selectedBackground.Dispose()
                If Not hoverBackground Is Nothing Then hoverBackground.Dispose()
                If Not selectedHoverBackground Is Nothing Then selectedHoverBackground.Dispose()
                If Not kindImage3 Is Nothing Then kindImage3.Dispose()
                If Not kindImage4 Is Nothing Then kindImage4.Dispose()
                If Not kindImage2 Is Nothing Then kindImage2.Dispose()
                If Not kindImage1 Is Nothing Then kindImage1.Dispose()
            Finally
                ' Every reference is set to Nothing even if a Dispose above throws.
                Categories = Nothing
                VerticalBar = Nothing
                smallFont = Nothing
                largeFont = Nothing
                canvas = Nothing
                kindImage3 = Nothing
                kindImage4 = Nothing
                kindImage1 = Nothing
                kindImage2 = Nothing
                linePen = Nothing
                highlightBrush = Nothing
                highlightTextBrush = Nothing
                textBrush = Nothing
                grayTextBrush = Nothing
                headerTextBrush = Nothing
                backgroundBrush = Nothing
                fadeBrush = Nothing
                hitItem = Nothing
                hoverItem = Nothing
                canvasImage = Nothing
                selectedBackground = Nothing
                hoverBackground = Nothing
                selectedHoverBackground = Nothing
                Categories = Nothing
                canvasLock = Nothing
                SelectedItem = Nothing
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The exchange lets only the first Dispose call free the resources; later calls go
            ' straight to the base.
            If Interlocked.Exchange(notDisposed, 0) <> 0 Then ReleaseResources()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
