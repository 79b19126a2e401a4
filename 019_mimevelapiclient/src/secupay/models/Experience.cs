/*
 * Holds two integer counters, positive and negative.
 */
namespace mimevel.apiclient.secupay.models;
public class Experience
{
    public int positive { get; set; }
    public int negative { get; set; }
}
