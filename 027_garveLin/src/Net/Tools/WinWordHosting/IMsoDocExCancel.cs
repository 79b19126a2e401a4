using System.Runtime.CompilerServices;

namespace garveLin.Net.Tools.WinWordHosting
{
    /// <summary>
    /// MsoDocExCancel interface
    /// Defined in msodexnc.idl
    /// </summary>
    public interface IMsoDocExCancel
    {
        /// <summary>
        /// PreserveSig means the returned bool comes back directly and is not turned into an
        /// exception.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        bool FCancel();
    }
}
