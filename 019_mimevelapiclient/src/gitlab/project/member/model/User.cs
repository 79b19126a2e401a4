/*
 * One project member: string ids, an integer access level, expiry and invite source as strings,
 * and task data.
 */
namespace mimevel.apiclient.gitlab.project.member.model
{
    public class user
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
