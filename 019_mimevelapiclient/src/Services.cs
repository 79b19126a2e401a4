/*
 * Static holder for a logger and an API client logger resolved from a service provider. InitSite
 * must run first, and either value stays null if the provider lacks that service.
 */
using System;
using mimevel.common;
using mimevel.interfaces;

namespace mimevel.apiclient;

public class Services
{
    private static ILogger Logger;
    #region Singleton Logger

    private static IAPIClientLogger _APIClientLogger;

    public static void InitSite(IServiceProvider serviceProvider)
    {
        Logger = serviceProvider.GetService(typeof(ILogger)) as ILogger;
        _APIClientLogger = serviceProvider.GetService(typeof(IAPIClientLogger)) as IAPIClientLogger;
    }
    #endregion

    public static IAPIClientLogger APIClientLogger()
    {
        return _APIClientLogger;
    }

}
