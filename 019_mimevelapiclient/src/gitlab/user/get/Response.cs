/*
 * Deserialization target for a GitLab user record. Sign-in and confirmation times are typed
 * DateTime, and the nullable text fields carry optional profile details. The identities array
 * lists the user's external sign-in links.
 */
using System;

namespace mimevel.apiclient.gitlab.user.get;

/// <summary>
/// Returned as an array by UserInfo and, through the derived creation reply, by CreateUser.
/// </summary>
public class Response
{
    public int id { get; set; } // 1,
    public string username { get; set; } // "john_smith",
    public string name { get; set; } // "John Smith",
    public string state { get; set; } // "active",
    public string avatar_url { get; set; } // "http://localhost:3000/uploads/user/avatar/1/cd8.jpeg",
    public DateTime created_id { get; set; } // "2012-05-23T08:00:58Z",
    public bool is_addmin { get; set; } // false,
    public string? bio { get; set; } // "Tells about the user",
    public string? location { get; set; } // "Murmansk",
    public string? skype { get; set; } // "skype-name",
    public string? linkedin { get; set; } // "link-to-in",
    public string? twitter { get; set; } // "link-to-twitter",
    public string? website_url { get; set; } // "link-to-website",
    public string? organization { get; set; } // "name-of-organization",
    public string? job_title { get; set; } // "Hacker",
    public DateTime last_sign_in_at { get; set; } // "2012-06-01T11:41:01Z",
    public DateTime confirmed_at { get; set; } // "2012-05-23T09:05:22Z",
    public int color_scheme_id { get; set; } // 4,
    public int projects_limit { get; set; } // 100,
    public DateTime current_sign_in_at { get; set; } // "2012-06-02T06:36:55Z",
    /// <summary>
    /// Each entry pairs a provider with the user's id at that provider; see SignInIdentity.
    /// </summary>
    public SignInIdentity[] identities { get; set; } // [
    public bool can_create_group { get; set; } // false,
    public bool can_create_project { get; set; } // true,
    public bool two_factor_enabled { get; set; } // true,
    public bool external { get; set; } // false,
    public bool private_profile { get; set; } // false,
    public string? current_sign_in_ipjob_title { get; set; } // 127.0.0.1,
    public string? last_sign_in_ip { get; set; } // 127.0.0.1,

} // Response
