/*
 * Shape of a payment record. Both GetPayment overloads return it, CreatePayment's reply inherits
 * it, and the transactions list holds it in data. Value fields such as the ids, amount, accrual
 * and completion_date cannot hold null, so they read 0, false or DateTime.MinValue when never set.
 * Nested objects such as customer, container, mandate and subscription are nullable.
 */
using System;
using mimevel.apiclient.secupay.models;
using mimevel.apiclient.secupay.payment.container.@get;
using P = mimevel.apiclient.secupay.payment;

namespace mimevel.apiclient.secupay.payment.@get
{
    public class Response : ResponseObject
    {
        public int trans_id { get; set; }

        public int product_id { get; set; }

        public string? product { get; set; }

        public string? product_raw { get; set; }

        public int zahlungsmittel_id { get; set; }
        
        public int contract_id { get; set; }

        public string? status { get; set; }

        public string? status_text { get; set; }

        /// <summary>
        /// An int, like the amounts in the create and cancel bodies, so it holds whole numbers
        /// only.
        /// </summary>
        public int amount { get; set; }

        public string? currency { get; set; }

        public DateTime completion_date { get; set; }

        public string? description { get; set; }

        public string? description_raw { get; set; }

        public string? purpose { get; set; }

        public string? order_id { get; set; }

        public string? payment_id { get; set; }

        /// <summary>
        /// An array here, whereas PayInRequest builds its basket as a List.
        /// </summary>
        public Basket[]? basket { get; set; }

        public string? transaction_status { get; set; }

        public bool accrual { get; set; }

        public string? payment_action { get; set; }

        public string? transfer_purpose { get; set; }

        public string? incoming_payment_date { get; set; }

        public BankAccount? transfer_account { get; set; }

        public P.customer.@get.Response? customer { get; set; }

        public UsedPaymentInstrument? used_payment_instrument { get; set; }

        public RedirectUrl? redirect_url { get; set; }

        public Subscription? subscription { get; set; }

        public string? iframe_url { get; set; }

        /// <summary>
        /// Embeds the same container record that GetContainer returns, so a payment reply can carry
        /// customer, contract and bank data two levels deep.
        /// </summary>
        public P.container.@get.Response? container { get; set; }

        public SubTransaction[]? sub_transactions { get; set; }

        public Mandate? mandate { get; set; }

        public PaymentDetails? details { get; set; }

        public string? tid { get; set; }

        public string? payment_data { get; set; }

        public string? invoice_number { get; set; }

        public string? transaction_hash { get; set; }

        public string? reference_id { get; set; }

        public string? account_owner { get; set; }

        public string? incoming_payment_purpose { get; set; }

        public string? incoming_payment_iban { get; set; }

        public string? incoming_payment_bic { get; set; }
    }
}
