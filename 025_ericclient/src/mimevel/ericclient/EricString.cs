using System;
using System.Runtime.InteropServices;
using System.Text;

namespace mimevel.ericclient
{
    /// <summary>
    /// A string held as zero-terminated UTF-8 in native memory, as the library takes it; a null string gives a null pointer.
    /// </summary>
    public class EricString
    {
        private IntPtr utf8 = IntPtr.Zero;

        public EricString(string text)
        {
            assign(text);
        }

        public IntPtr Utf8 { get { return utf8; } }

        public void assign(string text)
        {
            Marshal.FreeHGlobal(utf8);
            utf8 = IntPtr.Zero;
            if (text != null)
            {
                byte[] bytes = Encoding.UTF8.GetBytes(text + "\0");
                utf8 = Marshal.AllocHGlobal(bytes.Length);
                Marshal.Copy(bytes, 0, utf8, bytes.Length);
            }
        }

        ~EricString()
        {
            Marshal.FreeHGlobal(utf8);
        }
    }
}
