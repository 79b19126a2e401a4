using System.Threading;
using System.Windows.Forms;

namespace garveLin.Net.Tools
{
    /// <summary>
    /// Runs an action once, after a delay, on the thread that started it (that thread must pump
    /// window messages, as a UI thread does).
    /// </summary>
    public static class DeferredAction
    {
        public static void Start(ThreadStart action, int delayMilliseconds)
        {
            var timer = new System.Windows.Forms.Timer { Interval = delayMilliseconds };
            timer.Tick += (sender, e) =>
            {
                timer.Stop();
                timer.Dispose();
                action();
            };
            timer.Start();
        }
    }
}
