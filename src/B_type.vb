Partial Friend Module AppConfig

''' <summary>
''' Same shapes as the generic Action delegates of matching arity.
''' </summary>
Friend Delegate Sub Action(Of t1, t2)(ByVal a As t1, ByVal b As t2)
Friend Delegate Sub Action(Of t1, t2, t3)(ByVal a As t1, ByVal b As t2, ByVal c As t3)
Friend Delegate Sub Action(Of t1, t2, t3, t4)(ByVal a As t1, ByVal b As t2, ByVal c As t3, ByVal d As t4)

Friend Delegate Sub Action(Of t1, t2, t3, t4, t5)(ByVal a As t1, ByVal b As t2, ByVal c As t3, ByVal d As t4, ByVal e As t5)

''' <summary>
''' The last type parameter is the return type, so Funct(Of t1, t2) takes a t1 and returns a t2.
''' </summary>
Friend Delegate Function Funct(Of t1, t2)(ByVal a As t1) As t2
Friend Delegate Function Funct(Of t1, t2, t3)(ByVal a As t1, ByVal b As t2) As t3
Friend Delegate Function Funct(Of t1, t2, t3, t4)(ByVal a As t1, ByVal b As t2, ByVal c As t3) As t4
Friend Delegate Function Funct(Of t1, t2, t3, t4, t5)(ByVal a As t1, ByVal b As t2, ByVal c As t3, ByVal d As t4) As t5

' Callback
Friend Delegate Sub IndexedCallback(ByVal i As IntPtr, ByVal b As Boolean)
''' <summary>
''' All arguments are raw IntPtr values, so callers own any marshalling.
''' </summary>
Friend Delegate Function QuadNativeCallback(ByVal a As IntPtr, ByVal b As IntPtr, ByVal c As IntPtr, ByVal d As IntPtr) As Boolean

Friend Delegate Function NativeFactory(ByVal a As Integer, ByVal b As IntPtr, ByVal c As IntPtr) As IntPtr

Friend Delegate Function NativeTransform(ByVal a As IntPtr, ByVal b As Integer, ByVal c As IntPtr, ByVal d As IntPtr) As Integer

End Module
