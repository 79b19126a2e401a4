using System.IO;
using SharpCompress.Compressors.LZMA;

namespace SevenZip.Compression.LZMA {
    /// <summary>
    /// LZMA decoder; the decoding itself is done by SharpCompress.
    /// </summary>
    public class Decoder : ICoder, ISetDecoderProperties {
        private byte[] properties;

        public void SetDecoderProperties(byte[] properties) {
            this.properties = properties;
        }

        /// <summary>
        /// Decodes outSize bytes from inStream's current position into outStream. The stream is
        /// opened with an unknown output size, because SharpCompress rejects a given size that
        /// ends before the coded data does, as it does for a file in front of a solid block's end.
        /// </summary>
        public void Code(Stream inStream, Stream outStream, long inSize, long outSize, ICodeProgress progress) {
            var lzma = new LzmaStream(this.properties, inStream, inSize, -1);
            var buffer = new byte[81920];
            long total = 0;
            int n;
            while ((outSize < 0 || total < outSize)
                   && (n = lzma.Read(buffer, 0, outSize < 0 ? buffer.Length : (int)System.Math.Min(buffer.Length, outSize - total))) > 0) {
                outStream.Write(buffer, 0, n);
                total += n;
                progress?.SetProgress(-1, total);
            }
        }
    }
}
