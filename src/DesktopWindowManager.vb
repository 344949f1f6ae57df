' Wraps Desktop Window Manager calls from dwmapi.dll in small Boolean helpers, each returning True
' only when the native call returns 0. The blur helpers build a BlurBehind whose flag bits tell
' the API which fields to read. The attribute helpers pass a fixed attribute id with the value 1,
' and ExtendFrame passes margins through API.NativeRect. TryGetColorization reads the accent
' colour and falls back to the registry when the API colour is not used.
Option Explicit On
Option Infer Off
Imports System.Runtime.InteropServices, System.Drawing, System.Security
Friend Module DesktopWindowManager

#Region "Structs"

    ''' <summary>
    ''' This is a class with sequential layout, so passing it ByVal to the Declare functions
    ''' marshals a pointer to the native blur-behind structure, and the fields must stay in this
    ''' order. Flags is a bitmask that says which other fields the API reads, so fields a
    ''' constructor leaves at their defaults are still part of a complete structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend NotInheritable Class BlurBehind
        Friend ReadOnly Flags As Integer
        Friend ReadOnly Enable As Boolean
        Friend ReadOnly BlurRegion As IntPtr
        Friend ReadOnly TransitionOnMaximized As Boolean
        Public Sub New(ByVal dwFlags As Integer, ByVal fEnable As Boolean, ByVal hRgnBlur As IntPtr)
            Me.Flags = dwFlags
            Me.Enable = fEnable
            Me.BlurRegion = hRgnBlur
        End Sub
        Public Sub New(ByVal dwFlags As Integer, ByVal fEnable As Boolean, ByVal fTransitionOnMaximized As Boolean)
            Me.Flags = dwFlags
            Me.Enable = fEnable
            Me.TransitionOnMaximized = fTransitionOnMaximized
        End Sub
        Public Sub New(ByVal dwFlags As Integer, ByVal fEnable As Boolean)
            Me.Flags = dwFlags
            Me.Enable = fEnable
        End Sub
        Public Sub New(ByVal dwFlags As Integer)
            Me.Flags = dwFlags
        End Sub
    End Class

#End Region

    <SuppressUnmanagedCodeSecurity()> _
    Private Declare Function DwmGetColorizationColor Lib "dwmapi.dll" Alias "DwmGetColorizationColor" (ByRef ColorizationColor As UInteger, ByRef ColorizationOpaqueBlend As Boolean) As Integer
    <SuppressUnmanagedCodeSecurity()> _
    Private Declare Function DwmEnableBlurBehindWindow Lib "dwmapi.dll" (ByVal hWnd As IntPtr, ByVal pBlurBehind As BlurBehind) As Integer
    <SuppressUnmanagedCodeSecurity()> _
    Private Declare Function DwmExtendFrameIntoClientArea Lib "dwmapi.dll" (ByVal hwnd As IntPtr, <[In]()> ByRef pMargins As API.NativeRect) As Integer
    <SuppressUnmanagedCodeSecurity()> _
    Friend Declare Function DwmIsCompositionEnabled Lib "dwmapi.dll" (ByRef enabled As Boolean) As Integer
    <SuppressUnmanagedCodeSecurity()> _
    Private Declare Function DwmSetWindowAttribute Lib "dwmapi.dll" (ByVal hnd As IntPtr, ByVal attr As Integer, <[In]()> ByRef value As Integer, ByVal size As Integer) As Integer

    ''' <summary>
    ''' Returns True only when the API call succeeds and reports no opaque blend; on failure c is
    ''' left untouched and False is returned. Even on success, c can stay unchanged if the registry
    ''' fallback finds no Integer value.
    ''' </summary>
    Friend Function TryGetColorization(ByRef c As Color) As Boolean
        Dim color_ As ColorHelper.ArgbValue
        color_ = Nothing
        Dim ob As Boolean
        If DwmGetColorizationColor(color_.ArgbUnsigned, ob) = 0 Then
            ob = Not ob
            ' A zero alpha or an OS index below 4 sends the code to the DWORD stored under the
            ' user's DWM key. A registry DWORD comes back boxed as Integer, which is why TypeOf
            ' guards the conversion.
            If color_.Alpha = 0 OrElse SystemMonitor.OsVersionIndex < 4 Then
                Dim OC As Object
                Using key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\DWM", _
                     Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree, System.Security.AccessControl.RegistryRights.QueryValues)
                    If key IsNot Nothing Then
                        OC = key.GetValue("ColorizationColor", Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
                    End If
                End Using
                If Not OC Is Nothing AndAlso TypeOf OC Is Integer Then c = Color.FromArgb(CInt(OC))
            Else
                c = Color.FromArgb(color_.Argb)
            End If
        End If
        Return ob
    End Function
    Friend Function EnableBlur(ByVal hnd As IntPtr) As Boolean
        ' Flag 1 alone makes the API read only Enable, with no region, so blur covers the whole
        ' window.
        Return DwmEnableBlurBehindWindow(hnd, New BlurBehind(1, True)) = 0
    End Function
    Friend Function EnableBlurWithRegion(ByVal hnd As IntPtr, ByVal rgBlur As IntPtr) As Boolean
        ' Flags 3 adds the region bit, so the blur is limited to the region handle rgBlur.
        Return DwmEnableBlurBehindWindow(hnd, New BlurBehind(3, True, rgBlur)) = 0
    End Function
    Friend Function DisableBlurBehind(ByVal hnd As IntPtr) As Boolean
        ' Same flag as EnableBlur, but Enable is left False, which turns blur off.
        Return DwmEnableBlurBehindWindow(hnd, New BlurBehind(1)) = 0
    End Function
    Friend Function DisableTransitions(ByVal hnd As IntPtr) As Boolean
        ' The attribute value 1 is passed by reference as a 4-byte Integer, with its size taken
        ' from Marshal.SizeOf.
        Return DwmSetWindowAttribute(hnd, 3, 1, Marshal.SizeOf(GetType(Integer))) = 0
    End Function
    Friend Function EnableNcPaint(ByVal hnd As IntPtr) As Boolean
        Return DwmSetWindowAttribute(hnd, 4, 1, Marshal.SizeOf(GetType(Integer))) = 0
    End Function
    Friend Function EnableBackdropFlag(ByVal hnd As IntPtr) As Boolean
        Return DwmSetWindowAttribute(hnd, 8, 1, Marshal.SizeOf(GetType(Integer))) = 0
    End Function
    Friend Function EnableBlurBehindDefault(ByVal hnd As IntPtr) As Boolean
        Return DwmEnableBlurBehindWindow(hnd, New BlurBehind(5, True)) = 0
    End Function
    Friend Function ExtendFrame(ByVal hnd As IntPtr, ByVal left As Integer, ByVal right As Integer, ByVal top As Integer, ByVal bottom As Integer) As Boolean
        ' The arguments reach the API.NativeRect constructor in left, right, bottom, top order,
        ' and the structure is passed by reference as the margins to extend.
        Return DwmExtendFrameIntoClientArea(hnd, New API.NativeRect(left, right, bottom, top)) = 0
    End Function

End Module
