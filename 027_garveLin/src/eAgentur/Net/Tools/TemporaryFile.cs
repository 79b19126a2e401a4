/*
 * Reserves a temporary file name with a given extension, copies the file's contents to a stream on
 * request and deletes the file on disposal, ignoring any deletion error.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.IO;

namespace garveLin.Net.Tools
{
    public class TemporaryFile : IDisposable
    {
        public string FileName;
        private TempFileCollection tempFiles = new TempFileCollection();

        public static TemporaryFile CreateByExt(string ext)
        {
            var ret = new TemporaryFile();
            // Only the name is reserved, so the file must be written before CopyTo opens it.
            ret.FileName = ret.tempFiles.AddExtension(ext);
            return ret;
        }

        public void Dispose()
        {
            try
            {
                tempFiles.Delete();
            }
            catch
            {

            }
        }

        internal void CopyTo(System.IO.Stream stream)
        {
            using (FileStream fileStream = new FileStream(FileName, FileMode.Open))
            {
                fileStream.CopyTo(stream);
            }
        }

    }
}
