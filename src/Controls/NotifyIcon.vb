' Manages one shell notification-area icon for the window of an AppCore. The constructor adds it,
' UM changes its tip text, the two Show overloads post a message with the CL and FE texts, ZL
' reads its screen rectangle, and Dispose removes it. Every call picks a payload by
' SystemMonitor.OsVersionIndex: below 2 it uses the shorter C98 layout through ZSN, from 2 up the
' longer C95 through ZSNV, and above 2 it also fills the UE guid. The four events are raised only
' when WndProc is called with their message codes.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace Controls
  ''' <summary>
  ''' Wraps one tray icon addressed by the window handle CT and the fixed id uid, plus UE when
  ''' SystemMonitor.OsVersionIndex &gt; 2. Every call repeats these so the shell finds the same icon.
  ''' </summary>
  Friend NotInheritable Class NotifyIcon : Implements IDisposable
    ''' <summary>
    ''' Sent in every payload as the fixed id; together with CT it names the icon, so add, modify,
    ''' delete and the rectangle lookup all reach the same entry.
    ''' </summary>
    Private Const uid As UInt32 = 4902

    Private CT As IntPtr
    ''' <summary>
    ''' Icon handle used as the tray image on each add from DAE; this class never creates or
    ''' destroys it.
    ''' </summary>
    Private i As IntPtr
    ''' <summary>
    ''' Current tip text. UM overwrites it, so a later re-add from DAE shows the latest text.
    ''' </summary>
    Private UG As String
    ''' <summary>
    ''' Copied into the UQ field of every add, modify and Show payload.
    ''' </summary>
    Private F8 As Int32
    ''' <summary>
    ''' Id passed to the most recent Show, handed to C72 handlers when that message code arrives in
    ''' WndProc.
    ''' </summary>
    Private aid As Int32
    Private UE As Guid
    ''' <summary>
    ''' Kept in a field so GB can remove the same delegate it added; GB swaps it to Nothing so that
    ''' teardown runs once.
    ''' </summary>
    Private FS As New ShellLauncher.DDTEventHandler(AddressOf DAE)

    <StructLayout(LayoutKind.Sequential)>
    Private NotInheritable Class NY
      Friend s As Int32
      Friend h As IntPtr
      Friend u As UInt32
      Friend g As Guid

      Public Sub New(<[In]> ByRef g As Guid)
        s = Marshal.SizeOf(Me)
        Me.g = g
      End Sub

      Public Sub New(ByVal h As IntPtr, ByVal u As UInt32)
        s = Marshal.SizeOf(Me)
        With Me
          .h = h : .u = u
        End With
      End Sub

    End Class

    ''' <summary>
    ''' Both imports bind the same export and differ only in payload class, so the marshaler sends
    ''' either the C98 fields or the longer C95 fields.
    ''' </summary>
    <DllImport("Shell32.dll", EntryPoint:="Shell_NotifyIconW", ExactSpelling:=True, CharSet:=CharSet.Unicode,
          BestFitMapping:=False, ThrowOnUnmappableChar:=False),
     SuppressUnmanagedCodeSecurity>
    Private Shared Function ZSN(
                       ByVal m As Int32,
                       ByVal d As C98
                      ) As Int32
    End Function

    <DllImport("Shell32.dll", EntryPoint:="Shell_NotifyIconW", ExactSpelling:=True, CharSet:=CharSet.Unicode,
          BestFitMapping:=False, ThrowOnUnmappableChar:=False),
     SuppressUnmanagedCodeSecurity>
    Private Shared Function ZSNV(
                       ByVal m As Int32,
                       ByVal d As C95
                      ) As Int32
    End Function

    ''' <summary>
    ''' Returns 0 on success, which is what ZL tests; d receives the icon's rectangle.
    ''' </summary>
    <DllImport("Shell32.dll", EntryPoint:="Shell_NotifyIconGetRect", ExactSpelling:=True,
       BestFitMapping:=False, ThrowOnUnmappableChar:=False),
     SuppressUnmanagedCodeSecurity>
    Private Shared Function NG(
                       <[In]> ByVal m As NY,
                       <Out> ByRef d As API.NativeRect
                      ) As Int32
    End Function

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Class C98
      Friend A7 As Int32
      Friend hnd As IntPtr
      Friend id As UInt32
      Friend flg As UInt32
      Friend UQ As Int32
      Friend icon As IntPtr
      <MarshalAs(UnmanagedType.ByValTStr,
                 SizeConst:=128)>
      Friend KM As String
      Friend st As Int32
      Friend stM As Int32
      <MarshalAs(UnmanagedType.ByValTStr,
                 SizeConst:=256)>
      Friend FE As String
      Friend DAO As UInt32
      <MarshalAs(UnmanagedType.ByValTStr,
                 SizeConst:=64)>
      Friend CL As String
      Friend UK As Int32
    End Class

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private NotInheritable Class C95 : Inherits C98
      Friend UE As Guid
      Friend DAN As IntPtr
    End Class

    Public Event C85()
    Public Event C72(ByVal id As Int32)
    Public Event C71()
    Public Event C8A()

    ''' <summary>
    ''' Runs the call on a new lowest-priority background STA thread, so the caller returns without
    ''' waiting for the shell. Only the C98 branches of UM and Show use it.
    ''' </summary>
    Private Shared Sub C8J(ByVal m As Int32, ByVal d As C98)
      Dim zWc As New Threading.Thread(AddressOf Z6f)
      With zWc
        .IsBackground = True
        .Priority = Threading.ThreadPriority.Lowest
        .SetApartmentState(Threading.ApartmentState.STA)
        .Start(New Z87(m, d))
      End With
    End Sub

    ''' <summary>
    ''' Same as C8J for the C95 layout; only the two Show overloads use it.
    ''' </summary>
    Private Shared Sub C99(ByVal m As Int32, ByRef d As C95)
      Dim zWc As New Threading.Thread(AddressOf Z47)
      With zWc
        .IsBackground = True
        .Priority = Threading.ThreadPriority.Lowest
        .SetApartmentState(Threading.ApartmentState.STA)
        .Start(New Z57(m, d))
      End With
    End Sub

    ''' <summary>
    ''' Thread entry. Any exception from the call is swallowed, so a failed update is silent.
    ''' </summary>
    Private Shared Sub Z6f(ByVal d As Object)
      Try
        With CType(d, Z87)
          ZSN(.m, .d)
        End With
      Catch
      End Try
    End Sub

    Private Shared Sub Z47(ByVal d As Object)
      Try
        With CType(d, Z57)
          ZSNV(.m, .d)
        End With
      Catch
      End Try
    End Sub

    <StructLayout(LayoutKind.Sequential)>
    Private NotInheritable Class Z87
      Friend m As Int32
      Friend d As C98
      Public Sub New(ByVal m As Int32, <[In]> ByVal d As C98)
        With Me
          .m = m : .d = d
        End With
      End Sub
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Private NotInheritable Class Z57
      Friend m As Int32
      Friend d As C95
      Public Sub New(ByVal m As Int32, <[In]> ByVal d As C95)
        With Me
          .m = m : .d = d
        End With
      End Sub
    End Class

    Private Const M85 As Int32 = &H404
    Private Const M72 As Int32 = &H405
    Private Const M71 As Int32 = &H205
    Private Const M8A As Int32 = &H201

    ''' <summary>
    ''' Any value other than the four codes is ignored. C72 receives aid, the id given to the last
    ''' Show.
    ''' </summary>
    Friend Sub WndProc(ByVal i As Int64)
      Select Case i
      Case M85 : RaiseEvent C85()
      Case M72 : RaiseEvent C72(aid)
      Case M71 : RaiseEvent C71()
      Case M8A : RaiseEvent C8A()
      End Select
    End Sub

    ''' <summary>
    ''' Sends message 2 synchronously with only the identity fields: CT, uid, and UE above index 2.
    ''' Errors are ignored.
    ''' </summary>
    Private Sub zxi()
      Try
        If SystemMonitor.OsVersionIndex >= 2 Then
          Dim a As New C95()
          With a
            .id = uid
            .hnd = CT 'Shell_NotifyIcon 2
            If SystemMonitor.OsVersionIndex > 2 Then
              .UE = UE : .UK = &H20%
            End If
            ' Measured after the fields are set; a C95 measures larger than a C98, which tells the
            ' callee which layout arrived.
            .A7 = Marshal.SizeOf(a)
            ZSNV(2, a)
          End With
        Else
          Dim b As New C98()
          With b
            .id = uid
            .hnd = CT 'Shell_NotifyIcon delete
            .A7 = Marshal.SizeOf(b)
            ZSN(2, b)
          End With
        End If
      Catch
      End Try
    End Sub

    Friend Sub GB() Implements IDisposable.Dispose
      ' Exchange hands the delegate only to the first caller, so unhooking and deletion happen
      ' once even when Dispose is repeated or concurrent.
      Dim zc As ShellLauncher.DDTEventHandler =
        Threading.Interlocked.Exchange(FS, Nothing)
      If zc IsNot Nothing Then
        RemoveHandler ShellLauncher.DDT, zc
        ' The icon is deleted only when Startup.CrashState is 4 or less.
        If Startup.CrashState <= 4 Then zxi()
        GC.SuppressFinalize(Me)
      End If
    End Sub

    ''' <summary>
    ''' Also wired to ShellLauncher.DDT, so the icon is added again, with the current text in UG, each time
    ''' that event fires.
    ''' </summary>
    Friend Sub DAE()
      If SystemMonitor.OsVersionIndex >= 2 Then
        Dim a As New C95()
        With a
          ' Full add payload: icon i, tip UG and F8 are all included. The modify in UM leaves the
          ' icon out.
          .icon = i : .flg = 7 : .hnd = CT : .UQ = F8
          .KM = UG : .id = uid
          If SystemMonitor.OsVersionIndex > 2 Then
            .UE = UE : .UK = &H20%
          End If
          .DAO = 4
          .A7 = Marshal.SizeOf(a)
          ZSNV(0, a)
        End With

        'setversion
        a = New C95()
        ' Sent right after message 0 with only identity fields, so it targets the entry just
        ' added.
        With a
          .id = uid
          .hnd = CT
          .DAO = 4 'Version 4
          If SystemMonitor.OsVersionIndex > 2 Then
            .UE = UE : .UK = &H20%
          End If
          .A7 = Marshal.SizeOf(a)
          ZSNV(5, a)
        End With
      Else
        Dim b As New C98()
        With b
          .icon = i : .flg = 7 : .hnd = CT : .UQ = F8
          .KM = UG : .id = uid
          .A7 = Marshal.SizeOf(b)
          ZSN(0, b)
        End With
      End If
    End Sub

    ''' <summary>
    ''' Order matters here. Fields and UE are set before DAE so the first add carries them, and the
    ''' DDT handler is attached afterwards, so each firing re-adds an icon with its data already
    ''' filled in.
    ''' </summary>
    Public Sub New(<[In]> ByVal k As AppCore,
                   <[In]> ByVal m As IntPtr, <[In]> ByVal Uq As String,
                          ByVal F9 As Int32)
      MyBase.New()
      CT = k.Handle : i = m : UG = Uq : F8 = F9
      ' Each instance gets its own UE when SystemMonitor.OsVersionIndex > 2.
      If SystemMonitor.OsVersionIndex > 2 Then UE = Guid.NewGuid
      DAE()
      AddHandler ShellLauncher.DDT, FS
    End Sub

    ''' <summary>
    ''' Stores the text first so later re-adds keep it. From index 2 up it sends message 1 and then
    ''' message 5 synchronously; below 2 message 1 runs on a background thread. Unlike DAE, UK stays
    ''' 0 here.
    ''' </summary>
    Public Sub UM(ByVal AG As String)
      UG = AG
      If SystemMonitor.OsVersionIndex >= 2 Then
        Dim a As New C95()
        With a
          .flg = 5 : .hnd = CT : .KM = UG : .UQ = F8 : .id = uid
          If SystemMonitor.OsVersionIndex > 2 Then
            .UE = UE
          End If
          .DAO = 4
          .A7 = Marshal.SizeOf(a)
          ZSNV(1, a)
        End With

        'setversion
        a = New C95()
        With a
          .id = uid
          .hnd = CT
          .DAO = 4 'Version 4
          If SystemMonitor.OsVersionIndex > 2 Then
            .UE = UE
          End If
          .A7 = Marshal.SizeOf(a)
          ZSNV(5, a)
        End With
      Else
        Dim b As New C98()
        With b
          .flg = 5 : .UQ = F8 : .hnd = CT : .KM = UG : .id = uid
          .A7 = Marshal.SizeOf(b)
          C8J(1, b)
        End With
      End If
    End Sub

    ''' <summary>
    ''' True only when SystemMonitor.OsVersionIndex &gt; 2 and the call returns 0. Any exception gives False.
    ''' </summary>
    Friend Function ZL(ByRef z As API.NativeRect) As Boolean
      If SystemMonitor.OsVersionIndex > 2 Then
        Try
          ' The rectangle is looked up by CT and uid only; NY carries no UE.
          Return NG(New NY(CT, uid), z) = 0
        Catch
          Return False
        End Try
      Else
        Return False
      End If
    End Function

    ''' <summary>
    ''' The icon's handle goes to DAN from index 2 up, and below 2 into the tray image field. UK
    ''' combines bits: &amp;H34 is &amp;H14 plus the &amp;H20 bit that accompanies UE above index 2.
    ''' Any exception, such as from a Nothing icon, is swallowed and nothing is sent.
    ''' </summary>
    Friend Sub Show(ByVal CL As String, ByVal FE As String, ByRef icon As System.Drawing.Icon,
                  ByVal id As Int32)
      If SystemMonitor.OsVersionIndex >= 2 Then
        Dim a As New C95()
        With a
          Try
            aid = id
            .CL = CL : .hnd = CT : .UQ = F8 : .id = uid
            If SystemMonitor.OsVersionIndex > 2 Then
              .UE = UE : .UK = &H34%
            Else
              .UK = &H14%
            End If
            .FE = FE : .flg = &H91 : .DAN = icon.Handle
            .A7 = Marshal.SizeOf(a)
            C99(1, a)
          Catch
          End Try
        End With
      Else
        Dim b As New C98()
        With b
          Try
            aid = id : .icon = icon.Handle : .CL = CL : .hnd = CT : .UQ = F8
            .id = uid : .UK = &H14% : .FE = FE : .flg = &H11
            .A7 = Marshal.SizeOf(b)
            C8J(1, b)
          Catch
          End Try
        End With
      End If
    End Sub

    ''' <summary>
    ''' Same as the overload above but without an icon: UK is &amp;H30 (&amp;H10 plus the &amp;H20
    ''' bit) above index 2, and &amp;H10 otherwise.
    ''' </summary>
    Friend Sub Show(ByVal CL As String, ByVal FE As String, ByVal id As Int32)
      If SystemMonitor.OsVersionIndex >= 2 Then
        Dim a As New C95()
        With a
          Try
            aid = id
            .CL = CL : .hnd = CT : .UQ = F8 : .id = uid
            If SystemMonitor.OsVersionIndex > 2 Then
              .UE = UE : .UK = &H30%
            Else
              .UK = &H10%
            End If
            .FE = FE : .flg = &H91
            .A7 = Marshal.SizeOf(a)
            C99(1, a)
          Catch
          End Try
        End With
      Else
        Dim b As New C98()
        With b
          Try
            aid = id : .CL = CL : .hnd = CT : .UQ = F8 : .id = uid : .UK = &H10%
            .FE = FE : .flg = &H11
            .A7 = Marshal.SizeOf(b)
            C8J(1, b)
          Catch
          End Try
        End With
      End If
    End Sub

  End Class
End Namespace
