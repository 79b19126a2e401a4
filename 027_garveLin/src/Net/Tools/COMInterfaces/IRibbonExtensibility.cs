/*
 * Imports the Office ribbon extensibility interface as a dual interface; GetCustomUI, dispatch id
 * 1, returns ribbon XML for a ribbon id.
 */
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    [Guid("000C0396-0000-0000-C000-000000000046")]
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IRibbonExtensibility
    {
        [DispId(1)]
        string GetCustomUI(string RibbonID);
    }
}
