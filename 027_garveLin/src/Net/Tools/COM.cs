/*
 * Collects declarations for calling OLE and COM from .NET: HRESULT constants, close options, verb,
 * commit and storage-mode values, the OLECMDTEXT layout, and P/Invoke entry points into ole32.dll.
 * The entry points return HRESULTs as plain ints, so callers compare them with the HR constants
 * instead of catching exceptions. Zero means success and negative values mean failure.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Policy;
using System.Windows.Forms;

using WIN32Interfaces;

namespace garveLin.Net.Tools;

#pragma warning disable 1591

public static class HR
{
    public const int S_OK = 0;
    public const int S_FALSE = 1;
    // COM error-values
    public const int E_NOINTERFACE = -2147483644;
    public const int E_NOTIMPL = -2147467263;
    public const int E_FAIL = -2147467259;
    public const int E_INVALIDARG = -2147467261;
    public const int OLEOBJ_E_INVALIDVERB = -2147221119;
}

public enum OLECLOSE
{
    SAVEIFDIRTY = 0,
    NOSAVE = 1,
    PROMPTSAVE = 2
}

#pragma warning restore 1591


public static class OLE
{
    /// <summary>
    /// rgwz declares only the first character; the native text continues in memory after it, up to
    /// cwBuf characters, and cwActual reports how many were written.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct OLECMDTEXT
    {
        public uint cmdtextf;
        public uint cwActual;
        public uint cwBuf;
        public char rgwz;
    }

    /// <summary>
    /// Negative verb numbers are the predefined OLE verbs; SHOW displays the object and
    /// INPLACEACTIVATE activates it inside the container.
    /// </summary>
    public enum OLEIVERB
    {
        INPLACEACTIVATE = -5,
        SHOW = -1
    }

    public enum STGC
    {
        DEFAULT = 0,
        OVERWRITE = 1,
        ONLYIFCURRENT = 2,
        DANGEROUSLYCOMMITMERELYTODISKCACHE = 4,
        CONSOLIDATE = 8
    }

    /// <summary>
    /// A mode ORs one access value, one sharing value and optional extras; READ, DIRECT and
    /// FAILIFTHERE are zero, so they apply whenever nothing else is set and cannot be detected with
    /// a bit test.
    /// </summary>
    [Flags]
    public enum STGM
    {
        DIRECT = 0x00000000,
        TRANSACTED = 0x00010000,
        SIMPLE = 0x08000000,

        READ = 0x00000000,
        WRITE = 0x00000001,
        READWRITE = 0x00000002,

        SHARE_DENY_NONE = 0x00000040,
        SHARE_DENY_READ = 0x00000030,
        SHARE_DENY_WRITE = 0x00000020,
        SHARE_EXCLUSIVE = 0x00000010,

        PRIORITY = 0x00040000,
        DELETEONRELEASE = 0x04000000,
        NOSCRATCH = 0x00100000,
        CREATE = 0x00001000,
        CONVERT = 0x00020000,
        FAILIFTHERE = 0x00000000,
        NOSNAPSHOT = 0x00200000,
        DIRECT_SWMR = 0x00400000
    }

    [DllImport("ole32.dll", EntryPoint="CreateFileMoniker")]
    public static extern int CreateFileMoniker([MarshalAs(UnmanagedType.LPWStr)] string lpszPathName, out System.Runtime.InteropServices.ComTypes.IMoniker ppmk);

    /// <summary>
    /// The reserved argument must be zero.
    /// </summary>
    [DllImport("ole32.dll", EntryPoint = "CreateBindCtx")]
    public static extern int CreateBindCtx(uint reserved, out System.Runtime.InteropServices.ComTypes.IBindCtx ppbc);
    [DllImport("ole32.dll", EntryPoint = "StgCreateDocfile")]

    public static extern int StgCreateDocfile([MarshalAs(UnmanagedType.LPWStr)] string pwcsName, STGM grfMode, uint reserved, out garveLin.Net.Tools.COMInterfaces.IStorage ppstgOpen);
    /// <summary>
    /// Passing fLock true keeps the object running; unlocking with fLastUnlockCloses true closes it
    /// once no lock remains.
    /// </summary>
    [DllImport("ole32.dll", EntryPoint = "OleLockRunning")]
    public static extern int OleLockRunning([MarshalAs(UnmanagedType.IUnknown)] object pUnknown, bool fLock, bool fLastUnlockCloses);

    [DllImport("ole32.dll", EntryPoint = "CoTaskMemFree")]
    public static extern void CoTaskMemFree(IntPtr pv);

    [DllImport("ole32.dll", EntryPoint = "OleRun")]
    public static extern int OleRun([MarshalAs(UnmanagedType.IUnknown)] object pUnknown);
    [DllImport("ole32.dll", EntryPoint = "CoDisconnectObject")]


    public static extern int CoDisconnectObject([MarshalAs(UnmanagedType.IUnknown)] object pUnk, UInt32 dwReserved);
}
