using System;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COM
{
    /// <summary>
    /// Runs a call into an out-of-process COM server with this filter registered for the calling
    /// thread, so a call that the busy server rejects is retried instead of failing. The thread's
    /// previous filter is restored afterwards.
    /// </summary>
    public class COMMessageFilter : IMessageFilter
    {
        private const int SERVERCALL_ISHANDLED = 0;
        private const int SERVERCALL_RETRYLATER = 2;
        private const int PENDINGMSG_WAITDEFPROCESS = 2;
        private const int RetryDelayMilliseconds = 100;

        [DllImport("ole32.dll")]
        private static extern int CoRegisterMessageFilter(IMessageFilter lpMessageFilter, out IMessageFilter lplpMessageFilter);

        public void InvokeAsyncCallToCOMObject(Action call)
        {
            CoRegisterMessageFilter(this, out IMessageFilter previous);
            try
            {
                call();
            }
            finally
            {
                CoRegisterMessageFilter(previous, out _);
            }
        }

        public int HandleInComingCall(uint dwCallType, IntPtr htaskCaller, uint dwTickCount, INTERFACEINFO[] lpInterfaceInfo)
            => SERVERCALL_ISHANDLED;

        /// <summary>
        /// A rejected call is retried after a short delay; -1 cancels any other rejection.
        /// </summary>
        public int RetryRejectedCall(IntPtr htaskCallee, uint dwTickCount, uint dwRejectType)
            => dwRejectType == SERVERCALL_RETRYLATER ? RetryDelayMilliseconds : -1;

        public int MessagePending(IntPtr htaskCallee, uint dwTickCount, uint dwPendingType)
            => PENDINGMSG_WAITDEFPROCESS;
    }
}
