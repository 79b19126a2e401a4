/*
 * Declares the COM structured-storage interface that IPersistStorage takes, with its members in
 * vtable order. No method keeps PreserveSig, so every failing HRESULT surfaces as an exception,
 * and results come back through out parameters. Reserved and exclusion arguments are typed as uint
 * or IntPtr and are passed through as given.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComImport]
    [Guid("0000000B-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IStorage
    {
        /// <summary>
        /// Members are in vtable order (objidl.h).
        /// </summary>
        void CreateStream(string pwcsName, uint grfMode, uint reserved1, uint reserved2, out IStream ppstm);

        void OpenStream(string pwcsName, IntPtr reserved1, uint grfMode, uint reserved2, out IStream ppstm);

        void CreateStorage(string pwcsName, uint grfMode, uint reserved1, uint reserved2, out IStorage ppstg);

        /// <summary>
        /// snbExclude is a raw pointer, and IntPtr.Zero excludes nothing.
        /// </summary>
        void OpenStorage(string pwcsName, IStorage pstgPriority, uint grfMode, IntPtr snbExclude, uint reserved, out IStorage ppstg);

        /// <summary>
        /// ciidExclude gives how many entries of rgiidExclude apply.
        /// </summary>
        void CopyTo(uint ciidExclude, Guid[] rgiidExclude, IntPtr snbExclude, IStorage pstgDest);

        void MoveElementTo(string pwcsName, IStorage pstgDest, string pwcsNewName, uint grfFlags);

        void Commit(uint grfCommitFlags);

        void Revert();

        /// <summary>
        /// The enumerator comes back as a raw pointer, not a typed interface, so the caller has to
        /// wrap it and release its reference.
        /// </summary>
        void EnumElements(uint reserved1, IntPtr reserved2, uint reserved3, out IntPtr ppenum);

        void DestroyElement(string pwcsName);

        void RenameElement(string pwcsOldName, string pwcsNewName);

        void SetElementTimes(string pwcsName, ref System.Runtime.InteropServices.ComTypes.FILETIME pctime, ref System.Runtime.InteropServices.ComTypes.FILETIME patime, ref System.Runtime.InteropServices.ComTypes.FILETIME pmtime);

        void SetClass(ref Guid clsid);

        void SetStateBits(uint grfStateBits, uint grfMask);

        void Stat(out System.Runtime.InteropServices.ComTypes.STATSTG pstatstg, uint grfStatFlag);
    }
}
