using System;

namespace garveLin.Net.Tools.WinWordHosting
{
    // ReSharper disable InconsistentNaming
    // ReSharper disable FieldCanBeMadeReadOnly.Local
    // ReSharper disable UnusedMember.Local
    
    public struct MSODOCEXSTRUCTNODE
    {
        private int idNode;
        private MSODOCEXSTRUCTTYPE nodetype;
        private string pwchAltText;
        /// <summary>
        /// A raw pointer to data that depends on nodetype.
        /// </summary>
        private IntPtr union;
    }

    // ReSharper restore UnusedMember.Local
    // ReSharper restore FieldCanBeMadeReadOnly.Local
    // ReSharper restore InconsistentNaming
}
