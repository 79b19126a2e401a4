/*
 * Contract for reading one setting by key, returned as object so callers must cast it.
 */
namespace mimevel.interfaces
{
    public interface IMimevelSettingsServices
    {
        object GetMimevelSetting(string strKey);
    }
}
