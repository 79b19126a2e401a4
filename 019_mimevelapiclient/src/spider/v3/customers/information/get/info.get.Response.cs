/*
 * Result of GetCustomersInformation; unlike the other shapes here, its properties are PascalCase,
 * so binding to the JSON fields depends on the serializer's case handling.
 */
using System;

namespace mimevel.apiclient.spider.v3.customers.information.get
{
    public class Response
    {
        public String Reference { get; set; }
        public String ContractReference { get; set; }
        public String ContractState { get; set; }
        public Int32 LastCheckId { get; set; }
        public Int32 LastCheckTime { get; set; }
        public Int32 LastCheckVerificationId { get; set; }
        public Int32 LastCheckVerificationTime { get; set; }
    }
}
