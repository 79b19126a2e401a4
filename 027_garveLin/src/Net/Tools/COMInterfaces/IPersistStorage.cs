using System;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComImport]
    [Guid("0000010A-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IPersistStorage
    {
        /// <summary>
        /// Members are in vtable order (objidl.h), IPersist's GetClassID first.
        /// </summary>
        void GetClassID(out Guid pClassID);

        [PreserveSig]
        int IsDirty();

        void InitNew(IStorage pStg);

        void Load(IStorage pStg);

        void Save(IStorage pStgSave, bool fSameAsLoad);

        void SaveCompleted(IStorage pStgNew);

        void HandsOffStorage();
    }
}
