// Stand-in for the RDP client add-in: the Remote Desktop virtual channel calls of wtsapi32.dll
// (Windows only; elsewhere the first call fails with DllNotFoundException).
using System;
using System.Runtime.InteropServices;

namespace mimevelRDPClientAddIn.Win32
{
    public static class WtsApi
    {
        [DllImport("wtsapi32.dll", SetLastError = true, CharSet = CharSet.Ansi)]
        public static extern IntPtr WTSVirtualChannelOpenEx(int sessionId, string virtualName, int flags);

        [DllImport("wtsapi32.dll", SetLastError = true)]
        public static extern bool WTSVirtualChannelWrite(IntPtr channelHandle, byte[] buffer, int length, out int bytesWritten);

        [DllImport("wtsapi32.dll", SetLastError = true)]
        public static extern bool WTSVirtualChannelRead(IntPtr channelHandle, int timeoutMs, byte[] buffer, int bufferSize, out int bytesRead);

        [DllImport("wtsapi32.dll", SetLastError = true)]
        public static extern bool WTSVirtualChannelClose(IntPtr channelHandle);
    }
}
