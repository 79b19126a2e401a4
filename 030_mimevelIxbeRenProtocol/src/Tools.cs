using System;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;
using System.Diagnostics;
using System.Runtime.Serialization.Json;
using System.Runtime.Serialization;

namespace mimevel.IxbeRenProtocol
{
    /// <summary>
    /// Helpers shared by the sending and receiving side: channel naming, a check for a running
    /// instance, and length-prefixed JSON framing over a stream.
    /// </summary>
    public class Tools
    {
		#region mutex

        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
		// ReSharper disable once InconsistentNaming
        internal static extern SafeWaitHandle OpenMutex(int desiredAccess, bool inheritHandle, string name);

        /// <summary>
        /// Only opens an existing mutex and never creates one, so a false result leaves no mutex
        /// behind; the handle is released at once.
        /// </summary>
        public static bool MutexExists(string name)
        {
            // Without kernel32 (Mono on Unix) named mutexes are not seen across processes; there
            // a running receiver shows by the socket file of its pipe, which has the same name.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                return File.Exists(Path.Combine(Path.GetTempPath(), "CoreFxPipe_" + name));
            // https://msdn.microsoft.com/library/windows/desktop/ms684323.aspx
            // SYNCHRONIZE = 0x00100000
            // MUTEX_MODIFY_STATE = 0x00000001
            SafeWaitHandle handle = OpenMutex(0x00100000 | 0x00000001, false, name);
            if (handle.IsInvalid)
            {
                return false;
            }

            handle.Dispose();
            return true;
        }
        #endregion // Mutex

        /// <summary>
        /// The session id is appended so instances in other user sessions on the same machine get a
        /// different name, e.g. owner "abc" in session 2 gives "mimevel.com.Protocol.npabc2".
        /// </summary>
        public static string GetChannelName(string owner, bool useNamedPipes)
        {
            // The same string names both the instance mutex and the pipe, so both sides must build
            // it through this method.
            return (useNamedPipes ? "ixbeRenInstance_" : "mimevel.com.Protocol.np") + owner + Process.GetCurrentProcess().SessionId;
        }

        public static bool IsApplicationRunning(string strOwner, bool useNamedPipes)
        {
            return MutexExists(GetChannelName(strOwner, useNamedPipes));
        }

        /// <summary>
		/// Communication-Methods:
        /// Use 4 Bytes at the beginning as size of the following data, send in little endian
        /// </summary>
        internal static void SerializeObject<T>(Stream outStm, T obj)
        {
            DataContractJsonSerializer json = new DataContractJsonSerializer(typeof(T));
            MemoryStream ms = new MemoryStream();
            json.WriteObject(ms, obj);
            // The length prefix counts bytes of the UTF-8 JSON, not characters.
            byte[] info = ms.ToArray();
            // first write the length (needed to read end off stream) as 32bit integer
            byte[] infoLength = BitConverter.GetBytes(info.Length);
            // BitConverter uses machine byte order, which is little endian on the platforms .NET 8
            // targets for Windows.
            outStm.Write(infoLength, 0, 4);
            // ... then write the actual data
            outStm.Write(info, 0, info.Length);
            outStm.Flush();
        }

        internal static T DeserializeObject<T>(Stream inputStm)
        {
            DataContractJsonSerializer json = new DataContractJsonSerializer(typeof(T));

            byte[] lengthInArray = new byte[4];
            // Assumes all four prefix bytes arrive in one read; a short read leaves the length
            // partly zero.
            inputStm.Read(lengthInArray, 0, 4);
            int infoLength = BitConverter.ToInt32(lengthInArray, 0);
            // A zero or negative length yields default(T), so the caller gets null for reference
            // types.
            if (infoLength > 0)
            {
                // read the actual data in chunks, so memory grows only with the data that really arrives
                MemoryStream info = new MemoryStream();
                // The buffer is capped at 81920 bytes so a large declared length does not allocate
                // that much up front.
                byte[] buffer = new byte[Math.Min(infoLength, 81920)];
                int totalRead = 0;
                while (totalRead < infoLength)
                {
                    int read = inputStm.Read(buffer, 0, Math.Min(buffer.Length, infoLength - totalRead));
                    // If the stream ends early the loop stops and the truncated JSON is handed to
                    // the serializer, which then throws.
                    if (read <= 0)
                        break;
                    info.Write(buffer, 0, read);
                    totalRead += read;
                }

                info.Position = 0;
                return (T)json.ReadObject(info);
            }
            return default(T);
        }

		[DataContract]
        public class Request
        {
            [DataMember]
            public string cmd;
            [DataMember]
            public string[] args;
        }

        /// <summary>
        /// Has no DataContract attribute, so the serializer treats it as a plain type and writes
        /// its public fields.
        /// </summary>
        public class Response
        {
            [DataMember]
            public object result;
        }
    }
}
