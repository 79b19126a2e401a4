/*
 * Holds a project's container expiration policy. The four object-typed fields take whatever value
 * deserialization produces. next_run_at is a DateTime.
 */
using System;

namespace mimevel.apiclient.gitlab.project.get
{
    public class ContainerExpirationPolicy
    {
        public string cadence { get; set; }
        public bool enabled { get; set; }
        public object keep_n { get; set; }
        public object older_than { get; set; }
        public object name_regex_delete { get; set; }
        public object name_regex_keep { get; set; }
        public DateTime next_run_at { get; set; }
    }
}
