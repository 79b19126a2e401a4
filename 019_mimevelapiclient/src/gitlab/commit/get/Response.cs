/*
 * Reuses the commit post Response shape for reads and adds PipeLine, which holds a pipeline's id,
 * ref, sha and status.
 */
using mimevel.apiclient.gitlab.commit.post;

namespace mimevel.apiclient.gitlab.commit.get;

public class Response : post.Response
{
}

public class PipeLine
{
    public int id { get; set; }
    public string @ref { get; set; }
    public string sha { get; set; }
    public string status { get; set; }
}
