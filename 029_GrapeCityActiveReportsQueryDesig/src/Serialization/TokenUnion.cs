/*
 * Overlays a 32-bit Value on TerminalIndex (byte 0), TokenSubType (byte 1) and TerminalFlags
 * (bytes 2–3), so writing either view changes the other.
 */
using System.Runtime.InteropServices;
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    [StructLayout(LayoutKind.Explicit)]
    internal struct TokenUnion
    {
        [FieldOffset(0)]
        public int Value;

        [FieldOffset(0)]
        public byte TerminalIndex;

        [FieldOffset(1)]
        public byte TokenSubType;

        [FieldOffset(2)]
        public short TerminalFlags;
    }
}
