/*
 * Permissions pairs a ProjectAccess and a GroupAccess. Each holds an integer access level and an
 * integer notification level.
 */
namespace mimevel.apiclient.gitlab.project.get
{
    public class ProjectAccess
    {
        public int access_level { get; set; }
        public int notification_level { get; set; }
    }

    public class GroupAccess
    {
        public int access_level { get; set; }
        public int notification_level { get; set; }
    }
    public class Permissions
    {
        public ProjectAccess project_access { get; set; }
        public GroupAccess group_access { get; set; }
    }
}
