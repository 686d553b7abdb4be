/*
 * Connects a native C++ message handler to managed code and holds the startup and shutdown
 * plumbing for this mixed module. Methods ep, eq and er take a native handler pointer and forward
 * to a managed MessageHandler. They find it through a GCHandle whose value sits four bytes into
 * the native object; ez, ex, ew and ey allocate, fill, read and free that handle in that order.
 * The LanguageSupport helpers use the same slot pattern to hold a failure message: gy stores a
 * message before each load step, counts the load in di, and undoes the count through gv if a step
 * throws. The unload handler gu runs the exit callbacks only for the first caller that swaps dd
 * from 0 to 1. The allocation helpers send large requests through a 32-byte-aligned path, and the
 * at-exit initializers set up 128-byte unmanaged tables stored as encoded pointers.
 */
using System;

internal partial class Module1
{
	/// <summary>
	/// FixedAddressValueType keeps each of these static fields at one address for the life of the
	/// domain, so native code can hold a pointer to it.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static a.ae br;

	/// <summary>
	/// db, de, dk and dn are put back to zero by gi, gj, gh and gg respectively.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static b.Progress db;

	/// <summary>
	/// Acts as a once-flag for gu. Only the Interlocked.Exchange that finds 0 and stores 1 goes on
	/// to run the unload work, and it stays latched until ge stores 0 again.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static int dd;

	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static b.Progress de;

	/// <summary>
	/// gu does nothing while this is 0; gd clears it.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static int dj;

	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static b.Progress dk;

	/// <summary>
	/// Cleared by gf; no shown method sets it to true.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static bool dm;

	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static b.Progress dn;

	/// <summary>
	/// End cursor of the per-domain exit table. _initatexit_app_domain sets it to the same encoded
	/// value as the begin pointer, so a freshly set up table holds no entries.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal unsafe static delegate*<void>* __onexitend_app_domain;

	/// <summary>
	/// Raw GCHandle value that he wraps back into a GCHandle; hf sets it to null before passing its
	/// argument on to hg.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal unsafe static void* eb;

	/// <summary>
	/// Nesting count for hk and hl. hk resets it to 0 when hj reports nothing present, then
	/// increments it; hl decrements it and calls hi when it comes back to 0.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static int ec;

	/// <summary>
	/// Capacity of the per-domain table in entries: 32, matching the 128-byte block at four bytes
	/// per entry.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal static uint __exit_list_size_app_domain;

	/// <summary>
	/// Begin pointer of the per-domain exit table, stored in EncodePointer form, so it has to pass
	/// through DecodePointer before it is used as an address.
	/// </summary>
	[global::System.Runtime.CompilerServices.FixedAddressValueTypeAttribute]
	internal unsafe static delegate*<void>* __onexitbegin_app_domain;

	/// <summary>
	/// Reverses EncodePointer. The __onexit table pointers, dz and ed all hold encoded values that
	/// come back to usable addresses only through this call.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("KERNEL32.dll", EntryPoint = "DecodePointer")]
	[global::System.Security.SecurityCriticalAttribute]
	[global::System.Runtime.ConstrainedExecution.ReliabilityContractAttribute(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	public unsafe static extern void* DecodePointer(void* _Ptr);

	/// <summary>
	/// Transforms a pointer with a per-process secret so that the stored value cannot be used
	/// directly as an address. Both at-exit initializers store their freshly allocated table
	/// pointer in this form.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("KERNEL32.dll", EntryPoint = "EncodePointer")]
	[global::System.Security.SecurityCriticalAttribute]
	[global::System.Runtime.ConstrainedExecution.ReliabilityContractAttribute(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	public unsafe static extern void* EncodePointer(void* _Ptr);

	/// <summary>
	/// With ThisCall the first argument, the CMessageHandler pointer, is passed as the native this
	/// pointer; every ThisCall import below follows this. MarshalAs U1 reads the native one-byte
	/// bool rather than a four-byte BOOL.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern global::System.Boolean hq(CMessageHandler* p0, short* p1, global::std.k* p2, global::CMessageHandler.Group* p3);

	/// <summary>
	/// Differs from hq by taking the short and the Group by value rather than by pointer.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern global::System.Boolean hr(CMessageHandler* p0, short p1, global::std.k* p2, global::CMessageHandler.Group p3);

	/// <summary>
	/// ht takes the same observer pointer as hs and returns an observer pointer.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void hs(CMessageHandlerObserver* p0);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern global::CMessageHandlerObserver* ht(CMessageHandlerObserver* p0);

	/// <summary>
	/// Cdecl import with no arguments whose one-byte native bool result is marshaled through U1.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern global::System.Boolean hu();

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern int __CxxQueryExceptionSize();

	/// <summary>
	/// Raises a native C++ exception from the object at p0, described by the throw information at
	/// p1. It uses StdCall, unlike the Cdecl runtime helpers around it.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.StdCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged|global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void* hv(uint p0);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern int __CxxDetectRethrow(void* p0);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void __CxxUnregisterExceptionObject(void* p0, int p1);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged|global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void delete(void* p0, uint p1);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void hw(sbyte* p0);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern CTheMsgHnd* hx();

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern CMessageHandler* hy(CMessageHandler.Group p0, sbyte* p1, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] [global::System.Runtime.InteropServices.InAttribute] bool p2);

	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged|global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void* @new(uint p0);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void _invoke_watson(char* p0, char* p1, char* p2, uint p3, uint p4);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern int __CxxRegisterExceptionObject(void* p0, void* p1);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void hz(CMessageHandler* p0, ushort p1);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void ia(CMessageHandler* p0, StatusLevel p1, global::std.k* p2);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern global::System.Boolean ib(CMessageHandler* p0, short p1, global::std.k* p2);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern global::System.Boolean ic(CMessageHandler* p0, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] [global::System.Runtime.InteropServices.InAttribute] bool p1, CMessageHandler.Group p2);

	/// <summary>
	/// Overload of hq with an extra trailing one-byte bool.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern global::System.Boolean hq(CMessageHandler* p0, short* p1, global::std.k* p2, global::CMessageHandler.Group* p3, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] [global::System.Runtime.InteropServices.InAttribute] bool p4);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern global::System.Boolean id(CMessageHandler* p0, CMessageHandler.Group p1, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] [global::System.Runtime.InteropServices.InAttribute] bool p2);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern global::System.Boolean ie(CMessageHandler* p0, DebugLevel p1);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void ig(CMessageHandler* p0, CMessageHandler.Group p1);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void ih(CMessageHandler* p0, DebugLevel p1, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] [global::System.Runtime.InteropServices.InAttribute] bool p2, CMessageHandler.Group p3);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void ii(CMessageHandler* p0, StatusLevel p1, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)] [global::System.Runtime.InteropServices.InAttribute] bool p2, CMessageHandler.Group p3);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.ThisCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void ij(CMessageHandler* p0, CMessageHandlerObserver* p1, CMessageHandler.Group p2);

	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged|global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern CCmdLine* il(CCmdLine* p0, global::std.k* p1, global::std.k* p2, global::std.k* p3, global::std.k* p4, global::std.k* p5, int p6, sbyte** p7);

	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged|global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern ParseResult im(CCmdLine* p0);

	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged|global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void io(void* p0, uint p1);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void __std_exception_destroy(__std_exception_data* p0);

	/// <summary>
	/// Copies a NUL-terminated string into a destination buffer of p1 bytes; it returns 0 on
	/// success and a nonzero error code otherwise.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern int strcpy_s(sbyte* p0, uint p1, sbyte* p2);

	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged|global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void* _getFiberPtrId();

	/// <summary>
	/// Runs runtime exit processing without ending the process; gs calls it only while dl is set.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal static extern void _cexit();

	/// <summary>
	/// Suspends the calling thread for p0 milliseconds.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.StdCall)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal static extern void Sleep(uint p0);

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal static extern void abort();

	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged|global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal static extern void __security_init_cookie();

	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

	/// <summary>
	/// Returns the address of the slot where hd stores the context pointer of the exception it
	/// accepts.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void** __current_exception_context();

	/// <summary>
	/// hd calls this once the record and context have been stored, so the terminate path can see
	/// the exception.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal static extern void terminate();

	/// <summary>
	/// Returns the address of the slot where hd stores the exception record pointer.
	/// </summary>
	[global::System.Runtime.InteropServices.DllImport("", EntryPoint = "", SetLastError = true, CallingConvention = global::System.Runtime.InteropServices.CallingConvention.Cdecl)]
	[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Unmanaged)]
	[global::System.Security.SuppressUnmanagedCodeSecurityAttribute]
	internal unsafe static extern void** __current_exception();


/// <summary>
/// Forwards a progress value from the native handler to its managed MessageHandler. The slot four
/// bytes into the native object must hold a live GCHandle, allocated by ez and filled by ex, or the
/// lookup in ew throws.
/// </summary>
internal unsafe static void ep(TELDEDOR.HostTools.Common.EngineFrameworkClr.CUnmanagedMessageHandler* self, short @aProgress)
{
      // The handle slot starts four bytes into the native object, not at its start, and the same
      // offset is used by eq and er.
      w* root = (w*)((byte*)self + 0x04);
      ew(root).OnProgress(aProgress);
}

/// <summary>
/// Same route as ep, passing the status level and the native response pointer through unchanged to
/// OnStatus.
/// </summary>
internal unsafe static void eq(TELDEDOR.HostTools.Common.EngineFrameworkClr.CUnmanagedMessageHandler* self, global::TELDEDOR.HostTools.Common.EngineFrameworkClr.StatusLevel @aLevel, global::std.k* @aResponse)
{
      w* root = (w*)((byte*)self + 0x04);
      ew(root).OnStatus(aLevel, aResponse);
}

/// <summary>
/// Same route as ep, passing the debug level and the native response pointer through unchanged to
/// OnDebug.
/// </summary>
internal unsafe static void er(TELDEDOR.HostTools.Common.EngineFrameworkClr.CUnmanagedMessageHandler* self, global::TELDEDOR.HostTools.Common.EngineFrameworkClr.DebugLevel @aLevel, global::std.k* @aResponse)
{
      w* root = (w*)((byte*)self + 0x04);
      ew(root).OnDebug(aLevel, aResponse);
}

/// <summary>
/// Reads the handle value stored in the slot, rebuilds the GCHandle and returns its Target as a
/// MessageHandler.
/// </summary>
[global::System.Security.SecuritySafeCritical]
internal unsafe static TELDEDOR.HostTools.Common.EngineFrameworkClr.MessageHandler ew(w* root)
{
    // The slot holds the handle's IntPtr as a 32-bit int. A slot zeroed by ey makes the conversion
    // on the next line throw InvalidOperationException.
    var pointer = new global::System.IntPtr(*(int*)(void*)root);
    var gcHandle = (global::System.Runtime.InteropServices.GCHandle)pointer;
    // The cast gives null while the handle still carries the null target that ez gave it, and
    // throws InvalidCastException if ex stored some other type.
    return (global::TELDEDOR.HostTools.Common.EngineFrameworkClr.MessageHandler) gcHandle.Target;
}

/// <summary>
/// Replaces the Target of the handle already in the slot; ez must have run first. It returns root
/// so the call can follow ez in one expression.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Security.SecurityCritical]
internal unsafe static w* ex(w* root, global::TELDEDOR.HostTools.Common.EngineFrameworkClr.MessageHandler @handler)
{
    var pointer = new global::System.IntPtr(*(int*)(void*)root);
    var gcHandle = (global::System.Runtime.InteropServices.GCHandle)pointer;
    gcHandle.Target = (object) @handler;
    return root;
}

/// <summary>
/// Frees the handle and then zeroes the slot. After that, any later ew, ex or ey on the same slot
/// fails at the conversion instead of acting on a released handle value.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Security.SecurityCritical]
internal unsafe static void ey(w* root)
{
    var pointer = new global::System.IntPtr(*(int*)(void*)root);
    var gcHandle = (global::System.Runtime.InteropServices.GCHandle)pointer;
    gcHandle.Free();
    *(int*)(void*)root = 0x00;
}

/// <summary>
/// Allocates a normal GCHandle with a null target and writes its value into the slot. This is the
/// first step of the ez, ex, ew, ey sequence.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Security.SecuritySafeCritical]
internal unsafe static w* ez(w* root)
{
    global::System.IntPtr pointer = (global::System.IntPtr)global::System.Runtime.InteropServices.GCHandle.Alloc((object) null);
    *(int*)(void*)root = (int)pointer;
    return root;
}

/// <summary>
/// Assignment into self from _Right. Assigning an object to itself returns at once without calling
/// fi or fj.
/// </summary>
internal unsafe static global::std.k* fb(global::std.k* self, global::std.k* @_Right)
{
  if (self == @_Right)
  {
    return self;
  }
  fi(self);
  fj(self, @_Right);
  return self;
}

internal unsafe static void fd(global::std.x* self)
{
}

internal unsafe static void fg(global::std.y._Bxty* self)
{
}

/// <summary>
/// Puts the object into a fixed starting state: the first byte becomes 0, the int at offset 16
/// becomes 0, and the int at offset 20 becomes 15.
/// </summary>
internal unsafe static void fk(global::std.k* self)
{
	  *(sbyte*)self = 0x00;
	  *(int*)((byte*)self + 0x10) = 0x00;
	  *(int*)((byte*)self + 0x14) = 0x0f;
}

/// <summary>
/// Returns int.MaxValue (2147483647) whatever self points at; self is never read.
/// </summary>
internal unsafe static uint fl(global::std.k* self)
{
    return 2147483647;
}

internal unsafe static void* fm(uint @_Bytes)
{
    // Detects unsigned wraparound. For example, _Bytes = 0xFFFFFFF0 gives 0xFFFFFFF0 + 0x23 =
    // 0x13, which is not greater than _Bytes, so em is called.
    uint blockSize = @_Bytes + 0x23;
    if (blockSize <= @_Bytes)
    {
      em();
    }
    void* block = @new(blockSize);
    if (block == null)
    {
      _invoke_watson(null, null, null, 0x00, 0x00);
    }
    // Adding 35 and clearing the low five bits gives a 32-byte-aligned address 4 to 35 bytes past
    // block. For block 0x1008: 0x102B & ~0x1F = 0x1020, 24 bytes in. For block 0x101C: 0x103F
    // rounds to 0x1020, only 4 bytes in. Because the result is never more than 35 bytes in, _Bytes
    // still fit before the end.
    void* aligned = (void*)(((uint)block + 0x23) & ~0x1fu);
    *(int*)((byte*)aligned - 0x04) = (int)block;
    return aligned;
}

internal unsafe static sbyte* fn(global::std.z* allocator, uint @_Count)
{
    void* result;
    if (_Count == 0x00)
    {
      result = null;
    }
    else if (_Count >= 0x1000)
    {
      result = fm(_Count);
    }
    else
    {
      result = @new(_Count);
    }
    return (sbyte*)result;
}

/// <summary>
/// Throws when a second failure happens while a load failure is being cleaned up, carrying both the
/// original and the nested exception.
/// </summary>
internal static void fr(global::System.Exception @innerException, global::System.Exception @nestedException)
{
    throw new b.ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", @innerException, @nestedException);
}

/// <summary>
/// Turns a load failure message into a ModuleLoadException.
/// </summary>
internal static void fs(string @errorMessage)
{
    throw new b.ModuleLoadException(@errorMessage);
}

/// <summary>
/// gy uses this form: the message comes from gz and the exception that stopped the load becomes the
/// inner exception.
/// </summary>
internal static void fs(string @errorMessage, global::System.Exception @innerException)
{
    throw new b.ModuleLoadException(@errorMessage, @innerException);
}

/// <summary>
/// Hands the handler to the module uninitializer; gp registers gu this way.
/// </summary>
internal static void ft(global::System.EventHandler @handler)
{
    b.ModuleUninitializer._ModuleUninitializer.AddHandler(@handler);
}

/// <summary>
/// Copies a native GUID field by field: a 32-bit value at offset 0, 16-bit values at offsets 4 and
/// 6, then the single bytes at offsets 8 through 15 in order. The multi-byte fields are read in the
/// machine's native byte order.
/// </summary>
[global::System.Security.SecuritySafeCritical]
internal unsafe static global::System.Guid fu(_GUID* guid)
{
    return new global::System.Guid((global::System.UInt32) (*(int*)(void*)guid), (global::System.UInt16) (*(ushort*) ((byte*)guid + 0x04)), (global::System.UInt16) (*(ushort*) ((byte*)guid + 0x06)), (global::System.Byte) (*(byte*) ((byte*)guid + 0x08)), (global::System.Byte) (*(byte*) ((byte*)guid + 0x09)), (global::System.Byte) (*(byte*) ((byte*)guid + 0x0a)), (global::System.Byte) (*(byte*) ((byte*)guid + 0x0b)), (global::System.Byte) (*(byte*) ((byte*)guid + 0x0c)), (global::System.Byte) (*(byte*) ((byte*)guid + 0x0d)), (global::System.Byte) (*(byte*) ((byte*)guid + 0x0e)), (global::System.Byte) (*(byte*) ((byte*)guid + 0x0f)));
}

/// <summary>
/// Returns false when __scrt_native_dllmain_reason is 0 or 1, and true for any other value.
/// </summary>
[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
internal static global::System.Boolean __scrt_is_safe_for_managed_code()
{
      switch (__scrt_native_dllmain_reason)
      {
        case 0x00:
        case 0x01:
          return false;
      }
      return true;
}

/// <summary>
/// Ignores cookie, keeps a boxed Int32.MaxValue reachable up to this call, and always returns 0.
/// </summary>
[global::System.Security.SecuritySafeCritical]
internal unsafe static int fx(void* cookie)
{
	   global::System.GC.KeepAlive((object) global::System.Int32.MaxValue);
	   return 0x00;
}

/// <summary>
/// Returns true in two cases: fy() holds and dh is false, or fz() holds, dp is false and the native
/// startup state is 0.
/// </summary>
[global::System.Security.SecuritySafeCritical]
[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
internal static global::System.Boolean ga()
{
      // && binds tighter than ||, so the condition groups as (fy() && !dh) || (fz() && !dp &&
      // state == 0).
      if (fy() && !dh || fz() && !dp && ((uint)__scrt_current_native_startup_state) == 0x00)
      {
	    return true;
      }
      return false;
}

/// <summary>
/// Reports df as stored; nothing here changes it.
/// </summary>
[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
internal static global::System.Boolean gb()
{
      return df;
}

/// <summary>
/// gd through gj each put one static field back to zero or false, with no check of its current
/// value.
/// </summary>
internal static void gd()
{
      dj = 0x00;
}

internal static void ge()
{
      dd = 0x00;
}

internal static void gf()
{
      dm = false;
}

internal static void gg()
{
      dn = (b.Progress) 0x00;
}

internal static void gh()
{
      dk = (b.Progress) 0x00;
}

internal static void gi()
{
      db = (b.Progress) 0x00;
}

internal static void gj()
{
      de = (b.Progress) 0x00;
}

/// <summary>
/// Records the message that gy will report if gc throws, then runs gc.
/// </summary>
[global::System.Security.SecuritySafeCritical]
internal unsafe static void gl(b.LanguageSupport* languageSupport)
{
      ha((al*) languageSupport, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
      gc();
}

/// <summary>
/// Records the failure message for this step, then registers gu as the unload handler through ft.
/// </summary>
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
internal unsafe static void gp(b.LanguageSupport* languageSupport)
{
      ha((al*) languageSupport, "The C++ module failed to load during registration for the unload events.\n");
      ft((global::System.EventHandler) gu);
}

/// <summary>
/// Runs _app_exit_callback; both gu and gv call this after decrementing di.
/// </summary>
[global::System.Security.SecurityCritical]
internal static void gr()
{
      _app_exit_callback();
}

/// <summary>
/// Teardown step that ignores cookie and always returns 0. It runs _exit_callback and clears dh.
/// Only if dl is set does it call _cexit, reset the native startup state to 0 and clear dl. It
/// clears dp in every case.
/// </summary>
[global::System.Security.SecurityCritical]
internal unsafe static int gs(void* cookie)
{
      _exit_callback();
      dh = false;
      if (dl)
      {
	    _cexit();
	    __scrt_current_native_startup_state = (global::__scrt_native_startup_state) 0x00;
	    dl = false;
      }
      dp = false;
      return 0x00;
}

/// <summary>
/// Unload handler registered by gp. Its work runs only when dj is nonzero and this call is the
/// first to swap dd from 0 to 1, so later unload events find dd already 1 and return.
/// </summary>
[global::System.Runtime.ConstrainedExecution.PrePrepareMethodAttribute]
[global::System.Security.SecurityCritical]
[global::System.Runtime.ConstrainedExecution.ReliabilityContractAttribute(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
internal static void gu(object A_0, global::System.EventArgs @A_1)
{
      // The dj test comes first, so while dj is 0 the flag dd is left at 0 and a later call can
      // still claim it.
      if (dj != 0x00 && global::System.Threading.Interlocked.Exchange(ref dd, 0x01) == 0x00)
      {
	    // The result of the decrement is captured before gr runs; gt runs only when this call took
	    // di down to 0, and it runs after gr.
	    bool lastReference = global::System.Threading.Interlocked.Decrement(ref di) == 0x00;
	    gr();
	    if (lastReference)
	    {
		  gt();
	    }
      }
}

/// <summary>
/// Undoes the di increment made by gy after a failed load, with the same decrement, gr, then gt
/// order as gu.
/// </summary>
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Runtime.ConstrainedExecution.ReliabilityContractAttribute(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
internal unsafe static void gv(b.LanguageSupport* languageSupport, global::System.Exception @innerException)
{
      // Any exception from this cleanup is not allowed to escape as is; it is wrapped together
      // with the original failure.
      try
      {
	    bool lastReference = global::System.Threading.Interlocked.Decrement(ref di) == 0x00;
	    gr();
	    if (lastReference)
	    {
		  gt();
	    }
      }
      catch (global::System.Exception nestedException)
      {
	    // fr throws ModuleLoadExceptionHandlerException, which replaces the ModuleLoadException
	    // that gy would otherwise throw next.
	    fr(@innerException, nestedException);
      }
}

/// <summary>
/// Gives languageSupport its message handle slot through hc and returns the same pointer. This must
/// run before gy, because ha and gz read that slot.
/// </summary>
[global::System.Security.SecurityCritical]
internal unsafe static b.LanguageSupport* gw(b.LanguageSupport* languageSupport)
{
      hc((al*) languageSupport);
      return languageSupport;
}

/// <summary>
/// Releases the message handle through hb and zeroes the slot; gz or ha on it afterwards fail at
/// the handle conversion.
/// </summary>
[global::System.Security.SecurityCritical]
internal unsafe static void gx(b.LanguageSupport* languageSupport)
{
      hb((al*) languageSupport);
}

/// <summary>
/// Loads the module. A message is stored before each step so that a failure reports the step that
/// was running, and the di count is undone if the load fails after it was raised.
/// </summary>
[global::System.Runtime.ConstrainedExecution.ReliabilityContractAttribute(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
internal unsafe static void gy(b.LanguageSupport* languageSupport)
{
      bool incremented = false;
      // Prepares the constrained regions ahead of time so the finally block below can run without
      // needing further JIT work.
      global::System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
      try
      {
	    ha((al*) languageSupport, "The C++ module failed to load.\n");
	    // The empty try puts the increment inside a finally, so the counter and the incremented
	    // flag change together and are not split by a thread abort.
	    global::System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
	    try
	    {
	    }
	    finally
	    {
		  // Counts this load in di; gu and gv decrement it, and the one that reaches 0 also runs
		  // gt.
		  global::System.Threading.Interlocked.Increment(ref di);
		  incremented = true;
	    }
	    // gq runs after the count is raised, so a failure inside it leaves incremented true and is
	    // rolled back below.
	    gq(languageSupport);
      }
      catch (global::System.Exception exception)
      {
	    // When the failure happened before the increment, di was never raised, so there is nothing
	    // to roll back and gv is skipped.
	    if (incremented)
	    {
		  gv(languageSupport, exception);
	    }
	    // gz returns whichever message was stored last, so the exception names the step that
	    // failed, for example the default appdomain step that gl records.
	    fs(gz((al*) languageSupport), exception);
      }
}

/// <summary>
/// Reads the message string held in the slot's GCHandle. It is null until ha has stored one.
/// </summary>
[global::System.Security.SecuritySafeCritical]
internal unsafe static string gz(al* root)
{
    var pointer = new global::System.IntPtr(*(int*)(void*)root);
    var gcHandle = (global::System.Runtime.InteropServices.GCHandle)pointer;
    return (global::System.String) gcHandle.Target;
}

/// <summary>
/// Stores message as the Target of the handle that hc allocated and returns root so calls can be
/// chained.
/// </summary>
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
internal unsafe static al* ha(al* root, string @message)
{
    var pointer = new global::System.IntPtr(*(int*)(void*)root);
    var gcHandle = (global::System.Runtime.InteropServices.GCHandle)pointer;
    gcHandle.Target = (object) @message;
    return root;
}

/// <summary>
/// Frees the message handle and zeroes the slot, the same pattern that ey follows for handler
/// slots.
/// </summary>
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
internal unsafe static void hb(al* root)
{
    var pointer = new global::System.IntPtr(*(int*)(void*)root);
    var gcHandle = (global::System.Runtime.InteropServices.GCHandle)pointer;
    gcHandle.Free();
    *(int*)(void*)root = 0x00;
}

/// <summary>
/// Allocates a normal GCHandle with a null target and stores its value in the slot, the same
/// pattern as ez.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Security.SecuritySafeCritical]
internal unsafe static al* hc(al* root)
{
    global::System.IntPtr pointer = (global::System.IntPtr)global::System.Runtime.InteropServices.GCHandle.Alloc((object) null);
    *(int*)(void*)root = (int)pointer;
    return root;
}

/// <summary>
/// Exception filter. It accepts only records whose first int equals one fixed code, and for those
/// it hands the record and context to terminate.
/// </summary>
[global::System.Runtime.ConstrainedExecution.ReliabilityContractAttribute(global::System.Runtime.ConstrainedExecution.Consistency.WillNotCorruptState, global::System.Runtime.ConstrainedExecution.Cer.Success)]
[global::System.Security.SecurityCritical]
[global::System.Security.Permissions.SecurityPermissionAttribute(global::System.Security.Permissions.SecurityAction.Assert, UnmanagedCode = true)]
internal unsafe static int hd(_EXCEPTION_POINTERS* pExPtrs)
{
      // The first field of the exception pointers structure is the exception record pointer, read
      // here as a 32-bit value.
      EHExceptionRecord* record = (EHExceptionRecord*)(*(int*)pExPtrs);
      // Any other code returns 0, which declines the exception and leaves the search to continue.
      if (*(int*)record != -529697949)
      {
	    return 0x00;
      }
      *(int*)__current_exception() = (int)record;
      // The second four-byte field is the context pointer, copied into the slot that
      // __current_exception_context exposes.
      int context = *(int*)((byte*)pExPtrs + 0x04);
      *(int*)__current_exception_context() = context;
      terminate();
      return 0x00;
}

/// <summary>
/// Returns the handle kept in eb, boxed as a GCHandle, or null when eb is null.
/// </summary>
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
internal unsafe static System.ValueType he()
{
      if (eb != null)
      {
	    var pointer = new global::System.IntPtr(eb);
	    return (System.ValueType)global::System.Runtime.InteropServices.GCHandle.FromIntPtr(pointer);
      }
      return null;
}

/// <summary>
/// Clears eb first, so he returns null from here on, then passes value on to hg.
/// </summary>
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
internal unsafe static void hf(object value)
{
      eb = null;
      hg(value);
}

/// <summary>
/// True whenever hh returns anything other than null.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Security.SecurityCritical]
[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
internal static global::System.Boolean hj()
{
      if (hh() == null)
      {
	    return false;
      }
      return true;
}

/// <summary>
/// Before counting, it calls hf with a new object and resets ec to 0 if hj reports nothing present;
/// then it adds 1.
/// </summary>
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
internal static void hk()
{
      if (!hj())
      {
	    hf(new object());
	    ec = 0x00;
      }
      ec = ec + 1;
}

/// <summary>
/// Each hl balances one hk; the call that brings ec to 0 runs hi.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Security.SecurityCritical]
internal static void hl()
{
      ec = ec - 1;
      if (ec == 0x00)
      {
	    hi();
      }
}

/// <summary>
/// Takes one reference through hk and then reports hj's result, which the at-exit initializers use
/// to decide whether to build their tables.
/// </summary>
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.U1)]
internal static global::System.Boolean hm()
{
      hk();
      return hj();
}

/// <summary>
/// Releases the reference taken by hm.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Security.SecurityCritical]
internal static void hn()
{
      hl();
}

/// <summary>
/// Builds the module's exit table when hm succeeds and returns 1; it returns 0 when hm reports
/// false, and then no table is allocated.
/// </summary>
[global::System.Security.SecurityCritical]
[global::System.Diagnostics.DebuggerStepThroughAttribute]
internal unsafe static int _initatexit_m()
{
      bool expected = true;
      int result = 0x00;
      if (hm() == expected)
      {
	    // 128 bytes of unmanaged memory give room for 32 entries at four bytes each, matching ea
	    // below.
	    global::System.IntPtr block = global::System.Runtime.InteropServices.Marshal.AllocHGlobal(0x80);
	    dz = (delegate*<void>*) EncodePointer(block.ToPointer());
	    ed = dz;
	    // dz and ed hold the same encoded pointer, so the table starts with begin equal to end.
	    ea = 0x20;
	    result = 0x01;
      }
      return result;
}

/// <summary>
/// Builds the per-domain exit table the same way as _initatexit_m, writing to the __onexit fields
/// instead.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Security.SecurityCritical]
internal unsafe static int _initatexit_app_domain()
{
      bool expected = true;
      if (hm() == expected)
      {
	    global::System.IntPtr block = global::System.Runtime.InteropServices.Marshal.AllocHGlobal(0x80);
	    __onexitbegin_app_domain = (delegate*<void>*) EncodePointer(block.ToPointer());
	    __onexitend_app_domain = __onexitbegin_app_domain;
	    __exit_list_size_app_domain = 0x20;
      }
      // Returns 1 even when hm reports false and no table was allocated, unlike _initatexit_m,
      // which returns 0 in that case.
      return 0x01;
}

/// <summary>
/// Handle of the module that defines b.ThisModule, which hp uses to resolve tokens.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
internal unsafe static global::System.ModuleHandle ho()
{
    return typeof(b.ThisModule).Module.ModuleHandle;
}

/// <summary>
/// Treats the value passed in as a metadata token rather than an address and returns the native
/// entry point of the method it names in this module.
/// </summary>
[global::System.Diagnostics.DebuggerStepThroughAttribute]
[global::System.Security.SecurityCritical]
internal unsafe static delegate*<void*> hp(delegate*<void*> methodToken)
{
    global::System.ModuleHandle moduleHandle = ho();
    // Casting the pointer to int recovers the token. ResolveMethodHandle throws if the token does
    // not name a method in this module.
    global::System.RuntimeMethodHandle methodHandle = moduleHandle.ResolveMethodHandle((int)methodToken);
    global::System.IntPtr functionPointer = methodHandle.GetFunctionPointer();
    return (delegate*<void*>)functionPointer.ToPointer();
}
}
