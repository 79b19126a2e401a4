/*
 * Holds the settings for a new project. name and path are plain strings, and every other value is
 * an option. Each value-type option is bool? or int?, so an option left unset stays null and is
 * never mistaken for false or 0. The access-level and strategy options are free strings, and tags
 * and topics are string arrays, so this class checks no value.
 */
namespace mimevel.apiclient.gitlab.project.post
{
    public class Request
    {
        /// <summary>
        /// Neither name nor path is marked required, so nothing here checks that either one is set.
        /// </summary>
        public string name { get; set; }
        public string path { get; set; }

        public bool? allow_merge_on_skipped_pipeline { get; set; }

        public string analytics_access_level { get; set; }

        public int? approvals_before_merge { get; set; }

        public string auto_cancel_pending_pipelines { get; set; }

        public string auto_devops_deploy_strategy { get; set; }

        public bool? auto_devops_enabled { get; set; }

        public bool? autoclose_referenced_issues { get; set; }

        public string build_coverage_regex { get; set; }

        public string build_git_strategy { get; set; }

        public int? build_timeout { get; set; }

        /// <summary>
        /// Each *_access_level property is a free string rather than an enum, so its value is
        /// passed on exactly as set.
        /// </summary>
        public string builds_access_level { get; set; }

        public string ci_config_path { get; set; }

        /// <summary>
        /// container_registry_enabled and container_registry_access_level are separate properties.
        /// Nothing here stops a caller from setting both.
        /// </summary>
        public bool? container_registry_enabled { get; set; }

        public string container_registry_access_level { get; set; }

        public string default_branch { get; set; }
        public string description { get; set; }

        public bool? emails_disabled { get; set; }

        public string external_authorization_classification_label { get; set; }

        public string forking_access_level { get; set; }

        public int? group_with_project_templates_id { get; set; }

        public string import_url { get; set; }

        /// <summary>
        /// initialize_with_readme, import_url and the template fields are independent. This class
        /// does not stop them from being combined.
        /// </summary>
        public bool? initialize_with_readme { get; set; }

        public string issues_access_level { get; set; }

        public bool? lfs_enabled { get; set; }

        public string merge_method { get; set; }

        public bool? merge_pipelines_enabled { get; set; }

        public string merge_requests_access_level { get; set; }

        public bool? merge_requests_enabled { get; set; }

        public bool? merge_trains_enabled { get; set; }

        public bool? mirror_trigger_builds { get; set; }

        public bool? mirror { get; set; }

        public int? namespace_id { get; set; }

        public string operations_access_level { get; set; }

        public bool? only_allow_merge_if_all_discussions_are_resolved { get; set; }

        public bool? only_allow_merge_if_pipeline_succeeds { get; set; }

        public bool? packages_enabled { get; set; }

        public string pages_access_level { get; set; }
        public string requirements_access_level { get; set; }

        public bool? printing_merge_request_link_enabled { get; set; }

        public bool? public_builds { get; set; }
        public bool? remove_source_branch_after_merge { get; set; }

        public string repository_access_level { get; set; }

        public string repository_storage { get; set; }
        public bool? request_access_enabled { get; set; }

        public bool? resolve_outdated_diff_discussions { get; set; }

        public bool? shared_runners_enabled { get; set; }

        public bool? show_default_award_emojis { get; set; }

        public string snippets_access_level { get; set; }

        public bool? snippets_enabled { get; set; }

        public string squash_option { get; set; }
        /// <summary>
        /// tag_list and topics are both string arrays, and either one may be left null.
        /// </summary>
        public string[] tag_list { get; set; }

        public string template_name { get; set; }

        public int? template_project_id { get; set; }

        public string[] topics { get; set; }

        public bool? use_custom_template { get; set; }
        public string visibility { get; set; }

        public string wiki_access_level { get; set; }

        public bool? wiki_enabled { get; set; }


    }
}
