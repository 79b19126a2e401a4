/*
 * Declares an empty internal list of strings that any caller can fill with file paths.
 */
using System.Collections.Generic;

namespace mimevel.NetCore.Compatibility.Microsoft.VisualBasic
{
    internal class TempFileCollection : List<string> 
    {
    }
}
