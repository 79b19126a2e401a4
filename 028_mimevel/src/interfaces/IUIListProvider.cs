/*
 * Contract for supplying key-value pick lists by table name, optionally narrowed by a target id,
 * and for opening a record or its translation editor.
 */
using System.Collections.Generic;

namespace mimevel.interfaces
{
    public interface IUIListProvider
    {
        List<KeyValuePair<string, string>> ProvideListFor(string table);
        List<KeyValuePair<string, string>> ProvideListForEx(string table, string targetID);
        void ShowRecord(string tableID, string id);
        void EditTranslation(string tableID, string id);
    }
}
