/*
 * Holds the commit data types. Response is a commit record that includes its last pipeline.
 * Request describes a new commit: the target and start branch, author data, flags, and a private
 * list of Actions. Callers fill the list through addAction or by assigning the actions array. Each
 * Action names an operation and a file path, and may carry content with an encoding. The ACTION_
 * and ENCODING_ constants hold the string values for those fields.
 */
using System;
using System.Collections.Generic;
using mimevel.apiclient.gitlab.commit.get;

namespace mimevel.apiclient.gitlab.commit.post
{
    /// <summary>
    /// A commit as the API returns it after a commit and in commit lists.
    /// </summary>
    public class Response
    {
        public string id { get; set; }
        public string short_id { get; set; }
        public string title { get; set; }
        public string message { get; set; }
        public string author_name { get; set; }
        public string author_email { get; set; }
        public DateTime authored_date { get; set; }
        public string committer_name { get; set; }
        public string committer_email { get; set; }
        public DateTime committed_date { get; set; }
        public DateTime created_at { get; set; }
        public string[] parent_ids { get; set; }
        public string web_url { get; set; }
        public string status { get; set; }
        /// <summary>
        /// This stays null when no pipeline data is present.
        /// </summary>
        public PipeLine last_pipeline { get; set; }
    }

    public class Request
    {
        public string branch { get; set; }
        public string commit_message { get; set; }
        public string start_branch { get; set; }
        public string start_sha { get; set; }
        public string start_project { get; set; }

        /// <summary>
        /// This list starts empty, so the getter works even before any action is added.
        /// </summary>
        List<Action> _actions = new List<Action>();

        public Action[] actions 
        {
            // ToArray returns a new array on every read, so editing that array does not change the
            // request. Use addAction or the setter instead.
            get => _actions.ToArray();
            set
            {
                // The setter copies the given items into a new list. Passing null makes the List
                // constructor throw ArgumentNullException.
                _actions = new List<Action>(value);

            }
    }

        /// <summary>
        /// Method to add an action to the request
        /// </summary>
        public void addAction(Action action)
        {
            if (_actions == null) { _actions = new List<Action>(); }
            // Actions are kept in the order they are added, and duplicates are not removed.
            _actions.Add(action);
        }

        public string author_email { get; set; }
        public string author_name { get; set; }
        public bool stats { get; set; }
        public bool force { get; set; }
        public bool allow_empty { get; set; }
    }
    public class Action
    {
        public const string ACTION_CREATE = "create";
        public const string ACTION_DELETE = "delete";
        public const string ACTION_MOVE = "move";
        public const string ACTION_UPDATE = "update";
        public const string ACTION_CHMOD = "chmod";

        /// <summary>
        /// ENCODING_TEST holds "text" and ENCODING_BASE64 holds "base64". Either value goes into
        /// encoding.
        /// </summary>
        public const string ENCODING_TEST = "text";
        public const string ENCODING_BASE64 = "base64";

        /// <summary>
        /// This constructor leaves content and encoding null.
        /// </summary>
        public Action(string action, string file_path)
        {
            this.action = action;
            this.file_path = file_path;
        }

        public Action(string action, string file_path, string content, string encoding)
        {
            this.action = action;
            this.file_path = file_path;
            this.content = content;
            this.encoding = encoding;
        }

        public string action { get; set; }
        public string file_path { get; set; }
        public string previous_path { get; set; }
        public string content { get; set; }
        public string encoding { get; set; }
        public string last_commit_id { get; set; }
        public bool execute_filemode { get; set; }
    }
}
