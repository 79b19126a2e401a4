/*
 * Decodes fixed-width symbols with a binary tree of adaptive bit models driven by a range decoder.
 * Node m has children 2m and 2m+1, so the array has 1 << NumBitLevels entries and index 0 is
 * unused. Decode reads the bits most-significant first, ReverseDecode least-significant first, and
 * the static overload walks a tree stored at startIndex inside a shared model array. Init must run
 * before decoding.
 */
namespace SevenZip.Compression.RangeCoder {
    internal struct BitTreeDecoder {
        private BitDecoder[] Models;
        private int NumBitLevels;

        public BitTreeDecoder(int numBitLevels) {
            NumBitLevels = numBitLevels;
            Models = new BitDecoder[1 << numBitLevels];
        }

        public void Init() {
            // Starts at 1 because slot 0 is never used as a tree node.
            for (uint i = 1; i < (1 << NumBitLevels); i++) {
                Models[i].Init();
            }
        }

        public uint Decode(Decoder rangeDecoder) {
            uint m = 1;
            for (var bitIndex = NumBitLevels; bitIndex > 0; bitIndex--) {
                m = (m << 1) + Models[m].Decode(rangeDecoder);
            }
            // After n bits, m lies in [2^n, 2^(n+1)), so removing the leading 1 leaves the symbol.
            // For n=3 and bits 1,0,1: m goes 1, 3, 6, 13, and 13 - 8 = 5.
            return m - ((uint)1 << NumBitLevels);
        }

        public uint ReverseDecode(Decoder rangeDecoder) {
            uint m = 1;
            uint symbol = 0;
            for (var bitIndex = 0; bitIndex < NumBitLevels; bitIndex++) {
                var bit = Models[m].Decode(rangeDecoder);
                m <<= 1;
                m += bit;
                // Each bit is placed at its own position, so the first bit is the lowest. For bits
                // 1,1,0 the symbol is 3, where Decode would give 6.
                symbol |= (bit << bitIndex);
            }
            return symbol;
        }

        public static uint ReverseDecode(
            BitDecoder[] Models,
            uint startIndex,
            Decoder rangeDecoder,
            int NumBitLevels) {
            uint m = 1;
            uint symbol = 0;
            for (var bitIndex = 0; bitIndex < NumBitLevels; bitIndex++) {
                // Same walk as the instance ReverseDecode, but with node indices offset by
                // startIndex into a caller-owned array.
                var bit = Models[startIndex + m].Decode(rangeDecoder);
                m <<= 1;
                m += bit;
                symbol |= (bit << bitIndex);
            }
            return symbol;
        }
    }
}
