using System;
using System.IO;

namespace mimevel.common.csharp.IOStream
{
    /// <summary>
    /// Base of streams that can only be written to: reading, seeking and positioning are not supported.
    /// </summary>
    public abstract class WriteOnlyStreamBase : Stream
    {
        public override bool CanRead => false;
        public override bool CanSeek => false;
        public override bool CanWrite => true;

        public override long Position
        {
            get => throw new NotSupportedException();
            set => throw new NotSupportedException();
        }

        public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();
        public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
        public override void SetLength(long value) => throw new NotSupportedException();
    }
}
