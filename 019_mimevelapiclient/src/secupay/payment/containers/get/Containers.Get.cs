/*
 * Paged container list: the shared list response plus the container records in data.
 */
using mimevel.apiclient.secupay.list.@get;

namespace mimevel.apiclient.secupay.payment.containers.@get
{
    public class Response : mimevel.apiclient.secupay.list.@get.Response
    {
        public payment.container.@get.Response[]  data { get; set; }
    }
}
