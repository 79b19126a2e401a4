/*
 * Declares the COM client-site interface that an embedded object calls back on. Only the moniker
 * and container queries keep PreserveSig, so the other methods turn a failing HRESULT into an
 * exception.
 */
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComImport]
    [Guid("00000118-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOleClientSite
    {
        /// <summary>
        /// Members are in vtable order (oleidl.h).
        /// </summary>
        void SaveObject();

        /// <summary>
        /// A failure comes back as the returned int instead of being thrown.
        /// </summary>
        [PreserveSig]
        int GetMoniker(uint dwAssign, uint dwWhichMoniker, out IMoniker ppmk);

        [PreserveSig]
        int GetContainer(out IOleContainer ppContainer);

        void ShowObject();

        void OnShowWindow(int fShow);

        void RequestNewObjectLayout();
    }
}
