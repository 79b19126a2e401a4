namespace mimevel.apiclient.gitlab.user.post;

/// <summary>
/// Creating a user returns the same shape as reading one, so this adds nothing to get.Response. The
/// sample shows the fields the server sends.
/// </summary>
public class Response : get.Response
{
    //{
    //  "id": 39,
    //  "name": "Byron",
    //  "username": "byron",
    //  "state": "active",
    //  "avatar_url": "https://secure.gravatar.com/avatar/904fa156cc89ea12bb028c2a05c9afce?s=80&d=identicon",
    //  "web_url": "http://www.gitlab.example.com/byron",
    //  "created_at": "2021-12-02T11:51:54.874Z",
    //  "bio": "Pragmatic Unix",
    //  "location": "Nottingham",
    //  "public_email": "byron@example.org",
    //  "skype": "skypename",
    //  "linkedin": "",
    //  "twitter": "https://twitter.com/byron",
    //  "website_url": "http://www.google.com",
    //  "organization": "GitLab",
    //  "job_title": "Senior Product Manager",
    //  "\\work_information": null,
    //  "last_sign_in_at": "2022-11-07T14:53:14.915Z",
    //  "confirmed_at": "2021-12-02T11:51:54.710Z",
    //  "theme_id": 1,
    //  "last_activity_on": "2023-11-07",
    //  "color_scheme_id": 5,
    //  "projects_limit": 10,
    //  "current_sign_in_at": "2023-07-01T09:38:44.556Z",
    //  "identities": [
    //    {
    //      "provider": "github",
    //      "extern_uid": "2435223452345"
    //    },
    //    {
    //      "provider": "bitbucket",
    //      "extern_uid": "john.smith"
    //    },
    //    {
    //      "provider": "google_oauth2",
    //      "extern_uid": "8776128412476123468721346"
    //    }
    //  ],
    //  "can_create_group": true,
    //  "can_create_project": true,
    //  "two_factor_enabled": true,
    //  "external": false,
    //  "private_profile": false
    //}

} // Response
