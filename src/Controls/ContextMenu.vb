Option Explicit On
Option Strict On
Option Infer Off
Option Compare Binary

Imports System
Imports System.Security
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.Control

Namespace Controls
''' <summary>
''' Native bitmaps for the unchecked and checked states; zero leaves the default mark. The menu
''' never frees these handles.
''' </summary>
Friend Class MenuItem
 Inherits System.Windows.Forms.MenuItem
 Friend UncheckedBitmap, CheckedBitmap As IntPtr
End Class

Friend NotInheritable Class ContextMenu
 Inherits System.Windows.Forms.ContextMenu

 Friend IsShowing As Boolean

 <DllImport("user32.dll", SetLastError:=False, ExactSpelling:=True, PreserveSig:=True, CallingConvention:=CallingConvention.Winapi, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
 <SuppressUnmanagedCodeSecurity>
 Private Shared Function SetMenuItemBitmaps(ByVal hMenu As IntPtr, ByVal position As Int32, ByVal flags As UInt32,
  <[In]()> Optional ByVal hUnchecked As IntPtr = Nothing, <[In]()> Optional ByVal hChecked As IntPtr = Nothing) As Boolean
 End Function

 <DllImport("user32.dll", SetLastError:=False, ExactSpelling:=True, PreserveSig:=True, CallingConvention:=CallingConvention.Winapi, BestFitMapping:=False, ThrowOnUnmappableChar:=False)>
 <SuppressUnmanagedCodeSecurity>
 Private Shared Function TrackPopupMenuEx(ByVal h As HandleRef, ByVal f As UInt32, ByVal x As Int32, ByVal y As Int32,
  ByVal o As HandleRef, ByVal p As IntPtr) As Boolean
 End Function

 ''' <summary>
 ''' Removes the handler from direct children only, not from submenus.
 ''' </summary>
 Friend Shared Sub DetachClickHandlers(ByVal items As Menu.MenuItemCollection, ByVal handler As EventHandler)
  Dim i As Int32 = items.Count
  While (i > 0)
   i -= 1
   Dim ch As System.Windows.Forms.MenuItem = (items(i))
   RemoveHandler ch.Click, handler
  End While
 End Sub

 ''' <summary>
 ''' Runs before every show, so the bitmaps reach the current native handles; submenus are handled
 ''' with their own handle, since positions are per menu.
 ''' </summary>
 Private Shared Sub RefreshChildren(ByVal GA As IntPtr, <[In]()> ByVal mi As Menu.MenuItemCollection)
  Dim il As Int32 = mi.Count
  Do While (il > 0)
   il -= 1
   Dim ch As System.Windows.Forms.MenuItem = (mi.Item(il))
   Dim mii As MenuItem = TryCast(ch, MenuItem)
   If (mii IsNot Nothing) Then
    If mii.Visible AndAlso ((mii.UncheckedBitmap <> IntPtr.Zero) OrElse (mii.CheckedBitmap <> IntPtr.Zero)) Then
     Dim pos As Int32 = 0
     For j As Int32 = 0 To mii.Index - 1
      If mi.Item(j).Visible Then pos += 1
     Next
     SetMenuItemBitmaps(GA, pos, &H404UI, mii.UncheckedBitmap, mii.CheckedBitmap)
    End If
   End If
   With ch.MenuItems
    If (.Count > 0) Then RefreshChildren(ch.Handle, ch.MenuItems)
   End With
  Loop
 End Sub

 Private Sub Track(ByVal CT As Control, ByVal x As Int32, ByVal y As Int32)
  Dim flags As UInt32
  Dim hMenu As IntPtr = Handle

  RefreshChildren(hMenu, MyBase.MenuItems)

  ' &H8000 is TPM_LAYOUTRTL, which mirrors the menu for right-to-left languages.
  If Localizer.RTL Then flags = &H8000UI
  ' TrackPopupMenuEx returns only after the menu closes, so IsShowing stays True the whole time.
  ' Under Mono Menu.Handle is 0 and TrackPopupMenuEx shows nothing; the framework's own
  ' Show (which also returns after the menu closes) takes the point in the control's coordinates.
  If IntPtr.Zero = hMenu Then
   ' Mono's menu takes its clicks only through the window of CT's form while that window is
   ' enabled, and Mono's modal loops (the main window's ShowDialog, any dialog) disable the windows
   ' of all forms of all threads; on such a window the menu stays open and takes no clicks. Like
   ' TrackPopupMenuEx on a disabled owner, the menu shows on the window enabled again.
   Dim xp As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI")
   xp.GetMethod("EnableWindow", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, New Object() {CT.FindForm().Handle, True})
   MyBase.Show(CT, CT.PointToClient(New Point(x, y)))
  Else
   TrackPopupMenuEx(New HandleRef(Me, hMenu), flags, x, y, New HandleRef(CT, CT.Handle), IntPtr.Zero)
  End If
 End Sub

 Friend Overloads Sub Show(ByVal C As Control, ByVal x As Int32, ByVal y As Int32)
  ' A second Show while a menu is open, for example from a handler, is ignored.
  If Not IsShowing Then
   IsShowing = True
   Track(C, x, y)
   IsShowing = False
  End If
 End Sub

 Friend Overloads Sub Show(c As Control, p As Point)
  If Not IsShowing Then
   IsShowing = True
   Track(c, p.X, p.Y)
   IsShowing = False
  End If
 End Sub
End Class
End Namespace
