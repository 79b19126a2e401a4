using System.Threading;
using System.Threading.Tasks;
using garveLin;
using Xunit;

namespace garveLin.Net.Tools.Tests
{
    public class ExtensionMethodsTests
    {
        [Fact]
        public void WaitsEndWhenSignalledAndFailAfterTheTimeout()
        {
            Assert.True(Task.Delay(20).WaitWithEvents(5000));
            using (var never = new ManualResetEvent(false))
            {
                Assert.False(never.WaitWithEvents(30));
                Assert.False(never.WaitBlocking(30));
            }
        }
    }
}
