/*
 * Partial investment update body that carries only a wallet and a nullable paid_at time.
 */
using System;

using Newtonsoft.Json;

using mimevel.apiclient.cashlink.registrar.models;

namespace mimevel.apiclient.cashlink.registrar.investments.patch
{
    public class Request
    {
        public string wallet { get; set; }
        public DateTime? paid_at { get; set; }
    }
}
