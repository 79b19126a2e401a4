/*
 * Declares a single entry point that runs a named command with arguments and returns an object.
 */
namespace mimevel.IxbeRenProtocol
{
    public interface IIxbeRenProtocolService
    {
        object InvokeCommand(string cmd, object[] args);
    }
}
