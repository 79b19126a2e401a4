namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.system.cache
{
    /// <summary>
    /// Defines the RefreshCacheType.
    /// </summary>
    public enum RefreshCacheType
    {
        /// <summary>
        /// RefreshCacheType "Lookup" values is "Lookup".
        /// </summary>
        Lookup,

        /// <summary>
        /// RefreshCacheType "Setting" values is "Setting".
        /// </summary>
        Setting,

        /// <summary>
        /// RefreshCacheType "Script" values is "Script".
        /// </summary>
        Script,

        /// <summary>
        /// RefreshCacheType "ProcessRule" values is "ProcessRule".
        /// </summary>
        ProcessRule,

        /// <summary>
        /// RefreshCacheType "AdditionalDataConfiguration" values is "AdditionalDataConfiguration".
        /// </summary>
        AdditionalDataConfiguration,

        /// <summary>
        /// RefreshCacheType "CustomAPIEndpoints" values is "CustomAPIEndpoints".
        /// </summary>
        CustomAPIEndpoints
    }
}
