/*
 * Holds one error message from an error reply; GetErrors parses an array of these.
 */
using System;

namespace mimevel.apiclient.worldcheckone.error
{
    public class Error
    {
        public String error { get; set; }
    }
}
