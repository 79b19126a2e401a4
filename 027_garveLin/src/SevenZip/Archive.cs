/*
 * Parses a 7z archive's header into ArchiveFile entries keyed by file name. Opening reads the
 * 32-byte start header and jumps to the next header it points at. While that header is marked as
 * encoded, it is decoded through its own folder and the result is read instead. ReadHeader then
 * takes the sections in a fixed order: archive properties, additional streams, main streams, files
 * info. ReadStreamsInfo yields folders, pack positions and flat per-stream sizes and digests,
 * ReadFilesInfo yields one entry per file, and AssignFiles pairs the two. Each parser advances the
 * same HeaderReader, so the order of reads must follow the byte layout exactly.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using mimevel.common.Exceptions;

namespace SevenZip {
    /// <summary>
    /// Reads the headers of a 7z archive (plain or LZMA-encoded) and offers each file as an
    /// ArchiveFile under its name in Files.
    /// </summary>
    public class Archive : IDisposable {
        /// <summary>
        /// The file must begin with these bytes; any other start fails with "no 7z archive".
        /// </summary>
        private static readonly byte[] Signature = { (byte)'7', (byte)'z', 0xBC, 0xAF, 0x27, 0x1C };
        /// <summary>
        /// The start header is read in one piece of this size. The next header offset and every
        /// pack position are counted from its end.
        /// </summary>
        private const int SignatureHeaderSize = 32;

        /// <summary>
        /// IDs that tag each section and property of the header; kEnd closes a section's list.
        /// </summary>
        private const byte kEnd = 0x00, kHeader = 0x01, kArchiveProperties = 0x02, kAdditionalStreamsInfo = 0x03,
            kMainStreamsInfo = 0x04, kFilesInfo = 0x05, kPackInfo = 0x06, kUnPackInfo = 0x07, kSubStreamsInfo = 0x08,
            kSize = 0x09, kCRC = 0x0A, kFolder = 0x0B, kCodersUnPackSize = 0x0C, kNumUnPackStream = 0x0D,
            kEmptyStream = 0x0E, kEmptyFile = 0x0F, kName = 0x11, kCTime = 0x12, kATime = 0x13, kMTime = 0x14, kWinAttributes = 0x15,
            kEncodedHeader = 0x17;

        /// <summary>
        /// Positioned and read by ReadHeaders and closed by Dispose.
        /// </summary>
        internal SevenZipInputStream inputStream;

        /// <summary>
        /// The archive's files by name; with ignoreCase the names match regardless of case.
        /// </summary>
        public Dictionary<string, ArchiveFile> Files { get; }

        /// <summary>
        /// One coder of a folder: its method ID bytes, its optional properties, and stream counts
        /// that stay one unless the flags byte lists them.
        /// </summary>
        public class CoderInfo {
            public byte[] method;
            public byte[] properties;
            public ulong numInStreams = 1;
            public ulong numOutStreams = 1;
        }

        public class Folder {
            public CoderInfo[] coders;
            public ulong[] unpackSizes;
            /// <summary>
            /// The folder's CRC from the unpack info, or null when none is listed.
            /// ReadSubStreamsInfo reuses it for a folder that holds one stream.
            /// </summary>
            public uint? digest;
            /// <summary>
            /// Absolute file offset of the folder's first packed byte, set by ReadStreamsInfo once
            /// the section is fully read.
            /// </summary>
            public ulong packStart;

            /// <summary>
            /// The size of the folder's final output: the coder output that no bind pair consumes,
            /// which is the first one for the single-coder folders this reader decodes.
            /// </summary>
            public ulong UnpackSize => this.unpackSizes[0];
        }

        public class FilesInfo {
            public class FileEntry {
                public string FileName;
                public ulong? UncompressedSize;
                public ulong? CompressedSize;
                public uint? Attributes;
                /// <summary>
                /// Stays true unless an empty-stream bit clears it. IsEmptyFile only matters for
                /// entries without a stream.
                /// </summary>
                public bool HasStream = true;
                public bool IsEmptyFile;
                /// <summary>
                /// Keyed by "createtime", "lastaccesstime" or "lastwritetime"; it holds only the
                /// times the header defines.
                /// </summary>
                public Dictionary<string, DateTime> FileTimes = new Dictionary<string, DateTime>();
            }
        }

        /// <summary>
        /// Result of one streams-info section. numUnpackStreams holds one count per folder and
        /// stays null until sub-stream info or the default fills it. subStreamSizes and
        /// subStreamDigests run flat over all folders' streams in order.
        /// </summary>
        private class StreamsInfo {
            public ulong packPos;
            public ulong[] packSizes = new ulong[0];
            public Folder[] folders = new Folder[0];
            public ulong[] numUnpackStreams;
            public List<ulong> subStreamSizes = new List<ulong>();
            public List<uint?> subStreamDigests = new List<uint?>();
        }

        private Archive(Stream stream, bool ignoreCase) {
            this.inputStream = new SevenZipInputStream(stream);
            // Names compare by code unit either way; case is folded only when ignoreCase is set.
            this.Files = new Dictionary<string, ArchiveFile>(ignoreCase ? StringComparer.OrdinalIgnoreCase : StringComparer.Ordinal);
        }

        public static Archive Open(string path, bool ignoreCase) {
            var archive = new Archive(File.OpenRead(path), ignoreCase);
            try {
                archive.ReadHeaders();
            }
            catch {
                // A header that fails to parse must not leave the file open, so the archive is
                // disposed and the exception is rethrown unchanged.
                archive.Dispose();
                throw;
            }
            return archive;
        }

        public bool ContainsFile(string fileName) => this.Files.ContainsKey(fileName);

        public void Dispose() => this.inputStream.Dispose();

        private void ReadHeaders() {
            var start = this.inputStream.ReadBytes(SignatureHeaderSize);
            if (!start.Take(Signature.Length).SequenceEqual(Signature)) {
                throw new MimevelException("no 7z archive");
            }
            // Offset 12 holds the next header's 64-bit offset from the end of the start header,
            // and offset 20 holds its 64-bit size.
            var nextHeaderOffset = BitConverter.ToUInt64(start, 12);
            var nextHeaderSize = BitConverter.ToUInt64(start, 20);
            this.inputStream.Position = SignatureHeaderSize + (long)nextHeaderOffset;
            // The whole next header is read into memory, and all parsing below works on this
            // buffer rather than on the stream.
            var header = new HeaderReader(this.inputStream.ReadBytes((int)nextHeaderSize));
            var id = header.ReadByte();
            // An encoded header is a folder of its own whose output is the real header.
            while (id == kEncodedHeader) {
                // The encoded header is a streams-info section whose first folder yields the real
                // header bytes.
                var info = this.ReadStreamsInfo(header);
                var folder = info.folders[0];
                // A temporary entry covering the folder's whole output from offset 0 lets the
                // normal read path decode the header.
                var file = new ArchiveFile(new FilesInfo.FileEntry { UncompressedSize = folder.UnpackSize },
                    0, folder.packStart, folder.UnpackSize, folder, this, null);
                header = new HeaderReader(file.Read());
                // The decoded bytes start with their own ID, which may again be kEncodedHeader, so
                // the loop repeats.
                id = header.ReadByte();
            }
            if (id != kHeader) {
                throw new MimevelException("7z header expected");
            }
            this.ReadHeader(header);
        }

        private void ReadHeader(HeaderReader header) {
            var id = header.ReadByte();
            // Archive properties are skipped: each type byte is followed by a size and that many
            // bytes, until kEnd.
            if (id == kArchiveProperties) {
                while (header.ReadByte() != kEnd) {
                    header.Skip(header.ReadNumber());
                }
                id = header.ReadByte();
            }
            if (id == kAdditionalStreamsInfo) {
                this.ReadStreamsInfo(header);
                id = header.ReadByte();
            }
            // The default has no folders, so an archive holding only empty files or directories
            // still gets through AssignFiles.
            var info = new StreamsInfo();
            if (id == kMainStreamsInfo) {
                info = this.ReadStreamsInfo(header);
                id = header.ReadByte();
            }
            var entries = new List<FilesInfo.FileEntry>();
            if (id == kFilesInfo) {
                // Without a files-info section no entry is created and Files stays empty.
                entries = ReadFilesInfo(header);
            }
            this.AssignFiles(info, entries);
        }

        /// <summary>
        /// Hands each file with data the folder that holds it, its offset in the folder's output and
        /// its size. An empty file reads as a copy of no bytes; directories are left out.
        /// </summary>
        private void AssignFiles(StreamsInfo info, List<FilesInfo.FileEntry> entries) {
            // A single copy coder (method byte 0) over zero bytes, so an empty file reads as
            // nothing.
            var nothing = new Folder { coders = new[] { new CoderInfo { method = new byte[] { 0 } } }, unpackSizes = new ulong[] { 0 }, packStart = SignatureHeaderSize };
            // Empty files are added first. A data file with the same name added later replaces its
            // entry, because the indexer overwrites.
            foreach (var entry in entries.Where(e => e.IsEmptyFile)) {
                entry.UncompressedSize = 0;
                this.Files[entry.FileName] = new ArchiveFile(entry, 0, nothing.packStart, 0, nothing, this, null);
            }
            var folderIndex = 0;
            var streamInFolder = 0UL;
            var subStream = 0;
            ulong offset = 0;
            // Example: folder 0 holds two streams of sizes 10 and 5, and folder 1 holds one stream
            // of size 7. File A gets folder 0 at offset 0 with size 10, and file B gets offset 10
            // with size 5. Then streamInFolder reaches 2, so C moves to folder 1 at offset 0 with
            // size 7.
            foreach (var entry in entries.Where(e => e.HasStream)) {
                // Folders with zero streams are passed over here as well, because 0 >= 0 holds at
                // once.
                while (folderIndex < info.folders.Length && streamInFolder >= info.numUnpackStreams[folderIndex]) {
                    folderIndex++;
                    streamInFolder = 0;
                    offset = 0;
                }
                if (folderIndex >= info.folders.Length) {
                    throw new MimevelException("7z archive holds more files than streams");
                }
                var folder = info.folders[folderIndex];
                // subStream counts across all folders, so it indexes the flat size and digest
                // lists built in ReadSubStreamsInfo.
                var size = info.subStreamSizes[subStream];
                entry.UncompressedSize = size;
                // A copied stream is read at its own place in the pack stream; a coded one is
                // decoded from the folder's start and cut out of the output at offset.
                var copied = folder.coders.Length == 1 && folder.coders[0].method.SequenceEqual(new byte[] { 0 });
                // Example: with packStart 132 and file B at offset 10, a copy folder reads B from
                // file offset 142. A coded folder starts decoding at 132 and keeps output bytes 10
                // to 14.
                var file = new ArchiveFile(entry, offset, folder.packStart + (copied ? offset : 0), size, folder, this, null) {
                    digest = info.subStreamDigests[subStream]
                };
                // On duplicate names the later entry wins.
                this.Files[entry.FileName] = file;
                offset += size;
                streamInFolder++;
                subStream++;
            }
        }

        private StreamsInfo ReadStreamsInfo(HeaderReader header) {
            var info = new StreamsInfo();
            byte id;
            // Sections may come in any order until kEnd. These sections carry no size, so an
            // unknown ID cannot be skipped and aborts the parse.
            while ((id = header.ReadByte()) != kEnd) {
                switch (id) {
                    case kPackInfo:
                        this.ReadPackInfo(header, info);
                        break;
                    case kUnPackInfo:
                        ReadUnPackInfo(header, info);
                        break;
                    case kSubStreamsInfo:
                        ReadSubStreamsInfo(header, info);
                        break;
                    default:
                        throw new MimevelException($"unexpected 7z property {id}");
                }
            }
            // Without a sub-streams section, each folder is one stream of its full unpack size and
            // carries the folder's own digest.
            if (info.numUnpackStreams == null) {
                info.numUnpackStreams = info.folders.Select(f => 1UL).ToArray();
                info.subStreamSizes.AddRange(info.folders.Select(f => f.UnpackSize));
                info.subStreamDigests.AddRange(info.folders.Select(f => f.digest));
            }
            // Folders take their pack streams in order, one each for the coders read here.
            var packStart = SignatureHeaderSize + info.packPos;
            // Example: packPos 100 and pack sizes 40 and 60 put folder 0 at offset 132 and folder
            // 1 at 172. A folder without a listed size adds nothing.
            for (var i = 0; i < info.folders.Length; i++) {
                info.folders[i].packStart = packStart;
                packStart += i < info.packSizes.Length ? info.packSizes[i] : 0;
            }
            return info;
        }

        private void ReadPackInfo(HeaderReader header, StreamsInfo info) {
            // Counted from the end of the start header, as packStart shows below.
            info.packPos = header.ReadNumber();
            var count = (int)header.ReadNumber();
            byte id;
            while ((id = header.ReadByte()) != kEnd) {
                if (id == kSize) {
                    // One size for each of the count pack streams.
                    info.packSizes = Enumerable.Range(0, count).Select(i => header.ReadNumber()).ToArray();
                }
                else if (id == kCRC) {
                    header.ReadDigests(count);
                }
            }
        }

        private static void ReadUnPackInfo(HeaderReader header, StreamsInfo info) {
            // The folder count must follow kFolder directly. The next byte must be zero; any other
            // value would place the folders elsewhere, and this reader refuses that.
            header.Expect(kFolder);
            var count = (int)header.ReadNumber();
            if (header.ReadByte() != 0) {
                throw new MimevelException("external 7z folders are not supported");
            }
            info.folders = Enumerable.Range(0, count).Select(i => ReadFolder(header)).ToArray();
            header.Expect(kCodersUnPackSize);
            foreach (var folder in info.folders) {
                // One unpack size is listed for each coder output, across all coders of the
                // folder; UnpackSize takes the first.
                var outStreams = folder.coders.Aggregate(0UL, (sum, c) => sum + c.numOutStreams);
                folder.unpackSizes = Enumerable.Range(0, (int)outStreams).Select(i => header.ReadNumber()).ToArray();
            }
            byte id;
            while ((id = header.ReadByte()) != kEnd) {
                if (id == kCRC) {
                    // Either an all-defined byte or a bit vector over the folders, then a CRC for
                    // each folder marked defined.
                    var digests = header.ReadDigests(count);
                    for (var i = 0; i < count; i++) {
                        info.folders[i].digest = digests[i];
                    }
                }
            }
        }

        private static Folder ReadFolder(HeaderReader header) {
            var coders = new CoderInfo[header.ReadNumber()];
            for (var i = 0; i < coders.Length; i++) {
                // Flags byte: the low four bits give the method ID's length, 0x10 says that input
                // and output stream counts follow, and 0x20 says that a property block follows,
                // preceded by its size.
                var flags = header.ReadByte();
                var coder = new CoderInfo { method = header.ReadBytes(flags & 0x0F) };
                if ((flags & 0x10) != 0) {
                    coder.numInStreams = header.ReadNumber();
                    coder.numOutStreams = header.ReadNumber();
                }
                if ((flags & 0x20) != 0) {
                    coder.properties = header.ReadBytes((int)header.ReadNumber());
                }
                coders[i] = coder;
            }
            var totalIn = coders.Aggregate(0UL, (sum, c) => sum + c.numInStreams);
            var totalOut = coders.Aggregate(0UL, (sum, c) => sum + c.numOutStreams);
            // Bind pairs and packed stream indices: the coders are applied in their order, so only
            // their count is needed.
            for (var i = 0UL; i < totalOut - 1; i++) {
                // Each bind pair is two numbers, and totalOut - 1 pairs link the coders. A single
                // coder with one input and one output has none.
                header.ReadNumber();
                header.ReadNumber();
            }
            // Inputs not fed by a bind pair are packed streams, and their indices are listed only
            // when there is more than one. For a single simple coder this is 1 - 0 = 1, so nothing
            // is read.
            var packed = totalIn - (totalOut - 1);
            if (packed > 1) {
                for (var i = 0UL; i < packed; i++) {
                    header.ReadNumber();
                }
            }
            return new Folder { coders = coders };
        }

        private static void ReadSubStreamsInfo(HeaderReader header, StreamsInfo info) {
            // Each folder has one stream unless kNumUnPackStream lists the counts.
            info.numUnpackStreams = info.folders.Select(f => 1UL).ToArray();
            var id = header.ReadByte();
            if (id == kNumUnPackStream) {
                for (var i = 0; i < info.folders.Length; i++) {
                    info.numUnpackStreams[i] = header.ReadNumber();
                }
                id = header.ReadByte();
            }
            // The last stream of each folder takes what the listed sizes leave of the output.
            for (var i = 0; i < info.folders.Length; i++) {
                // Sizes are listed for all but the last stream. Example: unpack size 100 with
                // three streams listed as 30 and 50 leaves 20 for the third.
                var n = info.numUnpackStreams[i];
                if (n == 0) {
                    // A folder with no streams adds no size, which keeps the flat list in step
                    // with AssignFiles, since it skips such folders too.
                    continue;
                }
                ulong sum = 0;
                for (var j = 1UL; j < n && id == kSize; j++) {
                    var size = header.ReadNumber();
                    info.subStreamSizes.Add(size);
                    sum += size;
                }
                info.subStreamSizes.Add(info.folders[i].UnpackSize - sum);
            }
            if (id == kSize) {
                id = header.ReadByte();
            }
            // Digests are listed only for streams whose folder digest does not already cover them.
            var unknown = info.folders.Select((f, i) => info.numUnpackStreams[i] == 1 && f.digest.HasValue ? 0 : (int)info.numUnpackStreams[i]).Sum();
            uint?[] digests = null;
            while (id != kEnd) {
                if (id == kCRC) {
                    digests = header.ReadDigests(unknown);
                }
                id = header.ReadByte();
            }
            // k walks the CRC list in order. Without a kCRC property, digests stays null and those
            // streams get a null digest.
            var k = 0;
            for (var i = 0; i < info.folders.Length; i++) {
                var folder = info.folders[i];
                if (info.numUnpackStreams[i] == 1 && folder.digest.HasValue) {
                    info.subStreamDigests.Add(folder.digest);
                    continue;
                }
                for (var j = 0UL; j < info.numUnpackStreams[i]; j++) {
                    info.subStreamDigests.Add(digests?[k++]);
                }
            }
        }

        private static List<FilesInfo.FileEntry> ReadFilesInfo(HeaderReader header) {
            var count = (int)header.ReadNumber();
            var entries = Enumerable.Range(0, count).Select(i => new FilesInfo.FileEntry()).ToList();
            byte id;
            while ((id = header.ReadByte()) != kEnd) {
                var size = (int)header.ReadNumber();
                // Each property carries its byte size, so end lets the loop jump to the next
                // property even for IDs it does not handle.
                var end = header.Position + size;
                switch (id) {
                    case kEmptyStream:
                        // A set bit marks an entry without a data stream, which is either an empty
                        // file or a directory.
                        var empty = header.ReadBits(count);
                        for (var i = 0; i < count; i++) {
                            entries[i].HasStream = !empty[i];
                        }
                        break;
                    case kEmptyFile:
                        // One bit for each entry without data: set for an empty file, clear for a
                        // directory.
                        var withoutStream = entries.Where(e => !e.HasStream).ToList();
                        // This relies on kEmptyStream having come first, because only entries
                        // already marked as streamless get a bit.
                        var emptyFile = header.ReadBits(withoutStream.Count);
                        for (var i = 0; i < withoutStream.Count; i++) {
                            withoutStream[i].IsEmptyFile = emptyFile[i];
                        }
                        break;
                    case kName:
                        // The names must be preceded by a zero byte; any other value aborts the
                        // parse.
                        header.Expect(0);
                        // Names are UTF-16 little endian, each ended by a zero character.
                        // Splitting leaves one empty item after the last name, and the loop below
                        // never uses it.
                        var names = Encoding.Unicode.GetString(header.ReadBytes(end - header.Position)).Split('\0');
                        for (var i = 0; i < count; i++) {
                            entries[i].FileName = names[i];
                        }
                        break;
                    case kCTime:
                    case kATime:
                    case kMTime:
                        var key = id == kCTime ? "createtime" : id == kATime ? "lastaccesstime" : "lastwritetime";
                        // Either an all-defined byte or a bit vector, then a zero byte, then one
                        // 64-bit FILETIME in UTC for each defined entry, in entry order.
                        var timeDefined = header.ReadDefinedBits(count);
                        header.Expect(0);
                        for (var i = 0; i < count; i++) {
                            if (timeDefined[i]) {
                                entries[i].FileTimes[key] = DateTime.FromFileTimeUtc((long)header.ReadUInt64());
                            }
                        }
                        break;
                    case kWinAttributes:
                        var attributesDefined = header.ReadDefinedBits(count);
                        header.Expect(0);
                        for (var i = 0; i < count; i++) {
                            if (attributesDefined[i]) {
                                // A 32-bit attribute word, stored only for entries marked defined.
                                entries[i].Attributes = header.ReadUInt32();
                            }
                        }
                        break;
                }
                // Jumping to end keeps the reader aligned with the next property even when a case
                // read less or matched no ID.
                header.Position = end;
            }
            return entries;
        }

        /// <summary>
        /// Reads the numbers, bit vectors and digests of a 7z header held in memory.
        /// </summary>
        private class HeaderReader {
            private readonly byte[] data;
            /// <summary>
            /// Public so that ReadFilesInfo can compute a property's end from it and set it there
            /// afterwards.
            /// </summary>
            public int Position;

            public HeaderReader(byte[] data) {
                this.data = data;
            }

            public byte ReadByte() {
                // Reading past the buffer throws EndOfStreamException instead of an index error.
                if (this.Position >= this.data.Length) {
                    throw new EndOfStreamException("7z header ends early");
                }
                return this.data[this.Position++];
            }

            public byte[] ReadBytes(int count) {
                var bytes = new byte[count];
                // There is no bounds check here; Array.Copy throws if count runs past the data.
                Array.Copy(this.data, this.Position, bytes, 0, count);
                this.Position += count;
                return bytes;
            }

            /// <summary>
            /// Nothing is checked here; a position past the end only fails at the next read.
            /// </summary>
            public void Skip(ulong count) => this.Position += (int)count;

            public void Expect(byte value) {
                if (this.ReadByte() != value) {
                    throw new MimevelException($"7z header: {value} expected");
                }
            }

            /// <summary>
            /// The leading one bits of the first byte count the bytes that follow (little endian);
            /// the first byte's remaining bits are the value's high part.
            /// </summary>
            public ulong ReadNumber() {
                // Example: a first byte of 0x05 has a clear top bit and returns 5. The bytes 0x81
                // 0x02 read one extra byte (0x02), then find bit 0x40 clear and add (0x81 & 0x3F)
                // << 8, which gives 0x102 = 258.
                var first = this.ReadByte();
                byte mask = 0x80;
                ulong value = 0;
                for (var i = 0; i < 8; i++) {
                    if ((first & mask) == 0) {
                        return value | ((ulong)(first & (mask - 1)) << (8 * i));
                    }
                    value |= (ulong)this.ReadByte() << (8 * i);
                    mask >>= 1;
                }
                // Reached only when the first byte is 0xFF: the eight following bytes form the
                // whole value.
                return value;
            }

            public uint ReadUInt32() {
                // BitConverter reads in the machine's byte order.
                var value = BitConverter.ToUInt32(this.data, this.Position);
                this.Position += 4;
                return value;
            }

            public ulong ReadUInt64() {
                var value = BitConverter.ToUInt64(this.data, this.Position);
                this.Position += 8;
                return value;
            }

            public bool[] ReadBits(int count) {
                var bits = new bool[count];
                byte current = 0;
                for (var i = 0; i < count; i++) {
                    // A new byte is read every eight items, and bits are taken from the high bit
                    // down. Ten items use two bytes, and item 8 is the high bit of the second
                    // byte.
                    if (i % 8 == 0) {
                        current = this.ReadByte();
                    }
                    bits[i] = (current & (0x80 >> (i % 8))) != 0;
                }
                return bits;
            }

            /// <summary>
            /// A first byte other than zero means every item is defined; else a bit vector follows.
            /// </summary>
            public bool[] ReadDefinedBits(int count)
                => this.ReadByte() != 0 ? Enumerable.Repeat(true, count).ToArray() : this.ReadBits(count);

            /// <summary>
            /// One 32-bit CRC follows for each defined item, in order; undefined items get null.
            /// </summary>
            public uint?[] ReadDigests(int count)
                => this.ReadDefinedBits(count).Select(defined => defined ? this.ReadUInt32() : (uint?)null).ToArray();
        }
    }
}
