/*
 * Empty abstract base type for spoolers, constructible only by subclasses.
 */
using mimevel.common;
using mimevel.interfaces;

namespace mimevel.apiclient;

public abstract class APIClientSpooler
{
    protected APIClientSpooler()
    {
    }
}
