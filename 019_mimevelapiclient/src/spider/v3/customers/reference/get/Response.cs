/*
 * Abstract base of a customer read back: every create field, plus id and versionId.
 */
using System;

namespace mimevel.apiclient.spider.v3.customers.reference.get
{
    public abstract class Response : customers.post.Request
    {
        public Int32 id { get; set; }
        public Int32 versionId { get; set; }

    }
}
