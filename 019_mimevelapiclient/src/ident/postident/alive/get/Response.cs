namespace mimevel.apiclient.ident.postident.alive.get {
    public class Response {
        public string status { get; set; }  // should be alive
    }
}
