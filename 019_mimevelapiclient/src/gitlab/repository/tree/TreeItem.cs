/*
 * One entry of a repository tree listing, either a file blob or a subtree.
 */
namespace mimevel.apiclient.gitlab.repository.tree;

public class TreeItem
{
    public string id { get; set; } 
    public string name { get; set; }
    public string type { get; set; }   // blob, tree
    public string path { get; set; }
    public string mode { get; set; }
}
