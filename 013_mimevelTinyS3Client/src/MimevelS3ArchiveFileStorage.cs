/*
 * Stores archive files as S3 objects with a 62-byte header. Writing goes through an UploadStream
 * that buffers the bytes in a temporary file; disposing it hashes the content and builds the
 * header. It then writes the header plus the deflated and/or encrypted content to a second
 * temporary file and puts that file to the bucket. Reading checks the header and wraps the object
 * stream with a decryptor and then an inflater, the reverse of the writing order. GetFileInfo
 * downloads only the header through a Range request. Reading and writing share the AES key derived
 * from the encryption key string.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;

namespace mimevel.TinyS3Client
{
    /// <summary>
    /// Archive files in an S3 bucket, one object per file, addressed by owner, key and table id.
    /// Each object starts with a header (magic, flags, real size, SHA-256 of the content, IV); the
    /// content follows, deflated when asked for and AES-256 encrypted when an encryption key is set.
    /// </summary>
    public class MimevelS3ArchiveFileStorage
    {
        private const string Magic = "MVS3";
        private const byte Version = 1;
        private const byte FlagCompressed = 1;
        private const byte FlagEncrypted = 2;
        /// <summary>
        /// Header layout: bytes 0-3 the magic, byte 4 the version, byte 5 the flags, bytes 6-13 the
        /// uncompressed length as Int64, bytes 14-45 the SHA-256 of the plain content, and bytes
        /// 46-61 the IV; 4+1+1+8+32+16 = 62.
        /// </summary>
        private const int HeaderLength = 4 + 1 + 1 + 8 + 32 + 16;

        private readonly TinyS3StorageClient s3;
        /// <summary>
        /// 32 bytes, the SHA-256 of the key string's UTF-8 bytes, as AES-256 needs. It stays null
        /// without a key: uploads are then not encrypted, and reading an encrypted object throws.
        /// </summary>
        private readonly byte[] aesKey;

        public MimevelS3ArchiveFileStorage(string url, string bucket, string accessKey, string secret, string encryptionKey)
        {
            s3 = new TinyS3StorageClient(url, bucket, accessKey, secret);
            if (!string.IsNullOrEmpty(encryptionKey))
                using (var sha = SHA256.Create())
                    aesKey = sha.ComputeHash(Encoding.UTF8.GetBytes(encryptionKey));
        }

        public bool TestConnection()
        {
            return s3.BucketExists;
        }

        private static string ObjectPath(string owner, string key, string tableId)
        {
            // For example, owner "o1", key "k" and table "7" give "o1/t7/k".
            return owner + "/t" + tableId + "/" + key;
        }

        /// <summary>
        /// A stream that takes the file's content; closing it stores the file. The name and date
        /// belong to the caller's record: the object is addressed by owner, key and table alone.
        /// </summary>
        public UploadStream BeginStoreFile(string owner, string key, string tableId, string path, bool compress, DateTime? fileDate)
        {
            // Nothing is sent until the returned stream is disposed.
            return new UploadStream(this, ObjectPath(owner, key, tableId), compress);
        }

        public void StoreFile(string owner, string key, string tableId, byte[] data, string path, DateTime? fileDate)
        {
            // Content stored this way is never compressed; it is still encrypted when a key is
            // set.
            using (var upload = BeginStoreFile(owner, key, tableId, path, false, fileDate))
                upload.Write(data, 0, data.Length);
        }

        public ArchiveFile GetFile(string owner, string key, string tableId)
        {
            // Reads the whole decoded content into memory.
            using (var stream = GetFileReadStream(owner, key, tableId))
            using (var buffer = new MemoryStream())
            {
                stream.CopyTo(buffer);
                return new ArchiveFile { data = buffer.ToArray() };
            }
        }

        /// <summary>The file's content, decrypted and inflated while it is read.</summary>
        public Stream GetFileReadStream(string owner, string key, string tableId)
        {
            Stream stream = s3.GetObjectReadStream(s3.BucketName, ObjectPath(owner, key, tableId));
            // Consumes the 62 header bytes, so the stream is left at the start of the content.
            byte[] header = ReadHeader(stream);
            byte flags = header[5];
            // Decrypting comes first and inflating second, because uploads compress first and
            // encrypt second.
            if ((flags & FlagEncrypted) != 0)
                stream = new CryptoStream(stream, CreateAes(header).CreateDecryptor(), CryptoStreamMode.Read);
            if ((flags & FlagCompressed) != 0)
                stream = new DeflateStream(stream, CompressionMode.Decompress);
            return stream;
        }

        public bool Exists(string owner, string key, string tableId)
        {
            return s3.ObjectExists(s3.BucketName, ObjectPath(owner, key, tableId));
        }

        public long GetFileSize(string owner, string key, string tableId)
        {
            // The size comes from the header, so it is the uncompressed length, not the stored
            // object size.
            return GetFileInfo(owner, key, tableId, false, true).RealFileSize.Value;
        }

        /// <summary>Hash and real size from the object's header, each only when asked for.</summary>
        public ArchiveFileInfo GetFileInfo(string owner, string key, string tableId, bool withHash, bool withSize)
        {
            var headers = new HttpHeaders();
            // bytes=0-61, so only the header is fetched.
            headers.Add("Range", "bytes=0-" + (HeaderLength - 1));
            using (Stream stream = s3.GetObjectResponse(s3.BucketName, ObjectPath(owner, key, tableId), null, headers).AsStream())
            {
                byte[] header = ReadHeader(stream);
                return new ArchiveFileInfo
                {
                    Hash = withHash ? Hex(header, 14) : null,
                    RealFileSize = withSize ? BitConverter.ToInt64(header, 6) : (long?)null
                };
            }
        }

        public void DeleteFile(string owner, string key, string tableId)
        {
            s3.DeleteObject(ObjectPath(owner, key, tableId));
        }

        public void Move(string owner, string key, string tableId, string newOwner, string newKey, string newTableId)
        {
            s3.MoveObject(ObjectPath(owner, key, tableId), ObjectPath(newOwner, newKey, newTableId));
        }

        private static byte[] ReadHeader(Stream stream)
        {
            var header = new byte[HeaderLength];
            int read = 0, n;
            // Stream.Read may return fewer bytes than asked for, so the loop reads until 62 bytes
            // arrive or the stream ends (Read returns 0).
            while (read < HeaderLength && (n = stream.Read(header, read, HeaderLength - read)) > 0)
                read += n;
            // A short stream, a wrong magic or another version throws. The (string) cast picks the
            // constructor that takes the S3 error text, which stays null.
            if (read < HeaderLength || Encoding.ASCII.GetString(header, 0, 4) != Magic || header[4] != Version)
                throw new TinyS3Exception("not an archive file of this storage", (string)null);
            return header;
        }

        private Aes CreateAes(byte[] header)
        {
            if (aesKey == null)
                throw new TinyS3Exception("the archive file is encrypted, but no encryption key is set", (string)null);
            var aes = Aes.Create();
            aes.Key = aesKey;
            // The IV is the last 16 header bytes (46-61); the Aes defaults of CBC mode with PKCS7
            // padding apply to both directions.
            aes.IV = header.Skip(HeaderLength - 16).ToArray();
            return aes;
        }

        /// <summary>
        /// Collects the content in a temporary file; Close writes header and content to the bucket.
        /// </summary>
        public class UploadStream : Stream
        {
            private readonly MimevelS3ArchiveFileStorage storage;
            private readonly string objectPath;
            private readonly bool compress;
            /// <summary>
            /// Deleted when it is closed; setting it to null after disposal marks the upload as
            /// done.
            /// </summary>
            private FileStream content = new FileStream(Path.GetTempFileName(), FileMode.Create, FileAccess.ReadWrite, FileShare.None, 65536, FileOptions.DeleteOnClose);
            public readonly UploadInfo fileInfo;

            internal UploadStream(MimevelS3ArchiveFileStorage storage, string objectPath, bool compress)
            {
                this.storage = storage;
                this.objectPath = objectPath;
                this.compress = compress;
                fileInfo = new UploadInfo(this);
            }

            public override bool CanRead => false;
            public override bool CanSeek => false;
            /// <summary>
            /// Becomes false once the stream has been disposed and the content field is null.
            /// </summary>
            public override bool CanWrite => content != null;
            /// <summary>
            /// Bytes written so far, which is 0 before the first Write.
            /// </summary>
            public override long Length => fileInfo.RealFileSize ?? 0;
            /// <summary>
            /// The stream only appends, so the position always equals the length.
            /// </summary>
            public override long Position { get => Length; set => throw new NotSupportedException(); }
            public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();
            public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
            public override void SetLength(long value) => throw new NotSupportedException();

            public override void Write(byte[] buffer, int offset, int count)
            {
                content.Write(buffer, offset, count);
                // Kept current after each write, so fileInfo shows the uncompressed size during
                // the upload.
                fileInfo.RealFileSize = content.Length;
            }

            public override void Flush()
            {
                content?.Flush();
            }

            internal byte[] HashOfContent()
            {
                // Hashes from the start and restores the position afterwards, so later writes
                // still append: after 10 bytes are written the position goes 10, then 0, then 10
                // again.
                long position = content.Position;
                content.Position = 0;
                using (var sha = SHA256.Create())
                {
                    byte[] hash = sha.ComputeHash(content);
                    content.Position = position;
                    return hash;
                }
            }

            protected override void Dispose(bool disposing)
            {
                // The null check makes a second Dispose a no-op. If Upload throws, the finally
                // block still deletes the temporary file, and nothing is retried later.
                if (disposing && content != null)
                {
                    try
                    {
                        Upload();
                    }
                    finally
                    {
                        content.Dispose();
                        content = null;
                    }
                }
                base.Dispose(disposing);
            }

            private void Upload()
            {
                // Hashes the plain content before any compression or encryption, so the stored
                // hash describes what GetFileReadStream returns.
                byte[] hash = HashOfContent();
                fileInfo.Hash = Hex(hash, 0);
                var header = new byte[HeaderLength];
                Encoding.ASCII.GetBytes(Magic).CopyTo(header, 0);
                header[4] = Version;
                // For example, compressing with a key set gives 1 | 2 = 3.
                header[5] = (byte)((compress ? FlagCompressed : 0) | (storage.aesKey != null ? FlagEncrypted : 0));
                // BitConverter writes in the machine's byte order, and ReadHeader reads it back
                // the same way.
                BitConverter.GetBytes(content.Length).CopyTo(header, 6);
                hash.CopyTo(header, 14);
                // Each upload gets a fresh random IV, stored in the header so that reading can
                // rebuild the cipher.
                using (var random = RandomNumberGenerator.Create())
                {
                    var iv = new byte[16];
                    random.GetBytes(iv);
                    iv.CopyTo(header, HeaderLength - 16);
                }

                // Holds the header and the encoded content so that they can be rewound and sent as
                // one body.
                using (var stored = new FileStream(Path.GetTempFileName(), FileMode.Create, FileAccess.ReadWrite, FileShare.None, 65536, FileOptions.DeleteOnClose))
                {
                    stored.Write(header, 0, header.Length);
                    // Each layer leaves the one below open; closing them from the outside in
                    // flushes the compressor into the cipher and the cipher's last block.
                    var layers = new System.Collections.Generic.List<Stream>();
                    Stream target = stored;
                    // The cipher wraps the output file and the compressor wraps the cipher, so
                    // data is deflated first and encrypted second.
                    if (storage.aesKey != null)
                        layers.Add(target = new CryptoStream(target, storage.CreateAes(header).CreateEncryptor(), CryptoStreamMode.Write, true));
                    if (compress)
                        layers.Add(target = new DeflateStream(target, CompressionMode.Compress, true));
                    content.Position = 0;
                    content.CopyTo(target);
                    for (int i = layers.Count - 1; i >= 0; i--)
                        layers[i].Dispose();
                    // Rewinds so that the request body starts with the header.
                    stored.Position = 0;
                    storage.s3.PutObject(storage.s3.BucketName, objectPath, new StreamContent(stored));
                }
            }
        }

        private static string Hex(byte[] bytes, int offset)
        {
            // Converts 32 bytes from the offset into 64 uppercase hex characters without dashes.
            return BitConverter.ToString(bytes, offset, 32).Replace("-", "");
        }

        /// <summary>Hash (SHA-256, hex) and size of a file's content.</summary>
        public class ArchiveFileInfo
        {
            /// <summary>
            /// Null when GetFileInfo was not asked for the hash.
            /// </summary>
            public string Hash;
            /// <summary>
            /// Null when not asked for; otherwise the uncompressed length.
            /// </summary>
            public long? RealFileSize;

            public virtual string GetFileHash()
            {
                return Hash;
            }
        }

        /// <summary>The info of a file being stored: its hash is that of the content written so far.</summary>
        public class UploadInfo : ArchiveFileInfo
        {
            private readonly UploadStream upload;

            internal UploadInfo(UploadStream upload)
            {
                this.upload = upload;
            }

            public override string GetFileHash()
            {
                // Before the upload runs, Hash is null and the hash is computed over the content
                // written so far; after the upload the stored hash is returned.
                return Hash ?? Hex(upload.HashOfContent(), 0);
            }
        }

        public class ArchiveFile
        {
            /// <summary>
            /// The complete decoded content of the file.
            /// </summary>
            public byte[] data;
        }
    }
}
