/*
 * Repeats every field of model.user one for one, as a separate class.
 */
namespace mimevel.apiclient.gitlab.project.member.post
{
    public class Request
    {
        public string id { get; set; }
        public string user_id { get; set; }
        public int access_level { get; set; }
        public string expired_at { get; set; }
        public string invite_source { get; set; }
        public string[] tasks_to_be_done { get; set; }
        public int tasks_project_id { get; set; }
    }



}
