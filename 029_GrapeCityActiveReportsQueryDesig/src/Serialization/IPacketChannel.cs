/*
 * Receive returns a PacketData; Send takes a raw byte array.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    internal interface IPacketChannel
    {
        PacketData Receive();

        void Send(byte[] packet);
    }
}
