/*
 * Holds one callback target URL each for web, iOS and Android.
 */
namespace mimevel.apiclient.ident.postident.models {
    public class MultiPlatformUrl {
        public string webUrl { get; set; }
        public string iOSUrl { get; set; }
        public string androidUrl { get; set; }
    }
}
