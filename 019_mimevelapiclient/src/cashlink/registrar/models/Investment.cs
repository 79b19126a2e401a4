/*
 * Investment record that several registrar responses extend. Its counts, dates and flags are
 * non-nullable, so a field missing from the JSON leaves its default: zero, false or
 * DateTime.MinValue. An unset paid_at therefore looks the same as the minimum date. Amounts come
 * as nested objects that hold a string amount, a decimals count and a currency. Payment details,
 * survey answers and status complete the record.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.cashlink.registrar.models
{
    public class Investment
    {
        public string id { get; set; }
        public string invitation_id { get; set; }
        public string campaign_id { get; set; }
        public string investor_id { get; set; }
        public string start_url { get; set; }
        public int units { get; set; }
        public Disagio disagio { get; set; }
        public AccruedInterest accrued_interest { get; set; }
        public InvestmentAmount investment_amount { get; set; }
        public PaymentTotal payment_total { get; set; }
        public ExemptionOrderAmount exemption_order_amount { get; set; }
        public int remaining_amount { get; set; }
        public DateTime signed_at { get; set; }
        public DateTime accepted_at { get; set; }
        public DateTime paid_at { get; set; }
        public DateTime delivered_at { get; set; }
        public DateTime cancellation_date { get; set; }
        public string cancellation_reason { get; set; }
        public string wallet { get; set; }
        public bool self_disclosure_monthly_income { get; set; }
        public bool self_disclosure_net_worth_100k { get; set; }
        public DateTime self_disclosure_submitted_at { get; set; }
        public List<Survey> survey { get; set; }
        public string survey_waiver { get; set; }
        public DateTime survey_submitted_at { get; set; }
        public PaymentDetails payment_details { get; set; }
        public string issuance_transaction_hash { get; set; }
        public string status { get; set; }
    }
}
