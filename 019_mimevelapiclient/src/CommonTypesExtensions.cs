using mimevel.common;

namespace mimevel.apiclient
{
    /// <summary>
    /// x.MakeText() and x.MakeBool() for the clients of this part: mimevel.common's functions as extension methods.
    /// They stand here and not in mimevel.common, where a Visual Basic class that imports it would bind a plain
    /// MakeText(x) to Me.MakeText() instead of the module function.
    /// </summary>
    internal static class CommonTypesExtensions
    {
        public static string MakeText(this object value) => mdCommonTypes.MakeText(value);

        public static bool MakeBool(this object value) => mdCommonTypes.MakeBool(value);
    }
}
