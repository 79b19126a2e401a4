namespace garveLin.Net.Tools.WinWordHosting
{
    /// <summary>
    /// A text form field of a Word document: its 1-based position in the document (id), name,
    /// shown text, default text and the formula kept in the field's status text. The display text
    /// indices mark where a report parser found the field's text, -1 when it found none.
    /// </summary>
    public class WinWord2007DocumentFieldDescription
    {
        public int id;
        public string Name;
        public string Text;
        public string DefaultText;
        public string Formula;
        public int DisplayTextStartIndex;
        public int DisplayTextEndIndex;
    }
}
