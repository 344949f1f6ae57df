' Hosts a zero-sized, non-activating form whose handle receives MCI notifications for media played
' through windowPlayerMedia and the MCI alias npv, and which also serves as the output window when
' rendering video thumbnails through the alias npvt. CHZ and CH4 move the work onto the form's
' thread with Control.Invoke. HE plays one file and CHW plays a list, keeping any remaining items
' in rv so ffi can start the next one when a notification arrives. The shared field cuz holds the
' playback state: 0 is idle, 1 is playing, and any other value is the cr_ reason a stop was
' requested with. A stopper sets it only by compare-and-swap from 1, so only one stopper wins. ffi
' resets cuz to 0 and reports the outcome to the callback stored in CHF.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Threading

Partial NotInheritable Class lib_multimedia : Inherits SF

	''' <summary>
	''' Status codes stored in cuz and passed to CHF; cr_p (1) means playing, and each stop request
	''' swaps it for another code.
	''' </summary>
	Private Const cr_np As Int32 = 0
	Friend Const cr_p As Int32 = 1
	Friend Const cr_r As Int32 = 2
	Friend Const cr_s As Int32 = 3
	Friend Const cr_d As Int32 = 4
	Friend Const cr_e As Int32 = 5
	Friend Const cr_c As Int32 = 6
	Private Const qt_n As Byte = 0
	Private Const qt_w As Byte = 1
	Private Const qt_m As Byte = 2
	Private Const qt_o As Byte = 3

	Friend Class au : Inherits mdir.mfs
		Protected Overrides Function ims(ByVal e As String) As Byte
			Return mmm(e)
		End Function
	End Class
	Friend Shared fi As New au

	''' <summary>
	''' Must stay sorted under the mvr.cS comparer for the binary search in mmm; ct is parallel to
	''' it, so WAV maps to 1 and every other entry to 3.
	''' </summary>
	Private Shared kk1 As String() = {"AVI", "FLV", "M4A", "MKV", "MOV", "MP3", "MP4", "MPG", "OGG", "WAV", "WMA"}
	Private Shared ct As Int32() = {3, 3, 3, 3, 3, 3, 3, 3, 3, 1, 3}

	Private Shared mu As windowPlayerMedia
	Private Shared mi As IntPtr
	Private Shared a1, a2 As Int32
	Friend Shared CN As UInt64

#Region "Display"
	Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
		Get
			Return True
		End Get
	End Property

	Protected Overrides ReadOnly Property CreateParams() As CreateParams
		Get
			' Creates a window of zero size at the origin; with ShowWithoutActivation, showing it
			' does not activate it.
			Dim a As CreateParams = MyBase.CreateParams
			a.Style = &HE8000000
			a.ExStyle = &H80800A0
			a.ClassStyle = &H228
			a.Caption = "Multimedia frontend"
			a.X = 0
			a.Y = 0
			a.Width = 0
			a.Height = 0
			Return a
		End Get
	End Property

	Friend Sub New()
		With Me
			.SuspendLayout()
			.AutoScaleMode = AutoScaleMode.None
			.SizeGripStyle = SizeGripStyle.Hide
			.Icon = AP.Icon
			.ResumeLayout(False)
			.Show()
		End With
	End Sub
#End Region

#Region "Handle"
	Friend Shared DR As IntPtr

	Protected Overrides Sub CreateHandle()
		MyBase.CreateHandle()
		' DR is set once the handle exists; CHX gives it to MCI as the playback window for
		' thumbnails.
		DR = fh
	End Sub

	Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
		' When O2 is 2, a close by the user is cancelled; closes for other reasons go through.
		If O2 = 2 AndAlso e.CloseReason = CloseReason.UserClosing Then
			e.Cancel = True
		End If
		MyBase.OnFormClosing(e)
	End Sub
#End Region

#Region "Thread"
	Private Shared CGU As Int32() = New Int32(0 To 0) {}
	Private Shared CHD As New lb.Funct(Of Action(Of Int32), String, String, n0G, Boolean)(AddressOf HE)
	Private Shared CHK As New lb.Funct(Of Action(Of Int32), YGC(Of String, Byte), n0G, Boolean)(AddressOf CHW)
	Private Shared CGT As New lb.Funct(Of String, Bitmap)(AddressOf CHX)
	Private Shared CG2 As New MethodInvoker(AddressOf CXO)
	Private Shared FT As n0G
	Private Shared rv As YGC(Of String, Byte)
	Private Shared cuz As Int32
	Private Shared CHF As Action(Of Int32)


	''' <summary>
	''' Handles a notification while cuz &gt; 0. If cuz was 1, the media ended on its own, so cuz
	''' becomes 5 (cr_e); with a queue in rv, the next item is started, and items for which CHV
	''' returns 0 are skipped. Otherwise E0 holds the reason a stopper stored. The player stays open
	''' when E0 is 2, the code CHQ uses.
	''' </summary>
	Private Shared Sub ffi()
		Dim E0 As Int32 = Interlocked.CompareExchange(cuz, 5, 1)
		If rv Is Nothing Then
			CXO()
		Else
			If E0 = 1 Then
				Dim CUC As Boolean
				Dim Mq As windowPlayerMedia
				Try
					Dim k As String
					Dim CS As Byte
					Do
						Mq = mu
						CXO()
						If rv.D5(k, CS) Then
							If CHV(CS, k, FT) = 0 Then Continue Do
							CUC = True
							Return
						End If
						Exit Do
					Loop
				Finally
					' If no next item started, mu is cleared, and the player captured in Mq is
					' closed; the Do block runs once only so that Exit Do can skip a missing
					' player.
					If mu IsNot Nothing Then
						If Not CUC Then
							mu = Nothing
							Do
								If Mq Is Nothing Then Exit Do
								Mq.Close()
								Mq.Dispose()
								Exit Do
							Loop
						End If
					End If
				End Try
			End If
			rv = Nothing : FT = Nothing
		End If
		cuz = 0
		If E0 <> 2 Then
			If mu IsNot Nothing Then
				mu.Close()
				mu.Dispose()
				mu = Nothing
			End If
		End If
		' Example: a track that ends on its own gives E0 = 1, so the callback receives 5; a CGX
		' stop with the default gives 3.
		If CHF IsNot Nothing Then CHF.Invoke(If(E0 = cr_p, cr_e, E0))
		CHF = Nothing
	End Sub

	Protected Overrides Sub WndProc(ByRef m As Message)
		' &H3B9 is MM_MCINOTIFY, whose LParam is the device ID, so only notifications for mi are
		' handled; while CGR is set, one notification whose WParam equals lb.C6U is swallowed and
		' clears the flag.
		If m.Msg = &H3B9 Then
			If m.LParam = mi Then
				If CGR AndAlso m.WParam = lb.C6U Then
					CGR = False
				ElseIf cuz > 0 Then
					ffi()
				End If
			End If
			MyBase.DefWndProc(m)
		Else
			MyBase.WndProc(m)
		End If
	End Sub

	''' <summary>
	''' Example: "MP3" is found at index 5 and yields 3, and "WAV" yields 1; a name of another
	''' length, or one not in the table, yields 0.
	''' </summary>
	Friend Shared Function mmm(ByVal z As String) As Byte
		Dim x As Int32 = z.Length
		If x = 3 OrElse x = 4 Then
			x = Array.BinarySearch(kk1, 0, 11, z, mvr.cS)
			If x >= 0 Then Return CByte(ct(x))
		End If
		Return 0
	End Function

	Private Shared Sub CXO()
		API.mciSendString("close npv", IntPtr.Zero, 0, IntPtr.Zero)
	End Sub

	Friend Shared Sub fif()
		' Only the caller that swaps cuz from 1 to 6 (cr_c) closes the device, and only when a1 =
		' a2 and AP.zhe <= 0; ffi then reports 6.
		If a1 = a2 AndAlso AP.zhe <= 0 AndAlso Interlocked.CompareExchange(cuz, 6, 1) = 1 Then
			lb.ZML.Invoke(CG2)
		End If
	End Sub

	Friend Shared Sub CGX(Optional ByVal r As Int32 = 3)
		' Same as fif without the a1 = a2 test; r is the reason ffi later passes on, 3 (cr_s) by
		' default.
		If AP.zhe <= 0 AndAlso Interlocked.CompareExchange(cuz, r, 1) = 1 Then
			lb.ZML.Invoke(CG2)
		End If
	End Sub

    Friend Shared CGR, CGS As Boolean
    Friend Shared CGZ, CG0 As Int32

	Friend Function CHZ(<[In]()> ByVal DB As Action(Of Int32), ByVal AQ As String, ByVal AZ As String, ByVal ct As n0G) As Boolean
		Return DirectCast(Invoke(CHD, DB, AQ, AZ, ct), Boolean)
	End Function

	Private NotInheritable Class ns : Implements IComparer(Of String)
		Public Function Compare(ByVal x As String, ByVal y As String) As Int32 Implements IComparer(Of String).Compare
			Return -API.lOc(x, y)
		End Function
	End Class
	Friend Function CHZ(<[In]()> ByVal DB As Action(Of Int32), ByVal o As YGC(Of String, Byte), ByVal ct As n0G) As Boolean
		' The list is first ordered by ns, which negates API.lOc; if sK fails, nothing plays.
		If Not o.sK(New ns) OrElse Not DirectCast(Invoke(CHK, DB, o, ct), Boolean) Then Return False
		Return True
	End Function

	''' <summary>
	''' Stops current playback for a replacement: a swap of cuz from 1 to 2 closes the device, and
	''' DoEvents lets the notification reach ffi, which resets cuz. Returns True only if the state
	''' is idle afterwards.
	''' </summary>
	Private Shared Function CHQ() As Boolean
		If mu IsNot Nothing Then mu.zuq()
		If Interlocked.CompareExchange(cuz, 2, 1) = 1 Then CXO()
		Application.DoEvents()
		Return cuz <= 0
	End Function

	Private Shared Function CHW(ByVal C As Action(Of Int32), ByVal z As YGC(Of String, Byte), ByVal fg As n0G) As Boolean
		rv = Nothing
		' Items are taken with D5 until CHV returns nonzero; the callback is kept, and if items
		' remain, so are the list and FT, for ffi to continue.
		If cuz = 0 OrElse CHQ() Then
			Dim CUC As Boolean
			Dim Mq As windowPlayerMedia
			Try
				Dim v As String
				Dim k As Byte
				Do While z.D5(v, k)
					Mq = mu
					If CHV(k, v, fg) <> 0 Then
						CHF = C
						If z.Count > 0 Then FT = fg : rv = z
						CUC = True : Return True
					End If
				Loop
			Finally
				If mu IsNot Nothing Then
					If Not CUC Then
						mu = Nothing
						Do
							If Mq Is Nothing Then Exit Do
							Mq.Close()
							Mq.Dispose()
							Exit Do
						Loop
					End If
				End If
			End Try
			' Reached when nothing started.
			CXO()
		End If
		Return False
	End Function

	Private Shared Function HE(ByVal C As Action(Of Int32), ByVal AQ As String, ByVal AZ As String, ByVal fg As n0G) As Boolean
		' A type of 0 from mmm means the extension in AZ is not listed, so nothing plays.
		Dim q As Byte = mmm(AZ)
		rv = Nothing
		Dim Mq As windowPlayerMedia = mu
		Dim Done As Boolean
		Try
			If q > 0 AndAlso (cuz = 0 OrElse CHQ()) AndAlso CHV(q, AQ, fg) <> 0 Then
				CHF = C
				Done = True : Return True
			End If
		Finally
			' Unless playback started, mu is cleared and the player captured before the attempt is
			' disposed.
			If mu IsNot Nothing AndAlso Not Done Then mu = Nothing
			If mu Is Nothing Then
				Do
					If Mq Is Nothing Then Exit Do
					Mq.Close()
					Mq.Dispose()
					Exit Do
				Loop
			End If
		End Try
		CXO()
		Return False
	End Function

	''' <summary>
	''' Tries MPEGVideo, then AVIVideo, mutes audio, and reads the destination as four
	''' space-separated numbers; the last two give the bitmap's width and height. It also reads the
	''' length in milliseconds.
	''' </summary>
	Private Shared Function CHX(ByVal F2 As String) As Bitmap
		Dim oo, iy As Bitmap
		Dim jTW, jTS As Int32
		Try
			If API.mciSendString("open """ & F2 & """ type MPEGVideo alias npvt wait", IntPtr.Zero, 0, IntPtr.Zero) = 0 OrElse API.mciSendString("open """ & F2 & """ type AVIVideo alias npvt wait", IntPtr.Zero, 0, IntPtr.Zero) = 0 Then
				Try
					Dim drawn As Boolean
					Try
						API.mciSendString("Setaudio npvt off", IntPtr.Zero, 0, IntPtr.Zero)
						If API.mciSendString("Set npvt time format milliseconds wait", IntPtr.Zero, 0, IntPtr.Zero) <> 0 OrElse
							API.mciSendString("window npvt handle " & DR.ToString & " wait", IntPtr.Zero, 0, IntPtr.Zero) <> 0 Then Return Nothing
						Dim r1 As IntPtr = API.gAM(0UI, lb.t24)
						Dim VQX As String
						Try
							If API.mciSendString("Where npvt destination wait", r1, 1024, IntPtr.Zero) <> 0 Then Return Nothing
							VQX = Marshal.PtrToStringUni(r1)
							If String.IsNullOrEmpty(VQX) Then Return Nothing
							Dim VQQ As String() = VQX.Split(" "c)
							If VQQ.Length = 4 AndAlso Int32.TryParse(VQQ(2), jTW) AndAlso jTW > 0 AndAlso
								Int32.TryParse(VQQ(3), jTS) AndAlso jTS > 0 AndAlso
								API.mciSendString("Status npvt length wait", r1, 1024, IntPtr.Zero) = 0 Then
								VQX = Marshal.PtrToStringUni(r1)
							Else
								Return Nothing
							End If
						Finally
							API.GlobalFree(r1)
						End Try
						Dim am As UInt64
						If Not String.IsNullOrEmpty(VQX) AndAlso UInt64.TryParse(VQX, am) AndAlso am <> 0 Then
							' The frame comes from a twentieth of the length: for 60000 ms, play
							' runs from 3000 to 4000 and is paused before drawing through the
							' bitmap's device context.
							am \= 20UL
							API.mciSendString("play npvt from " & am.ToString(Nothing, Nothing) & " to " & (am + 1000UL).ToString(Nothing, Nothing), IntPtr.Zero, 0, IntPtr.Zero)
							API.mciSendString("pause npvt wait", IntPtr.Zero, 0, IntPtr.Zero)
							iy = mioo.cI(jTW, jTS)
							Dim mf As Graphics = Graphics.FromImage(iy)
							Dim m As IntPtr
							Try
								m = mf.GetHdc
								Try
									API.mciSendString("update npvt hdc " & m.ToString & " wait", IntPtr.Zero, 0, IntPtr.Zero)
									drawn = True
								Finally
									mf.ReleaseHdc(m)
								End Try
							Finally
								mf.Dispose()
							End Try
						End If
					Finally
						' Closes npvt on every path, including the early returns.
						API.mciSendString("close npvt", IntPtr.Zero, 0, IntPtr.Zero)
					End Try
					If Not drawn Then Return Nothing
					With iy
						Const BZP As Int32 = 0
						Const MN As Int32 = BZP
						Dim a3 As Rectangle = New Rectangle(BZP, MN, jTW, jTS)
						Dim sn As BitmapData = .LockBits(a3, ImageLockMode.[ReadOnly], PixelFormat.Format32bppPArgb)
						' An all-zero frame counts as blank. Pixels are copied into 64- or 32-bit
						' words, chosen by sys.DE2, and any nonzero word keeps the bitmap.
						' Example: a stride of 400 and a height of 3 give 1200 bytes, which is 150
						' longs or 300 ints.
						Dim MT As Int32 = jTS * sn.Stride
						If sys.DE2 Then
							jTS = MT + 7 >> 3
							Dim Bz As Int64() = New Int64(0 To jTS - 1) {}
							mdyn.mm9.Invoke(Bz, sn.Scan0, MT)
							iy.UnlockBits(sn)
							MT = 0
							Do While MT < jTS
								If Bz(MT) <> 0 Then oo = iy : Exit Do
								MT += 1
							Loop
						Else
							jTS = MT + 3 >> 2
							Dim BZ As Int32() = New Int32(0 To jTS - 1) {}
							mdyn.mm8.Invoke(BZ, sn.Scan0, MT)
							iy.UnlockBits(sn)
							MT = 0
							Do While MT < jTS
								If BZ(MT) <> 0 Then oo = iy : Exit Do
								MT += 1
							Loop
						End If
					End With
				Finally
					' A blank or unfinished render is disposed, so the caller gets Nothing.
					If iy IsNot Nothing AndAlso oo IsNot iy Then iy.Dispose()
				End Try
			End If
		Catch E As Exception
			If oo IsNot Nothing Then oo.Dispose()
			Throw E
		End Try
		Return oo
	End Function

	Friend Function CH4(ByVal F2 As String) As Bitmap
		' Locking CGU serializes callers, because every render shares the npvt alias.
		SyncLock CGU
			Return DirectCast(Invoke(CGT, F2), Bitmap)
		End SyncLock
	End Function

#End Region

End Class
