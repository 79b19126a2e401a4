/*
 * Request bodies for creating payments, plus the reply type. Request is abstract, so CreatePayment
 * needs a concrete subclass such as PayInRequest or PayOutRequest. Both subclasses share the
 * redirect, contract, customer, amount, currency, purpose and order fields.
 */
using System.Collections.Generic;
using mimevel.apiclient.secupay.models;
using mimevel.apiclient.secupay.payment.customer.@get;
using P = mimevel.apiclient.secupay.payment;

namespace mimevel.apiclient.secupay.payment.post
{
    public abstract class Request
    {
        public RedirectUrl redirect_url { get; set; }


        public string? contract { get; set; }


        public P.customer.@get.Response? customer { get; set; }


        public OptData opt_data { get; set; }


        public int amount { get; set; }


        public string? currency { get; set; }


        public string? purpose { get; set; }


        public string? order_id { get; set; }
    }

    public class PayOutRequest : Request
    {
        public TransactionItem[] transaction_list { get; set; }
    }

    public class PayInRequest : Request
    {
        /// <summary>
        /// Starts with an empty basket list so items can be added without first checking for null.
        /// </summary>
        public PayInRequest()
        {
            basket = new List<Basket>();
        }

        public string[] payment_methods { get; set; }

        public List<Basket> basket { get; set; }

        public bool accrual { get; set; }

        public string? payment_action { get; set; }

        public string? container { get; set; }

        public Subscription? subscription { get; set; }

        public bool demo { get; set; }

        public Experience? experience { get; set; }
    }

    /// <summary>
    /// The create reply has exactly the fields of a fetched payment record.
    /// </summary>
    public class Response : mimevel.apiclient.secupay.payment.@get.Response
    {
    }
}
