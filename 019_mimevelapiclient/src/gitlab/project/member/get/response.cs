/*
 * A list of model.user entries that adds no members of its own.
 */
using System.Collections.Generic;
using mimevel.apiclient.gitlab.project.member.model;

namespace mimevel.apiclient.gitlab.project.member.get
{
    public class Response : List<model.user>
    {
    }
}
