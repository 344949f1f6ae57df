Option Explicit On
Option Strict On
Option Infer Off
Option Compare Binary

Imports System
Imports System.Drawing
Imports System.Windows.Forms.Control
Imports System.Windows.Forms.LinkLabel

Namespace Controls
''' <summary>
''' Link label whose links always use the system hot-track color and whose hand cursor comes from
''' SystemMonitor.HandCursor.
''' </summary>
Friend NotInheritable Class LinkLabel
 Inherits System.Windows.Forms.LinkLabel

 Private Const WM_SETCURSOR As Int32 = &H20

 Private cursor_changed As Boolean

 Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
  ' While a link is hovered the message is swallowed, so the base class cannot replace the cursor
  ' set here.
  If m.Msg = WM_SETCURSOR Then
   If ReferenceEquals(OverrideCursor, Cursors.Hand) Then
    ' SetCursor runs once per hover; the flag clears as soon as the override cursor stops being
    ' the hand.
    If Not cursor_changed Then
     cursor_changed = True
     API.SetCursor(SystemMonitor.HandCursor)
    End If
    Exit Sub
   Else
    cursor_changed = False
   End If
  End If
  MyBase.WndProc(m)
 End Sub

 ' The link's text is measured when the handle is made and drawn in OnPaint, through pango, which
 ' is not safe from several threads at once: both under the places' paint lock, since a place's
 ' thread shows its sorting dialog while the others paint.
 Protected Overrides Sub CreateHandle()
  SyncLock PlaceSorter._paintLock : MyBase.CreateHandle() : End SyncLock
 End Sub

 Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
  SyncLock PlaceSorter._paintLock : MyBase.OnPaint(e) : End SyncLock
 End Sub

 ''' <summary>
 ''' Tilde pairs mark links and are removed: "Open ~help~ now" shows "Open help now" with one link
 ''' at 5, length 4. An unpaired or empty pair adds no link.
 ''' </summary>
 Friend Sub SetLinkText(ByVal t As String)
  Const c126 As Char = "~"c

  Dim b As Boolean,
      ch As Char,
      i As Integer,
      n As Integer = t.Length,
      cb As Integer, p As Integer,
      a() As Char = New Char(n - 1) {}
  Dim linkList As LinkCollection = Me.Links

  While (i < n)
   ch = t(i)
   i += 1

   If (ch = c126) Then 'tilde
    If b Then
     b = False
     If (cb > p) Then linkList.Add(p, cb - p)
    Else
     b = True
     p = cb
    End If
   Else
    a(cb) = ch
    cb += 1
   End If
  End While

  ' When only tildes were given, Text keeps the original string and the link area spans all of it.
  If (cb > 0) Then
   t = New String(a, 0, cb)
  Else
   LinkArea = New LinkArea(0, n)
  End If

  linkList = Nothing

  Text = t
 End Sub

 Private Sub SetLinkColors()
  ' All three states share HotTrack, so visited or pressed links never change color.
  Dim cw As Color = SystemColors.HotTrack
  LinkColor = cw
  ActiveLinkColor = cw
  VisitedLinkColor = cw
 End Sub

 Protected Overrides Sub OnSystemColorsChanged(e As EventArgs)
  MyBase.OnSystemColorsChanged(e)
  SetLinkColors()
 End Sub

 Public Sub New()
  MyBase.New()
  Font = SystemMonitor.BaseMessageFont
  LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
  SetLinkColors()
 End Sub
End Class
End Namespace
