' Draws a small text badge on top of a record, caching it as a bitmap and placing it relative to
' the record's layout. _drawState runs a small state machine: ResetState and ReleaseImage clear
' it, ApplyFlags asks for a re-render, and Advance asks for a new placement. DrawCounter runs
' after the base drawing and renders or places the badge lazily before drawing it at tx, ty.
' Rendering must come before placement because placement reads the rendered width w.
Imports System.Threading

Friend MustInherit Class fini_counter : Inherits Record
	Protected Const StateNone As Integer = 0
	Protected Const StateShown As Integer = 4
	Protected Const StateHidden As Integer = 3
	Protected Const StateRender As Integer = 2
	Protected Const StatePlace As Integer = 1
	Protected CounterText As String
	Protected _drawState As Integer
	Private tx As Integer
	Private ty As Integer
	Private w As Integer
	Private _image As Image
	Public Sub New()
		MyBase.New(0UI, 0)
	End Sub
	''' <summary>
	''' Returns True only when there was something to release. It drops the bitmap and the text and
	''' leaves the state at none.
	''' </summary>
	Protected Function ReleaseImage() As Boolean
		If _drawState <> StateNone Then
			_drawState = CInt(StateNone)
			Dim oldImage As Image = Nothing
			Try : oldImage = Interlocked.Exchange(_image, Nothing)
			Finally
				If oldImage IsNot Nothing Then oldImage.Dispose()
			End Try
			CounterText = Nothing
			Return True
		End If
		Return False
	End Function
	Protected Overrides Sub Advance()
		MyBase.Advance()
		' Shown (4) and Hidden (3) fall back to Place (1), so the next draw recomputes the
		' position without rendering again. A pending Render (2) is kept so it is not lost.
		If _drawState >= CInt(StateHidden) Then _drawState = CInt(StatePlace)
	End Sub
	Friend Overrides Sub ApplyFlags(t As UInteger)
		' Any bit of this mask forces a re-render, but only for a badge whose state is not none.
		If (t And 16386UI) <> 0UI AndAlso _drawState > StateNone Then _drawState = CInt(StateRender)
	End Sub
	Private Sub RenderImage()
		Dim sorter As PlaceSorter = CT
		' The width is the text length times the per-character width. For example, 3 characters at
		' 7 give 21, which is then raised to the minimum size if smaller.
		Dim width As Integer = CInt(CSng(CounterText.Length * sorter.WZ.Width))
		Dim h As Integer
		If sorter.zsq Then
			h = mDPI.Px20
			If width < h Then width = h
		Else
			h = mDPI.Px22
			If width < h Then width = h
			h = mDPI.Px23
		End If
		w = width
		Dim newImage As Image = New Bitmap(width, h, Imaging.PixelFormat.Format32bppPArgb)
		Try
			Using gr As Graphics = Graphics.FromImage(newImage)
				gr.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
				gr.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
				gr.CompositingMode = Drawing2D.CompositingMode.SourceCopy
				If sorter.zsq Then
					gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
					gr.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
					Dim brush As Brush = GraphicsResources.WhiteBrush
					Using path As New Drawing2D.GraphicsPath
						GraphicsHelpers.AddRoundedRectangle(path, width, h, CSng(mDPI.ScaledFloat6), CSng(mDPI.ScaledFloat3))
						Monitor.Enter(brush)
						Try : gr.FillPath(brush, path) : Finally : Monitor.Exit(brush)
						End Try
					End Using
				Else
					gr.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
					gr.DrawImage(sorter.z196, 0, 0, width, h)
					Dim s11 As Integer = mDPI.Px11
					gr.DrawImage(sorter.Z195, 0, 0, s11, h)
					gr.DrawImage(sorter.Z1f0, (width - s11), 0, s11, h)
				End If
				gr.CompositingMode = Drawing2D.CompositingMode.SourceOver
				gr.DrawString(CounterText, sorter.CBT, sorter.Z1e7, New Rectangle(0, 0, width, h), GraphicsResources.CenteredEllipsisFormat)
			End Using
			' After the swap, newImage holds the previous bitmap, which Finally disposes. If
			' drawing throws, the fresh bitmap is disposed instead.
			newImage = Interlocked.Exchange(_image, newImage)
		Finally
			If newImage IsNot Nothing Then newImage.Dispose()
		End Try
	End Sub
	Private Function PlaceImage() As Boolean
		Dim sorter As PlaceSorter = CT
		Dim limit As Integer = sorter.Q6
		' Only badges narrower than Q6 are placed. Wider ones become Hidden and stay undrawn until
		' Advance or ApplyFlags changes the state.
		If w < sorter.Q6 Then
			If MN Then
				ty = sorter.MMG
				If w > mDPI.Px32 Then
					tx = sorter.MMZ
				Else
					tx = sorter.MMP - (w >> 1)
				End If
			Else
				Dim n As Integer
				If iM = 3 Then
					n = CFK
					ty = If(n = sorter.Q8, sorter.MMD, sorter.CCJ + n - mDPI.Px10)
					n = CFD
					' A column equal to the limit skips centering and jumps straight to right
					' alignment.
					If n = limit Then GoTo AlignRight
				Else
					n = ii.Height
					ty = If(n = sorter.Q8, sorter.MMD, sorter.CCJ + n - mDPI.Px10)
					n = ii.Width
					If n = limit Then GoTo AlignRight
				End If
				tx = sorter.CCI + n
				' Wide badges shift left by a fixed amount. Narrower ones are centered on the
				' anchor, so w = 20 shifts tx left by 10.
				tx -= If(w > mDPI.Px32, mDPI.Px16, w >> 1)
			End If
			If tx + w > sorter.MMQ Then
AlignRight:
				tx = sorter.MMQ - w
			End If
			' In right-to-left layouts the x position is mirrored across TJ.
			If Localizer.RTL Then tx = sorter.TJ - tx - w
			_drawState = CInt(StateShown)
			Return True
		End If
		_drawState = CInt(StateHidden)
		Return False
	End Function
	Private Function PrepareImage(i As Integer) As Boolean
		If i = StateRender Then
			Call RenderImage()
		ElseIf i <> StatePlace Then
			Return False
		End If
		Return PlaceImage()
	End Function
	Protected Sub DrawCounter(gr As Graphics, ByRef modeSet As Boolean)
		Dim l As Integer = _drawState
		' Shown draws at once, while Render and Place are prepared first. Hidden passes through
		' PrepareImage, which returns False for it, so it is not drawn.
		If l = StateShown OrElse l <> StateNone AndAlso PrepareImage(l) Then
			' modeSet is shared with the base drawing, so the compositing mode is set at most once
			' per pass.
			If modeSet = False Then
				modeSet = True
				gr.CompositingMode = Drawing2D.CompositingMode.SourceOver
			End If
			gr.DrawImage(_image, tx, ty)
		End If
	End Sub
	Friend Overrides Sub DrawImage(gr As Graphics, flag As Boolean, ByRef modeSet As Boolean)
		MyBase.DrawImage(gr, flag, modeSet)
		Call DrawCounter(gr, modeSet)
	End Sub
	Protected Overrides Sub ResetState()
		If _image IsNot Nothing Then _image.Dispose()
		_image = Nothing : CounterText = Nothing : _drawState = StateNone : tx = 0 : w = 0
		MyBase.ResetState()
	End Sub
End Class
