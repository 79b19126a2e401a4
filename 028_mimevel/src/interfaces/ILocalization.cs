/*
 * Contract for looking up translated text by key, with an optional default text.
 */
namespace mimevel.interfaces
{
    public interface ILocalization
    {
        string Translate(string strKey, string strDefaultText = null);
    }
}
