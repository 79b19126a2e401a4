/*
 * Method attribute carrying a caller name and a maximum number of trials, which defaults to one
 * when not given.
 */
using System;

namespace mimevel.apiclient;

[AttributeUsage(AttributeTargets.Method)]
public class APISpoolerMethod : Attribute
{
    public APISpoolerMethod()
    {
    }

    public APISpoolerMethod(string strCaller)
    {
        Caller = strCaller;
    }

    public APISpoolerMethod(string strCaller, int nTrials)
    {
        Caller = strCaller;
        MaxTrials = nTrials;
    }

    public string Caller { get; set; }

    public int MaxTrials { get; set; } = 1;
}
