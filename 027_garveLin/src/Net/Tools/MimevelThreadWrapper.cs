/*
 * Runs a delegate on its own thread and reports how it ended. The thread body first records its
 * wrapper in a thread-local slot and then runs the delegate. It stores any exception and raises
 * ThreadException, then raises ThreadExit in every case. Name, priority and apartment state pass
 * straight through to the inner thread. Code running on that thread can find its wrapper through
 * CurrentThread.
 */
using System;
using System.Threading;

namespace garveLin.Net.Tools
{
    public class MimevelThreadWrapper
    {
        public delegate void ThreadExceptionHandler(object sender, Exception ex);

        public delegate void ThreadExitHandler(object sender);

        private Thread moRealThread;

        public Exception Exception;

        public MimevelThreadWrapper(ThreadStart func)
        {
            // The events are read when the body runs, so handlers added before Start are seen, and
            // both fire on the worker thread.
            moRealThread = new Thread(new ThreadStart(delegate()
            {
                // This is set first so that CurrentThread works inside func and in both handlers.
                tls.Value = this;

                try
                {
                    func();
                }
                catch (Exception ex)
                {
                    Exception = ex;

                    if (ThreadException != null)
                        ThreadException(this, ex);
                }
                finally
                {
                    if (ThreadExit != null)
                        ThreadExit(this);
                }
            }));
        }

        public MimevelThreadWrapper(ThreadStart func,
            string name, ThreadPriority priority) : this(func)
        {
            Name = name;

            Priority = priority;
        }

        private static ThreadLocal<MimevelThreadWrapper> tls = new ThreadLocal<MimevelThreadWrapper>();

        public string Name
        {
            get { return moRealThread.Name; }
            set { moRealThread.Name = value; }
        }

        public ThreadPriority Priority
        {
            get { return moRealThread.Priority; }
            set { moRealThread.Priority = value; }
        }

        public void Start()
        {
            moRealThread.Start();
        }

        public event ThreadExitHandler ThreadExit;

        public event ThreadExceptionHandler ThreadException;

        /// <summary>
        /// The underlying Thread only accepts this before Start.
        /// </summary>
        public void SetApartmentState(ApartmentState apartmentState)
        {
            moRealThread.SetApartmentState(apartmentState);
        }

        public static MimevelThreadWrapper CurrentThread
        {
            get
            {
                // This is false on any thread not started by a wrapper, so callers get null there.
                if (!tls.IsValueCreated)
                {
                    return null;
                }

                return tls.Value;
            }
        }
    }
}
