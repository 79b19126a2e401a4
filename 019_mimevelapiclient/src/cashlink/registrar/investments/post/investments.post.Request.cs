/*
 * Body for creating an investment. Unlike models.Investment, its counts, dates and flags are
 * nullable, so an unset value stays null instead of becoming zero, false or DateTime.MinValue.
 * Whether nulls are written out depends on the serializer settings. Fields that Investment reports
 * back, such as id, amounts, payment details and status, are absent here.
 */
using System;
using System.Collections.Generic;

using Newtonsoft.Json;

using mimevel.apiclient.cashlink.registrar.models;

namespace mimevel.apiclient.cashlink.registrar.investments.post
{
    public class Request
    {
        public string invitation_id { get; set; }
        public string campaign_id { get; set; }
        public string investor_id { get; set; }
        public int? units { get; set; }
        public Disagio disagio { get; set; }
        public ExemptionOrderAmount exemption_order_amount { get; set; }
        public DateTime? signed_at { get; set; }
        public List<SignedDocument> signed_documents { get; set; }
        public DateTime? accepted_at { get; set; }
        public DateTime? paid_at { get; set; }
        public string wallet { get; set; }
        public bool? self_disclosure_monthly_income { get; set; }
        public bool? self_disclosure_net_worth_100k { get; set; }
        public DateTime? self_disclosure_submitted_at { get; set; }
        public List<Survey> survey { get; set; }
        public string survey_waiver { get; set; }
        public DateTime? survey_submitted_at { get; set; }


    }
}
