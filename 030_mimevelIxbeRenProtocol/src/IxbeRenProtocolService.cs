/*
 * Runs the receiving side of a named pipe protocol inside the application process. InitServer
 * claims a named mutex whose name is also the pipe name, so clients can tell a receiver is
 * running. It stores the handler and starts a background task that loops forever. Each pass opens
 * one pipe instance, waits for a client, reads a length-prefixed JSON request, passes cmd and args
 * to the handler, and writes the result back. InvokeCommand calls the same stored handler
 * directly, so it only returns a result after InitServer has run.
 */
using System;
using System.IO.Pipes;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace mimevel.IxbeRenProtocol
{
    public class IxbeRenProtocolService : MarshalByRefObject, IIxbeRenProtocolService
    {
        protected IxbeRenProtocolService() { }

        /// <summary>
        /// Kept in a static field so the owned mutex stays open for the life of the process, since
        /// clients probe for its name.
        /// </summary>
        private static Mutex appMutex;

        private static DoCommandHandler DoCommand;

        public static void InitServer(string owner, DoCommandHandler handler)
        {
            bool createdNew = false;
            // The mutex is created already owned. createdNew is false when another process in this
            // session already registered the same owner, and InitServer then throws before any
            // handler or pipe loop is set up.
            appMutex = new Mutex(true, Tools.GetChannelName(owner, false), out createdNew);

            if (!createdNew)
                throw new Exception("Mutex already existed");

            DoCommand = handler;

            Task commandProcessing = new Task(() =>
            {
                // Each pass serves exactly one client with a new pipe instance, so requests are
                // handled one after another and never in parallel.
                while (true)
                {
                    try
                    {
                        // Server erstellen
                        using (NamedPipeServerStream npss = new NamedPipeServerStream(Tools.GetChannelName(owner, false),
                            PipeDirection.InOut))
                        {
                            // Warten auf Client
                            npss.WaitForConnection();

                            // Daten vom Client lesen
                            Tools.Request request =
                                Tools.DeserializeObject<Tools.Request>(npss);

                            // Runs on the background task's thread rather than the UI thread, so
                            // the handler must not touch forms directly.
                            object result = DoCommand(request.cmd, request.args);
                            Tools.Response response = new Tools.Response {result = result};

                            // Antwort schicken
                            Tools.SerializeObject(npss, response);
                            npss.Flush();
                            npss.Disconnect();
                        }
                    }
                    catch (Exception exp) when (!(exp is ThreadAbortException))
                    {
                        // Errors are shown and the loop continues, so one failing client does not
                        // stop the server; the abort of the thread when the process ends is no
                        // client's error (a message box then would hold the process open).
                        MessageBox.Show("Error in InitServer:" + exp.Message,
                            "ixbeRentocolHandler");
                    }
                }
            });
            commandProcessing.Start();
        }

        public object InvokeCommand(string cmd, object[] args)
        {
            // Returns null while InitServer has not yet stored a handler.
            if (DoCommand != null)
                return DoCommand(cmd, args);

            return null;
        }

        public delegate object DoCommandHandler(string cmd, object[] args);

    }
}
