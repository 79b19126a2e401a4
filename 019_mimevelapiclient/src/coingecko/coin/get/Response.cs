/*
 * Data classes filled from a CoinGecko coin reply. Property names mirror the JSON keys exactly, so
 * renaming a property changes which key it reads. Response is the root, with nested Links, Image,
 * MarketData and PublicInterestStats objects, and CoinGeckoClient uses the same root type for the
 * list, detail and history calls. Properties typed object accept whatever JSON shape arrives. Keys
 * missing from a reply leave defaults: null, zero or DateTime.MinValue.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace mimevel.apiclient.coingecko.coin.get
{
    public class Response
    {
        public string id { get; set; }
        public string symbol { get; set; }
        public string name { get; set; }
        /// <summary>
        /// Because it is typed object, a null, a string or a nested value in the reply all fit
        /// without a type error.
        /// </summary>
        public object asset_platform_id { get; set; }
        public Dictionary<string, string> platforms { get; set; }
        /// <summary>
        /// The int and double properties here can't hold null, and a missing key leaves zero, so
        /// zero can't be told apart from absent.
        /// </summary>
        public int block_time_in_minutes { get; set; }
        public string hashing_algorithm { get; set; }
        public string[] categories { get; set; }
        public object public_notice { get; set; }
        public List<object> additional_notices { get; set; }
        /// <summary>
        /// Each key selects one variant of the text; a reply without this key leaves the dictionary
        /// null, not empty.
        /// </summary>
        public Dictionary<string, string> description { get; set; }
        public Links links { get; set; }
        public Image image { get; set; }
        public string country_origin { get; set; }
        public string genesis_date { get; set; }
        public double sentiment_votes_up_percentage { get; set; }
        public double sentiment_votes_down_percentage { get; set; }
        public int market_cap_rank { get; set; }
        public int coingecko_rank { get; set; }
        public double coingecko_score { get; set; }
        public double developer_score { get; set; }
        public double community_score { get; set; }
        public double liquidity_score { get; set; }
        public double public_interest_score { get; set; }
        /// <summary>
        /// This stays null when the reply has no market block, so check it before reading any
        /// price.
        /// </summary>
        public MarketData market_data { get; set; }
        public PublicInterestStats public_interest_stats { get; set; }
        public List<object> status_updates { get; set; }
        /// <summary>
        /// When the key is absent, this stays DateTime.MinValue.
        /// </summary>
        public System.DateTime last_updated { get; set; }
    }

    public class Links
    {
        public string[] homepage { get; set; }
        public string[] blockchain_site { get; set; }
        public string[] official_forum_url { get; set; }
        public string[] chat_url { get; set; }
        public string[] announcement_url { get; set; }
        public string twitter_screen_name { get; set; }
        public string facebook_username { get; set; }
        public object bitcointalk_thread_identifier { get; set; }
        public string telegram_channel_identifier { get; set; }
        public string subreddit_url { get; set; }
        /// <summary>
        /// This is a dictionary of arrays, so first pick the reply key, then index into its list of
        /// strings.
        /// </summary>
        public Dictionary<string, string[]> repos_url { get; set; }
    }

    public class Image
    {
        /// <summary>
        /// Three sizes of the same image, each held as a plain string.
        /// </summary>
        public string thumb { get; set; }
        public string small { get; set; }
        public string large { get; set; }
    }

    public class MarketData
    {
        /// <summary>
        /// The price maps are keyed by the currency string from the reply, for example
        /// current_price["usd"]; the indexer throws KeyNotFoundException for a missing key, and
        /// TryGetValue avoids that.
        /// </summary>
        public Dictionary<string, double> current_price { get; set; }
        public object total_value_locked { get; set; }
        public object mcap_to_tvl_ratio { get; set; }
        public object fdv_to_tvl_ratio { get; set; }
        public object roi { get; set; }
        public Dictionary<string, double> ath { get; set; }
        public Dictionary<string, double> ath_change_percentage { get; set; }
        /// <summary>
        /// Values are nullable, so a single entry can carry a null date without failing the whole
        /// dictionary.
        /// </summary>
        public Dictionary<string, System.DateTime?> ath_date { get; set; }
        public Dictionary<string, double> atl { get; set; }
        public Dictionary<string, double> atl_change_percentage { get; set; }
        public Dictionary<string, System.DateTime?> atl_date { get; set; }
        /// <summary>
        /// market_cap, fully_diluted_valuation and total_volume are long maps, while the sibling
        /// price maps use double.
        /// </summary>
        public Dictionary<string, long> market_cap { get; set; }
        public int market_cap_rank { get; set; }
        public Dictionary<string, long> fully_diluted_valuation { get; set; }
        public Dictionary<string, long> total_volume { get; set; }
        public Dictionary<string, double> high_24h { get; set; }
        public Dictionary<string, double> low_24h { get; set; }
        /// <summary>
        /// These unsuffixed change figures are single numbers; the _in_currency variants below hold
        /// the same kind of figure for each currency key.
        /// </summary>
        public double price_change_24h { get; set; }
        public double price_change_percentage_24h { get; set; }
        public double price_change_percentage_7d { get; set; }
        public double price_change_percentage_14d { get; set; }
        public double price_change_percentage_30d { get; set; }
        public double price_change_percentage_60d { get; set; }
        public double price_change_percentage_200d { get; set; }
        public double price_change_percentage_1y { get; set; }
        public double market_cap_change_24h { get; set; }
        public double market_cap_change_percentage_24h { get; set; }
        public Dictionary<string, double> price_change_24h_in_currency { get; set; }
        public Dictionary<string, double> price_change_percentage_1h_in_currency { get; set; }
        public Dictionary<string, double> price_change_percentage_24h_in_currency { get; set; }
        public Dictionary<string, double> price_change_percentage_7d_in_currency { get; set; }
        public Dictionary<string, double> price_change_percentage_14d_in_currency { get; set; }
        public Dictionary<string, double> price_change_percentage_30d_in_currency { get; set; }
        public Dictionary<string, double> price_change_percentage_60d_in_currency { get; set; }
        public Dictionary<string, double> price_change_percentage_200d_in_currency { get; set; }
        public Dictionary<string, double> price_change_percentage_1y_in_currency { get; set; }
        public Dictionary<string, double> market_cap_change_24h_in_currency { get; set; }
        public Dictionary<string, double> market_cap_change_percentage_24h_in_currency { get; set; }
        /// <summary>
        /// Supply values are doubles, so fractional supply is kept; a missing max_supply reads as
        /// zero.
        /// </summary>
        public double total_supply { get; set; }
        public double max_supply { get; set; }
        public double circulating_supply { get; set; }
        public System.DateTime last_updated { get; set; }
    }

    public class PublicInterestStats
    {
        /// <summary>
        /// This is an int, so an absent rank reads as zero; bing_matches below accepts any JSON
        /// shape.
        /// </summary>
        public int alexa_rank { get; set; }
        public object bing_matches { get; set; }
    }
}
