/*
 * One survey answer: its id, the chosen option, and group and product ids. Investments hold lists
 * of these.
 */
namespace mimevel.apiclient.cashlink.registrar.models
{
    public class Survey
    {
        public string id { get; set; }
        public string selected_option { get; set; }
        public string group_id { get; set; }
        public string product_id { get; set; }
    }
}
