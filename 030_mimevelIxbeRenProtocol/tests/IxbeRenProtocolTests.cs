using System;
using System.Diagnostics;
using System.Threading;
using Xunit;

namespace mimevel.IxbeRenProtocol.Tests
{
    public class IxbeRenProtocolTests
    {
        // Answers the way the program's command handler does: a result object for each command.
        private static object Handler(string cmd, object[] args) => cmd + ":" + string.Join(",", args);

        private static void StartServer(string owner, IxbeRenProtocolService.DoCommandHandler handler)
        {
            IxbeRenProtocolService.InitServer(owner, handler);
            for (int i = 0; i < 100 && !Tools.IsApplicationRunning(owner, false); i++)
                Thread.Sleep(50);
            Assert.True(Tools.IsApplicationRunning(owner, false));
        }

        [Fact]
        public void ClientSendsCommandAndGetsTheServersReply()
        {
            Assert.False(Tools.IsApplicationRunning("testOwnerA", false));
            StartServer("testOwnerA", Handler);
            Assert.Equal("SelectRecord:KU,4711", ixbeRenProtocol.SendCommand("testOwnerA", "SelectRecord", "KU", "4711"));
        }

        [Fact]
        public void LinkStartedProgramReachesTheRunningServer()
        {
            string owner = "testOwnerB", received = null;
            var done = new ManualResetEventSlim();
            StartServer(owner, (cmd, args) => { received = Handler(cmd, args) as string; done.Set(); return null; });
            string exe = typeof(ixbeRenProtocol).Assembly.Location, link = "ixbeRen://" + owner + "/SelectRecord?KU&4711";
            bool mono = Type.GetType("Mono.Runtime") != null;
            using (var client = Process.Start(mono ? "mono" : exe, (mono ? "\"" + exe + "\" " : "") + link))
                Assert.True(done.Wait(20000) && client.WaitForExit(20000));
            Assert.Equal("SelectRecord:KU,4711", received);
        }
    }
}
