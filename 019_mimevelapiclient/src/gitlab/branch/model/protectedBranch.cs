/*
 * Describes a protected branch with its push and merge access-level lists and two boolean rules.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.gitlab.branch.model
{
    public class protectedBranch
    {
        public class PushAccessLevel
        {
            public int id { get; set; }
            public int access_level { get; set; }
            public string access_level_description { get; set; }
            /// <summary>
            /// This is int? so a null value can be held. Only PushAccessLevel has this field.
            /// </summary>
            public int? deploy_key_id { get; set; }
        }

        public class MergeAccessLevel
        {
            public int id { get; set; }
            public int access_level { get; set; }
            public string access_level_description { get; set; }
        }

        public int id { get; set; }
        public string name { get; set; }
        public List<PushAccessLevel> push_access_levels { get; set; }
        public List<MergeAccessLevel> merge_access_levels { get; set; }
        public bool allow_force_push { get; set; }
        public bool code_owner_approval_required { get; set; }
    }
}
