' Builds a set of IL methods at run time, each copying a block of raw bytes with the cpblk
' instruction, and stores them as delegates in the module's fields. BuildCopyDelegates must run
' before any field is invoked, since the fields are Nothing until it assigns them. Each method
' turns its arguments into a destination address, a source address and a byte count, in that
' order, taking array addresses from element 0 and adding any offsets. The is64 flag decides how
' the zero index is pushed, whether long offsets are converted, and whether the copy gets an
' unaligned prefix.
Imports System.Reflection
Imports System.Reflection.Emit

<System.Security.SuppressUnmanagedCodeSecurity>
Module DynamicMemoryCopy

   ''' <summary>
   ''' Each field holds one generated copier. The byte count is the last parameter in every
   ''' signature, and cpblk writes to the address the method pushes first, whatever the field name
   ''' suggests.
   ''' </summary>
   Friend CopyPointerWithOffsets As AppConfig.Action(Of IntPtr, IntPtr, Integer, Integer, Integer)
   Friend CopyBytesToPointerAtLongOffset As AppConfig.Action(Of Byte(), IntPtr, Integer, Long, Integer)
   Friend CopyBytesToPointerWithIndex As AppConfig.Action(Of Byte(), IntPtr, Integer, Integer)
   Friend CopyPointerToPointer As AppConfig.Action(Of IntPtr, IntPtr, Integer)
   Friend CopyPointerToBytes As AppConfig.Action(Of Byte(), IntPtr, Integer)
   Friend CopyBytesFromPointer As AppConfig.Action(Of IntPtr, Byte(), Integer)
   Friend CopyPointerToBytesAtLongOffset As AppConfig.Action(Of IntPtr, Byte(), Long, Integer, Integer)
   Friend CopyIntsToPointer As AppConfig.Action(Of Integer(), IntPtr, Integer)
   Friend CopyLongsToPointer As AppConfig.Action(Of Long(), IntPtr, Integer)

   ''' <summary>
   ''' Emits and binds every copier in turn; the is64 value read here is fixed into the emitted IL.
   ''' </summary>
   Friend Sub BuildCopyDelegates()
      Dim mi As DynamicMethod, mt As System.Reflection.Module, dt As Type, bat As Type
      Dim pt As Type = GetType(IntPtr), it As Type = GetType(Integer)
      mt = GetType(DynamicMemoryCopy).Module
      Dim iat As Type, lt As Type
      Dim is64 As Boolean = SystemMonitor.Is64Bit
      Dim ilg As ILGenerator
      Dim ip(4) As Type
      ip(0) = pt : ip(1) = pt : ip(2) = it : ip(3) = it : ip(4) = it
      ' Empty name, void return, owned by this module and skipping visibility checks; the same
      ' constructor shape is reused for every copier below.
      mi = New DynamicMethod(String.Empty, MethodAttributes.Public Or MethodAttributes.Static, CallingConventions.Standard, Nothing, ip, mt, True)
      mi.InitLocals = False
      ilg = mi.GetILGenerator()

      ' Destination is arg0 + arg2, source is arg1 + arg3, and arg4 is the count. For example,
      ' (dst, src, 4, 8, 16) copies 16 bytes from src+8 to dst+4.
      ilg.Emit(OpCodes.Ldarg_0)
      ilg.Emit(OpCodes.Ldarg_2)
      ilg.Emit(OpCodes.Add)
      ' ----------------------------------------------------------------------------------
      ilg.Emit(OpCodes.Ldarg_1)
      ilg.Emit(OpCodes.Ldarg_3)
      ilg.Emit(OpCodes.Add)
      ilg.Emit(OpCodes.Ldarg_S, CByte(4))
      ' On 64-bit only, unaligned.1 tells the JIT that the addresses may fall on any byte
      ' boundary, since the added offsets can leave them misaligned.
      If is64 Then ilg.Emit(OpCodes.Unaligned, CByte(1))
      ' Copiar el bloque de memoria de "src" a "dst".
      ilg.Emit(OpCodes.Cpblk)

      ilg.Emit(OpCodes.Ret)

      ' mi, ip and ilg are reassigned for each following copier, so each delegate keeps its own
      ' separately built method.
      CopyPointerWithOffsets = DirectCast(mi.CreateDelegate(GetType(AppConfig.Action(Of IntPtr, IntPtr, Integer, Integer, Integer))), AppConfig.Action(Of IntPtr, IntPtr, Integer, Integer, Integer))

      ' Element and array types reused by the array-based copiers below.
      iat = GetType(Integer())
      lt = GetType(Long)
      dt = GetType(System.Byte)
      bat = GetType(Byte())
      ip = New Type(4) {}
      ip(0) = bat : ip(1) = pt : ip(2) = it : ip(3) = lt : ip(4) = it
      mi = New DynamicMethod(String.Empty, MethodAttributes.Public Or MethodAttributes.Static, CallingConventions.Standard, Nothing, ip, mt, True)
      mi.InitLocals = False
      ilg = mi.GetILGenerator()

      ' Destination is the address of byte element arg2 of the array, and the source is pointer
      ' arg1 plus the long arg3, so data flows from unmanaged memory into the array. Ldelema on
      ' element 0 throws for a Nothing or empty array, even when the count is zero.
      ilg.Emit(OpCodes.Ldarg_0)
      If is64 Then ilg.Emit(OpCodes.Ldc_I8, 0L) Else ilg.Emit(OpCodes.Ldc_I4_0)
      ilg.Emit(OpCodes.Ldelema, dt)
      ilg.Emit(OpCodes.Ldarg_2)
      ilg.Emit(OpCodes.Add)
      ilg.Emit(OpCodes.Ldarg_1)
      ilg.Emit(OpCodes.Ldarg_3)
      ' On 32-bit, the long offset is converted to native int before the add.
      If Not is64 Then ilg.Emit(OpCodes.Conv_I)
      ilg.Emit(OpCodes.Add)
      ilg.Emit(OpCodes.Ldarg_S, CByte(4))
      If is64 Then ilg.Emit(OpCodes.Unaligned, CByte(1))
      ' Copiar el bloque de memoria de "src" a "dst".
      ilg.Emit(OpCodes.Cpblk)

      ilg.Emit(OpCodes.Ret)

      CopyBytesToPointerAtLongOffset = DirectCast(mi.CreateDelegate(GetType(AppConfig.Action(Of Byte(), IntPtr, Integer, Long, Integer))), AppConfig.Action(Of Byte(), IntPtr, Integer, Long, Integer))

      ip = New Type(3) {}
      ip(0) = bat : ip(1) = pt : ip(2) = it : ip(3) = it
      mi = New DynamicMethod(String.Empty, MethodAttributes.Public Or MethodAttributes.Static, CallingConventions.Standard, Nothing, ip, mt, True)
      mi.InitLocals = False
      ilg = mi.GetILGenerator()

      ' Like the previous copier but without the long offset: copies arg3 bytes from pointer arg1
      ' into the array starting at index arg2. For example, (buf, p, 10, 4) fills buf(10) through
      ' buf(13).
      ilg.Emit(OpCodes.Ldarg_0)
      If is64 Then ilg.Emit(OpCodes.Ldc_I8, 0L) Else ilg.Emit(OpCodes.Ldc_I4_0)
      ilg.Emit(OpCodes.Ldelema, dt)
      ilg.Emit(OpCodes.Ldarg_2)
      ilg.Emit(OpCodes.Add)
      ilg.Emit(OpCodes.Ldarg_1)
      ilg.Emit(OpCodes.Ldarg_3)
      If is64 Then ilg.Emit(OpCodes.Unaligned, CByte(1))
      ' Copiar el bloque de memoria de "src" a "dst".
      ilg.Emit(OpCodes.Cpblk)

      ilg.Emit(OpCodes.Ret)

      CopyBytesToPointerWithIndex = DirectCast(mi.CreateDelegate(GetType(AppConfig.Action(Of Byte(), IntPtr, Integer, Integer))), AppConfig.Action(Of Byte(), IntPtr, Integer, Integer))

      ip = New Type(2) {}
      ip(0) = pt : ip(1) = pt : ip(2) = it
      mi = New DynamicMethod(String.Empty, MethodAttributes.Public Or MethodAttributes.Static, CallingConventions.Standard, Nothing, ip, mt, True)
      ilg = mi.GetILGenerator()

      ' A plain copy of arg2 bytes from arg1 to arg0, with no offsets and no unaligned prefix.
      ilg.Emit(OpCodes.Ldarg_0)
      ilg.Emit(OpCodes.Ldarg_1)
      ilg.Emit(OpCodes.Ldarg_2)
      ilg.Emit(OpCodes.Cpblk)

      ilg.Emit(OpCodes.Ret)

      CopyPointerToPointer = DirectCast(mi.CreateDelegate(GetType(AppConfig.Action(Of IntPtr, IntPtr, Integer))), AppConfig.Action(Of IntPtr, IntPtr, Integer))

      ip = New Type(2) {}
      ip(0) = bat : ip(1) = pt : ip(2) = it
      mi = New DynamicMethod(String.Empty, MethodAttributes.Public Or MethodAttributes.Static, CallingConventions.Standard, Nothing, ip, mt, True)
      mi.InitLocals = False
      ilg = mi.GetILGenerator()

      ' Copies arg2 bytes from pointer arg1 into the array, starting at element 0.
      ilg.Emit(OpCodes.Ldarg_0)
      If is64 Then
         ilg.Emit(OpCodes.Ldc_I8, 0L)
      Else
         ilg.Emit(OpCodes.Ldc_I4_0)
      End If
      ilg.Emit(OpCodes.Ldelema, dt)
      ilg.Emit(OpCodes.Ldarg_1)
      ilg.Emit(OpCodes.Ldarg_2)
      ilg.Emit(OpCodes.Cpblk)

      ilg.Emit(OpCodes.Ret)

      CopyPointerToBytes = DirectCast(mi.CreateDelegate(GetType(AppConfig.Action(Of Byte(), IntPtr, Integer))), AppConfig.Action(Of Byte(), IntPtr, Integer))

      ip = New Type(2) {}
      ip(0) = pt : ip(1) = bat : ip(2) = it
      mi = New DynamicMethod(String.Empty, MethodAttributes.Public Or MethodAttributes.Static, CallingConventions.Standard, Nothing, ip, mt, True)
      mi.InitLocals = False
      ilg = mi.GetILGenerator()

      ' Reverse direction: pointer arg0 is the destination, and the array, from element 0, is the
      ' source.
      ilg.Emit(OpCodes.Ldarg_0)
      ilg.Emit(OpCodes.Ldarg_1)
      If is64 Then ilg.Emit(OpCodes.Ldc_I8, 0L) Else ilg.Emit(OpCodes.Ldc_I4_0)
      ilg.Emit(OpCodes.Ldelema, dt)
      ilg.Emit(OpCodes.Ldarg_2)
      ilg.Emit(OpCodes.Cpblk)

      ilg.Emit(OpCodes.Ret)

      CopyBytesFromPointer = DirectCast(mi.CreateDelegate(GetType(AppConfig.Action(Of IntPtr, Byte(), Integer))), AppConfig.Action(Of IntPtr, Byte(), Integer))

      ip = New Type(4) {}
      ip(0) = pt : ip(1) = bat : ip(2) = lt : ip(3) = it : ip(4) = it
      mi = New DynamicMethod(String.Empty, MethodAttributes.Public Or MethodAttributes.Static, CallingConventions.Standard, Nothing, ip, mt, True)
      mi.InitLocals = False
      ilg = mi.GetILGenerator()

      ' Destination is pointer arg0 plus the long offset arg2, the source is array element arg3,
      ' and arg4 bytes are copied. For example, (p, buf, 100, 2, 5) writes buf(2) through buf(6)
      ' to p+100.
      ilg.Emit(OpCodes.Ldarg_0)
      ilg.Emit(OpCodes.Ldarg_2)
      If Not is64 Then ilg.Emit(OpCodes.Conv_I)
      ilg.Emit(OpCodes.Add)
      ' ----------------------------------------------------------------------------------
      ilg.Emit(OpCodes.Ldarg_1)
      If is64 Then
         ilg.Emit(OpCodes.Ldc_I8, 0L)
      Else
         ilg.Emit(OpCodes.Ldc_I4_0)
      End If
      ilg.Emit(OpCodes.Ldelema, dt)
      ilg.Emit(OpCodes.Ldarg_3)
      ilg.Emit(OpCodes.Add)
      ilg.Emit(OpCodes.Ldarg_S, CByte(4))
      If is64 Then ilg.Emit(OpCodes.Unaligned, CByte(1))
      ' Copiar el bloque de memoria de "src" a "dst".
      ilg.Emit(OpCodes.Cpblk)

      ilg.Emit(OpCodes.Ret)

      CopyPointerToBytesAtLongOffset = DirectCast(mi.CreateDelegate(GetType(AppConfig.Action(Of IntPtr, Byte(), Long, Integer, Integer))), AppConfig.Action(Of IntPtr, Byte(), Long, Integer, Integer))

      ip = New Type(2) {}
      ip(0) = iat : ip(1) = pt : ip(2) = it
      mi = New DynamicMethod(String.Empty, MethodAttributes.Public Or MethodAttributes.Static, CallingConventions.Standard, Nothing, ip, mt, True)
      mi.InitLocals = False
      ilg = mi.GetILGenerator()

      ' The count is in bytes, not elements, so filling three Integers from arg1 takes a count of
      ' 12.
      ilg.Emit(OpCodes.Ldarg_0)
      If is64 Then
         ilg.Emit(OpCodes.Ldc_I8, 0L)
      Else
         ilg.Emit(OpCodes.Ldc_I4_0)
      End If
      ilg.Emit(OpCodes.Ldelema, it)
      ilg.Emit(OpCodes.Ldarg_1)
      ilg.Emit(OpCodes.Ldarg_2)
      ilg.Emit(OpCodes.Cpblk)

      ilg.Emit(OpCodes.Ret)

      CopyIntsToPointer = DirectCast(mi.CreateDelegate(GetType(AppConfig.Action(Of Integer(), IntPtr, Integer))), AppConfig.Action(Of Integer(), IntPtr, Integer))

      ip = New Type(2) {}
      ip(0) = GetType(Long()) : ip(1) = pt : ip(2) = it
      mi = New DynamicMethod(String.Empty, MethodAttributes.Public Or MethodAttributes.Static, CallingConventions.Standard, Nothing, ip, mt, True)
      mi.InitLocals = False
      ilg = mi.GetILGenerator()

      ' Same as the Integer copier, but with 8-byte elements, so four Longs take a count of 32.
      ilg.Emit(OpCodes.Ldarg_0)
      If is64 Then
         ilg.Emit(OpCodes.Ldc_I8, 0L)
      Else
         ilg.Emit(OpCodes.Ldc_I4_0)
      End If
      ilg.Emit(OpCodes.Ldelema, lt)
      ilg.Emit(OpCodes.Ldarg_1)
      ilg.Emit(OpCodes.Ldarg_2)
      ilg.Emit(OpCodes.Cpblk)

      ilg.Emit(OpCodes.Ret)

      CopyLongsToPointer = DirectCast(mi.CreateDelegate(GetType(AppConfig.Action(Of Long(), IntPtr, Integer))), AppConfig.Action(Of Long(), IntPtr, Integer))
   End Sub

End Module
