/*
 * Extracts one entry of a 7z archive into a byte array. Read runs the folder's coders in order,
 * finds each coder's decoder (copy or LZMA) by its method id, and passes each decoder's output to
 * the next as input. The first decoder gets null and reads from the archive's shared inputStream
 * at src_start instead. The LZMA path writes into MemoryStreamWithOffset, which drops the first
 * start bytes of the decoded stream and keeps at most unpackedSize bytes. checkcrc resets, calls
 * Read and compares a CRC of the result with digest.
 */
#region

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Security;
using SevenZip.Compression.LZMA;
using mimevel.common.Exceptions;

#endregion

namespace SevenZip {
    public class ArchiveFile {
        private static readonly byte[] COMPRESSION_METHOD_COPY = { 0x0 };
        private static readonly byte[] COMPRESSION_METHOD_LZMA = { 0x3 };
        private static readonly byte[] COMPRESSION_METHOD_MISC_ZIP = { 0x4, 0x1 };
        private static readonly byte[] COMPRESSION_METHOD_MISC_BZIP = { 0x4, 0x2 };

        internal Archive.FilesInfo.FileEntry fileEntry;
        internal ulong start;
        internal ulong src_start;
        internal ulong unpackedSize;
        internal Archive.Folder folder;
        internal Archive archive;
        internal ulong? maxsize;
        internal uint? digest;
        internal SevenZipInputStream inputStream = null;
        protected long pos = 0;

        /// <summary>
        /// Keys are byte arrays, so the content comparer is needed; with default reference
        /// equality, a coder's method array would never match these static keys.
        /// </summary>
        private Dictionary<byte[], Func<Archive.CoderInfo, byte[], byte[]>> decoders =
            new Dictionary<byte[], Func<Archive.CoderInfo, byte[], byte[]>>(new ByteArrayEqualityComparer());

        private const int READ_BLOCKSIZE = 16384;

        /// <summary>
        /// Returns null rather than throwing when the entry has no "createtime" time stored.
        /// </summary>
        private DateTime? CreateTime {
            get
                => fileEntry.FileTimes.ContainsKey("createtime") ? fileEntry.FileTimes["createtime"] : (DateTime?)null;
        }

        public string FileName { get => fileEntry.FileName; }

        public ulong? UncompressedSize { get => fileEntry.UncompressedSize; }
        public ulong? CompressedSize { get => fileEntry.CompressedSize; }
        public uint? Attributes { get => fileEntry.Attributes; }

        public ArchiveFile(
            Archive.FilesInfo.FileEntry fileEntry,
            ulong start,
            ulong src_start,
            ulong unpackedSize,
            Archive.Folder folder,
            Archive archive,
            ulong? maxsize) {
            this.fileEntry = fileEntry;
            this.start = start;
            this.unpackedSize = unpackedSize;
            this.folder = folder;
            this.archive = archive;
            this.inputStream = archive.inputStream;
            this.src_start = src_start;
            this.maxsize = maxsize;
            // Only the copy and LZMA ids are registered, so the ZIP and BZIP ids are not found by
            // Read.
            this.Reset();
            this.decoders.Add(COMPRESSION_METHOD_COPY, readCopy);
            this.decoders.Add(COMPRESSION_METHOD_LZMA, readLZMA);
        }

        public bool is_encrypted =>
            false;

        private void Reset() {
            this.pos = 0;
        }

        public byte[] Read() {
            if (this.folder.coders == null) {
                throw new MimevelException("file has no coder informations");
            }

            byte[] working = null;
            foreach (Archive.CoderInfo coder in this.folder.coders) {
                byte[] method = coder.method;
                Func<Archive.CoderInfo, byte[], byte[]> func = null;
                // Method ids are tried from longest to shortest, dropping the last byte each time.
                // For example, {0x3,0x1,0x1} fails, then {0x3,0x1} fails, then {0x3} matches LZMA.
                // {0x4,0x1,0x8} shrinks to an empty array without a match and leads to the
                // IOException below. An empty or null id skips the loop and also throws.
                while (method != null && func == null && method.Length != 0) {
                    if (this.decoders.ContainsKey(method)) {
                        func = this.decoders[method];
                        break;
                    }
                    var shortened = new byte[method.Length - 1];
                    Array.Copy(method, shortened, method.Length - 1);
                    method = shortened;
                }

                if (func == null) {
                    throw new IOException($"Unsupported format exception:{coder.method}");
                }

                // Chains the coders: the first gets null, and each later coder gets the previous
                // coder's bytes.
                working = func(coder, working);
            }
            return working;
        }

        /// <summary>
        /// With no input, reads UncompressedSize bytes straight from the archive at src_start. It
        /// then returns only the first unpackedSize bytes of whatever input it has, and ignores
        /// start.
        /// </summary>
        private byte[] readCopy(Archive.CoderInfo coder, byte[] input) {
            if (input == null) {
                this.inputStream.Position = (long)this.src_start;
                var available = this.inputStream.Length - this.inputStream.Position;
                var size = this.UncompressedSize.Value;
                // Rejects sizes larger than what remains in the stream, and sizes too large for
                // the int cast and array allocation that follow.
                if (available < 0 || size > (ulong)available || size > (ulong)0x7FFFFFC7) {
                    throw new IOException("entry size exceeds the archive data");
                }
                input = this.inputStream.ReadBytes((int)size);
            }
            if (this.unpackedSize > (ulong)input.Length) {
                throw new IOException("entry size exceeds the available data");
            }
            var buffer = new byte[this.unpackedSize];
            Array.Copy(input, buffer, (int)this.unpackedSize);
            return buffer;
        }

        private byte[] read_from_decompressor(Archive.CoderInfo coder, ICoder decompressor, byte[] input)
            => this.read_from_decompressor(coder, decompressor, input, false);

        /// <summary>
        /// When checkremaining is set, the decoder is asked for start + unpackedSize output bytes;
        /// otherwise it gets 0. For start=100 and unpackedSize=50 it decodes 150 bytes, and the
        /// offset stream keeps bytes 100..149.
        /// </summary>
        private byte[] read_from_decompressor(
            Archive.CoderInfo coder,
            ICoder decompressor,
            byte[] input,
            bool checkremaining) {
            // Positioned even when input is given, because in that case the archive stream is not
            // read.
            this.inputStream.Position = (long)this.src_start;
            var props = coder.properties;
            if (props != null && decompressor is ISetDecoderProperties) {
                (decompressor as ISetDecoderProperties).SetDecoderProperties(props);
            }
            ulong? compressedSize = this.CompressedSize;

            // Decodes straight from the archive stream only when there is no earlier coder output
            // and the entry records no compressed size.
            if (input == null && compressedSize == null) {
                var remaining_bytes = (long)(this.start + this.unpackedSize);
                var os = new MemoryStreamWithOffset(this.start, this.unpackedSize);
                if (checkremaining) {
                    decompressor.Code(this.inputStream, os, -1, remaining_bytes, null);
                }
                else {
                    decompressor.Code(this.inputStream, os, -1, 0, null);
                }

                return os.ToArray();
            }

            // Earlier coder output, when present, becomes the decoder's source in place of the
            // archive stream.
            Stream @is = this.inputStream;
            if (input != null) {
                @is = new MemoryStream(input);
            }

            var osa = new MemoryStreamWithOffset(this.start, this.unpackedSize);
            if (checkremaining) {
                decompressor.Code(@is, osa, -1, (long)(this.start + this.unpackedSize), null);
            }
            else {
                decompressor.Code(@is, osa, -1, 0, null);
            }
            return osa.ToArray();
        }

        private byte[] readLZMA(Archive.CoderInfo coder, byte[] input) {
            // Properties come from the folder's first coder, not from the coder passed in.
            // read_from_decompressor then also applies coder.properties when present.
            var properties = this.folder.coders[0].properties;
            var decompressor = new Decoder();
            decompressor.SetDecoderProperties(properties);
            try {
                return this.read_from_decompressor(coder, decompressor, input, true);
            }
            catch (Exception) {
                // is_encrypted is constantly false, so any decoding exception is rethrown
                // unchanged.
                if (this.is_encrypted) {
                    throw new SecurityException("invalid password");
                }

                throw;
            }
        }

        /// <summary>
        /// With no digest, returns true without reading anything. Otherwise it decodes the whole
        /// entry again, so the cost equals a full Read.
        /// </summary>
        private bool checkcrc() {
            if (!this.digest.HasValue) {
                return true;
            }

            this.Reset();
            var data = this.Read();
            var crc = new CRC();
            crc.Init();
            crc.Update(data, 0, (uint)data.Length);
            return this.digest == crc.GetDigest();
        }

        /// <summary>
        /// Compares arrays element by element, so two arrays with the same bytes are treated as the
        /// same key.
        /// </summary>
        private class ByteArrayEqualityComparer : IEqualityComparer<byte[]> {
            public bool Equals(byte[] x, byte[] y) {
                if (x.Length != y.Length) {
                    return false;
                }

                for (var i = 0; i < x.Length; i++) {
                    if (x[i] != y[i]) {
                        return false;
                    }
                }

                return true;
            }

            public int GetHashCode(byte[] obj) {
                var hash = obj.Length;
                for (var i = 0; i < obj.Length; i++) {
                    hash = (hash << 5 + obj[i] << 7 + obj[i]) % 303595777;
                }

                return hash;
            }
        }

        // see https://stackoverflow.com/questions/6313195/setting-an-offset-for-a-memorystream
        // see https://stackoverflow.com/questions/29003337/write-and-read-a-memorystreams-buffer-directly
        private class MemoryStreamWithOffset : System.IO.Stream {
            /// <summary>
            /// Write-only sink that counts every decoded byte and keeps only the window from
            /// StartOffset, capped at expectedSize bytes.
            /// </summary>
            public MemoryStreamWithOffset(ulong StartOffset, ulong expectedSize) {
                this.mlStartOffset = StartOffset;
                this.mlExpectedSize = expectedSize;
                this.moStm = new MemoryStream();
            }

            private ulong mlStartOffset;
            private ulong mlExpectedSize;
            /// <summary>
            /// Running count of bytes offered to Write. It is compared with mlStartOffset to tell
            /// skipped bytes from kept ones.
            /// </summary>
            private ulong mlWritePos;
            private MemoryStream moStm = new MemoryStream();

            public override bool CanRead => false;

            public override bool CanSeek => false;

            public override bool CanWrite => true;

            public override void Flush() {
            }

            /// <summary>
            /// Length, Position, Seek, Read and SetLength all throw, so callers can only Write and
            /// then take the result through ToArray.
            /// </summary>
            public override long Length => throw new NotImplementedException();

            public override long Position { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

            public override long Seek(long offset, SeekOrigin origin)
                => throw new NotImplementedException();

            public override int Read(byte[] buffer, int offset, int count)
                => throw new NotImplementedException();

            public override void SetLength(long value) => throw new NotImplementedException();

            public override void Write(byte[] buffer, int offset, int count) {
                // The skip arithmetic below measures from the start of the buffer, so it relies on
                // offset being zero.
                System.Diagnostics.Trace.Assert(offset == 0, "7zipfile MemoryStreamWithOffset.Write: offset as not zero!");
                long numberBytesToWrite = count;
                if (this.mlWritePos >= this.mlStartOffset) {
                    // normal write
                    numberBytesToWrite = Math.Min((long)this.mlExpectedSize - this.BytesWritten, count);
                    this.moStm.Write(buffer, offset, (int)numberBytesToWrite);
                }
                else {
                    // Example: with start=100 and a first 64-byte write, skipBytes=100 and
                    // count-skipBytes is negative, so nothing is kept and 64 is counted. On the
                    // next 64-byte write, skipBytes=36, so 28 bytes are kept from buffer index 36.
                    var skipBytes = (long)(this.mlStartOffset - this.mlWritePos);
                    if (skipBytes > 0 && (count - skipBytes) > 0) {
                        numberBytesToWrite =
                            Math.Min((long)this.mlExpectedSize - this.BytesWritten, count - skipBytes);
                        if (numberBytesToWrite < 0) {
                            throw new MimevelException("numBytesWritten < 0");
                        }
                        else if ((skipBytes + numberBytesToWrite) > count) {
                            throw new MimevelException("bufOffset + numBytesWritten > count");
                        }
                        else {
                            moStm.Write(buffer, offset + (int)skipBytes, (int)numberBytesToWrite);
                            this.mlWritePos += (ulong)count;
                        }
                    }
                }
                this.mlWritePos += (ulong)numberBytesToWrite;
            }

            public byte[] ToArray() => this.moStm.ToArray();

            public ulong TotalBytesWritten => this.mlWritePos;
            public long BytesWritten => moStm.Position;
        }
    }
}
