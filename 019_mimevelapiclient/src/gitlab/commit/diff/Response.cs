namespace mimevel.apiclient.gitlab.commit.diff
{
    /// <summary>
    /// One changed file of a commit; diff holds the unified diff text.
    /// </summary>
    public class Response
    {
        public string old_path { get; set; }
        public string new_path { get; set; }
        public string a_mode { get; set; }
        public string b_mode { get; set; }
        public string diff { get; set; }
        public bool new_file { get; set; }
        public bool renamed_file { get; set; }
        public bool deleted_file { get; set; }
    }
}
