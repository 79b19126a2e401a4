/*
 * Reduced form of a sord that carries only its name string.
 */
namespace mimevel.apiclient.elo.models
{
    public class SimpleSord
    {
        public string name { get; set; }
    }
}
