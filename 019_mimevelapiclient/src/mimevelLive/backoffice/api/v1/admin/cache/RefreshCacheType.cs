/*
 * Names the five cache kinds an admin refresh can target.
 */
namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.admin.cache
{
    public enum RefreshCacheType
    {
        /// <summary>
        /// The values are implicit 0 to 4 in declaration order, so inserting or reordering members
        /// changes the numbers behind them.
        /// </summary>
        Lookup,
        Setting,
        Script,
        ProcessRule,
        AdditionalDataConfiguration,
    }
}
