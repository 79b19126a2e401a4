namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming
    // ReSharper disable MemberCanBePrivate.Global
    // ReSharper disable NotAccessedField.Global
    // ReSharper disable FieldCanBeMadeReadOnly.Global
    // ReSharper disable UnassignedField.Global

    public struct OLEMENUGROUPWIDTHS
    {
        /// <summary>
        /// A managed array, so it is not laid out inline; it needs explicit marshalling before it
        /// crosses COM.
        /// </summary>
        public int[] width;
    }

    // ReSharper restore UnassignedField.Global
    // ReSharper restore FieldCanBeMadeReadOnly.Global
    // ReSharper restore NotAccessedField.Global
    // ReSharper restore MemberCanBePrivate.Global
    // ReSharper restore InconsistentNaming
}
