/*
 * Imports the COM interface that reports an object's class identifier through an out Guid, bound
 * by vtable slot as an IUnknown interface.
 */
using System;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [Guid("0000010c-0000-0000-c000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [ComImport]
    public interface IPersist
    {
        [PreserveSig]
        void GetClassID(out Guid pClassID);
    }

    // ReSharper restore InconsistentNaming
}
