/*
 * Models a distribution-tag set as a plain class with one settable string property, latest.
 */
using System.Xml.Serialization;
using mimevel;
using mimevel.interfaces;

//analysis disable once CheckNamespace
namespace mimevel.apiclient.gitlab.package.model
{
    public class DistTagsSchema
    {
        public string latest { get; set; }
    }
}
