/*
 * The model.user shape, with nothing added.
 */
using mimevel.apiclient.gitlab.project.member.model;

namespace mimevel.apiclient.gitlab.project.member.post
{
    public class Response : model.user
    {
    }
}
