using System.IO;

namespace SevenZip.Compression.RangeCoder {
    /// <summary>
    /// The binary range decoder of LZMA: Range and Code hold the current interval and value.
    /// </summary>
    internal class Decoder {
        public const uint kTopValue = 1 << 24;
        public uint Range;
        public uint Code;
        public Stream Stream;

        public void Init(Stream stream) {
            this.Stream = stream;
            this.Code = 0;
            this.Range = 0xFFFFFFFF;
            for (var i = 0; i < 5; i++) {
                this.Code = (this.Code << 8) | (byte)this.Stream.ReadByte();
            }
        }
    }

    /// <summary>
    /// One adaptive bit probability (11 bits, starting at one half).
    /// </summary>
    internal struct BitDecoder {
        public const int kNumBitModelTotalBits = 11;
        public const uint kBitModelTotal = 1 << kNumBitModelTotalBits;
        private const int kNumMoveBits = 5;
        private uint Prob;

        public void Init() {
            this.Prob = kBitModelTotal >> 1;
        }

        public uint Decode(Decoder rangeDecoder) {
            var newBound = (rangeDecoder.Range >> kNumBitModelTotalBits) * this.Prob;
            uint bit;
            if (rangeDecoder.Code < newBound) {
                rangeDecoder.Range = newBound;
                this.Prob += (kBitModelTotal - this.Prob) >> kNumMoveBits;
                bit = 0;
            }
            else {
                rangeDecoder.Range -= newBound;
                rangeDecoder.Code -= newBound;
                this.Prob -= this.Prob >> kNumMoveBits;
                bit = 1;
            }
            if (rangeDecoder.Range < Decoder.kTopValue) {
                rangeDecoder.Code = (rangeDecoder.Code << 8) | (byte)rangeDecoder.Stream.ReadByte();
                rangeDecoder.Range <<= 8;
            }
            return bit;
        }
    }
}
