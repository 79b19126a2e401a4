/*
 * Computes a CRC-32 incrementally: a new instance or Init starts it, Update folds in bytes using a
 * 256-entry table, and GetDigest returns the inverted register.
 */
namespace SevenZip {
    /// <summary>
    /// CRC-32 (polynomial 0xEDB88320), as 7z stores it for streams and headers.
    /// </summary>
    public class CRC {
        private static readonly uint[] Table = CreateTable();
        private uint value = 0xFFFFFFFF;

        private static uint[] CreateTable() {
            var table = new uint[256];
            for (uint i = 0; i < 256; i++) {
                var r = i;
                for (var j = 0; j < 8; j++) {
                    r = (r & 1) != 0 ? (r >> 1) ^ 0xEDB88320 : r >> 1;
                }
                table[i] = r;
            }
            return table;
        }

        public void Init() => this.value = 0xFFFFFFFF;

        public void Update(byte[] data, uint offset, uint size) {
            for (var i = offset; i < offset + size; i++) {
                // The register's low byte XOR the input byte picks a table entry, which is XORed
                // with the register shifted right by eight.
                this.value = Table[(byte)this.value ^ data[i]] ^ (this.value >> 8);
            }
        }

        public uint GetDigest() => this.value ^ 0xFFFFFFFF;
    }
}
