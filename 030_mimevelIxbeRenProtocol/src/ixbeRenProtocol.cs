using System;
using System.IO.Pipes;
using System.Windows.Forms;
using System.Threading;

namespace mimevel.IxbeRenProtocol
{
    /// <summary>
    /// CLI-tool to connect to ixbeRen-Protokoll
    /// </summary>
    public class ixbeRenProtocol
	{
        [STAThread]
        static void Main()
        {
            string[] args = Environment.GetCommandLineArgs();

            if (args.Length == 2 && args[1].StartsWith("ixbeRen://", StringComparison.CurrentCultureIgnoreCase))
            {
                // Strips "ixbeRen://" and prepends "/" so splitting yields an empty
                // first element, putting owner, cmd and arguments at indices 1, 2 and onward as on
                // the command line.
                args = ("/" + args[1].Substring(10)).Split(new[] { '?', '&', '/' });
            }

            // Index 0 holds the program path, so an owner and a cmd need at least three entries.
            if (args.Length < 3)
            {
                MessageBox.Show("Usage: IxbeRenProtocol owner cmd [arg1 [arg2 [...]]]");
                return;
            }

            // Everything after cmd is passed on as arguments; with exactly three entries this
            // array is empty.
            string[] paramList = new string[args.Length - 3];
            Array.Copy(args, 3, paramList, 0, paramList.Length);
            SendCommand(args[1], args[2], paramList);
        }

        public static object SendCommand(string owner, string cmd, params string[] args)
        {
            object result = null;

            Mutex appMutex = null;
            try
            {
                // When a mutex under the instance name exists, nothing is sent and null is
                // returned without any message.
                if(!Tools.MutexExists(Tools.GetChannelName(owner, true)))
                {
                    if (Tools.MutexExists(Tools.GetChannelName(owner, false)))
                    {
                        // Client erstellen
                        using (NamedPipeClientStream npss = new NamedPipeClientStream(".", Tools.GetChannelName(owner, false), PipeDirection.InOut))
                        {
                            // Connect without a timeout waits until the receiver's pipe instance
                            // is free.
                            npss.Connect();
                            Tools.Request rq = new Tools.Request();
                            rq.cmd = cmd;
                            rq.args = args;
                            Tools.SerializeObject(npss, rq);

                            npss.Flush();

                            // Serverantwort auslesen 
                            result = Tools.DeserializeObject<Tools.Response>(npss).result;
                        }
                    }
                    else
                    {
                        MessageBox.Show("Die Anwendung ist nicht gestartet / Application not running");
                    }
                }
            }
            catch (Exception exp)
            {
                MessageBox.Show("Error sending response: " + exp);
            }
            finally
            {
                if (appMutex != null) appMutex.Dispose();
            }
            // Stays null when nothing was sent or an exception occurred.
            return result;
        }

    }
}
