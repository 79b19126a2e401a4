using System;

namespace garveLin.Net.Tools
{
    internal static class ProgIdTypes
    {
        /// <summary>
        /// The registered COM class of the ProgId on Windows. Where there is no COM class (Mono, or
        /// no Word installed), the program's class whose full name is the ProgId, in the assembly
        /// named like its first part: "Word.Application" is Word.Application in Word.dll.
        /// </summary>
        public static Type GetTypeFromProgID(string progId)
        {
            var comType = Environment.OSVersion.Platform == PlatformID.Win32NT ? Type.GetTypeFromProgID(progId) : null;
            return comType ?? Type.GetType(progId + ", " + progId.Split('.')[0], true);
        }
    }
}
