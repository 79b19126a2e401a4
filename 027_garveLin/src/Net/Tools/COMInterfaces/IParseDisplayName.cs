/*
 * Imports the COM interface that turns a display name into a moniker; pchEaten reports how many
 * characters of the name were consumed.
 */
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComImport]
    [Guid("0000011A-0000-0000-C000-000000000046")]
    [InterfaceType(1)]
    public interface IParseDisplayName
    {
        void ParseDisplayName(IBindCtx pbc, string pszDisplayName, out uint pchEaten, out IMoniker ppmkOut);
    }

    // ReSharper restore InconsistentNaming
}
