using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordHosting
{
    // ReSharper disable InconsistentNaming
    // ReSharper disable FieldCanBeMadeReadOnly.Local
    // ReSharper disable UnusedMember.Local

    #pragma warning disable 169
    public struct MSODOCEXOUTLINENODE
    {
        /// <summary>
        /// The fields are private and nothing here assigns them, so every instance keeps its
        /// defaults; the layout is only what matters for marshalling.
        /// </summary>
        private int idNode;
        /// <summary>
        /// Marshalled as a wide-character string pointer.
        /// </summary>
        [MarshalAs(UnmanagedType.LPWStr)] private string rgwchNodeText;
        private int iDestPage;
        private float dytfvDestPage;
        private float dxtfvDestOffset;
        private float dytfvDestOffset;
    }
    #pragma warning restore 169

    // ReSharper restore UnusedMember.Local
    // ReSharper restore FieldCanBeMadeReadOnly.Local
    // ReSharper restore InconsistentNaming
}
