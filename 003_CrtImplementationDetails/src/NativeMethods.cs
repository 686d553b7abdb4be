// Managed stand-in for the native engine framework that the C++/CLI glue called: the native
// library can't be had, so the handler roots, the 8-byte observer blocks and std::string
// copies are kept here in managed code.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;

/// <summary>Native observer block: [0] vtable (unused here), [4] root slot naming the managed handler.</summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
public struct CUnmanagedMessageHandler { }

/// <summary>Native engine observer; opaque, not used by the managed side.</summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
public struct CUnmanagedEngineObserver { }

internal static unsafe class NativeMethods
{
    // Root slot id -> handler; like a gcroot it keeps the handler alive until it is destroyed.
    private static readonly Dictionary<int, MessageHandler> sRoots = new Dictionary<int, MessageHandler>();
    private static int sNextRoot;

    internal static void* New(uint aSize)
    {
        void* lp = (void*)Marshal.AllocHGlobal((int)aSize);
        for (uint i = 0; i < aSize; i++) ((byte*)lp)[i] = 0;
        return lp;
    }

    internal static void Delete(void* aPointer, uint aSize)
    {
        Marshal.FreeHGlobal((IntPtr)aPointer);
    }

    internal static void CreateHandlerRoot(void* aRoot, MessageHandler aHandler)
    {
        lock (sRoots)
        {
            *(int*)aRoot = ++sNextRoot;
            sRoots[sNextRoot] = aHandler;
        }
    }

    internal static void DestroyHandlerRoot(void* aRoot)
    {
        lock (sRoots)
        {
            sRoots.Remove(*(int*)aRoot);
            *(int*)aRoot = 0;
        }
    }

    /// <summary>The handlers whose roots are alive, in the order they were created.</summary>
    internal static MessageHandler[] Handlers()
    {
        lock (sRoots) return sRoots.OrderBy(r => r.Key).Select(r => r.Value).ToArray();
    }

    // std::string layout: 16-byte inline buffer or heap pointer at 0, size at 0x10, capacity at 0x14.
    internal static sbyte* CStr(std.basic_string* aString)
    {
        return *(int*)((byte*)aString + 0x14) > 15 ? *(sbyte**)aString : (sbyte*)aString;
    }

    internal static void InitString(std.basic_string* aString, string aText)
    {
        byte[] lBytes = Encoding.Default.GetBytes(aText ?? "");
        byte* lp = (byte*)aString;
        byte* lBuf = lp;
        if (lBytes.Length > 15)
        {
            lBuf = (byte*)Marshal.AllocHGlobal(lBytes.Length + 1);
            *(byte**)lp = lBuf;
        }
        Marshal.Copy(lBytes, 0, (IntPtr)lBuf, lBytes.Length);
        lBuf[lBytes.Length] = 0;
        *(int*)(lp + 0x10) = lBytes.Length;
        *(int*)(lp + 0x14) = Math.Max(15, lBytes.Length);
    }

    internal static void FreeString(std.basic_string* aString)
    {
        if (*(int*)((byte*)aString + 0x14) > 15) Marshal.FreeHGlobal((IntPtr)(*(byte**)aString));
        *(int*)((byte*)aString + 0x10) = 0;
        *(int*)((byte*)aString + 0x14) = 15;
        *(byte*)aString = 0;
    }

    internal static void CopyString(std.basic_string* aTarget, std.basic_string* aSource)
    {
        if (aTarget == aSource) return;
        string lText = new string(CStr(aSource));
        FreeString(aTarget);
        InitString(aTarget, lText);
    }
}
