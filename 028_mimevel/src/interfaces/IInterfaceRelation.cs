using System;

namespace mimevel.interfaces
{
    /// <summary>
    /// Links a record of the host (target) to its counterpart at an interface partner.
    /// </summary>
    public interface IInterfaceRelation
    {
        string targetID { get; set; }
        string targetTable { get; set; }
        string targetOwner { get; set; }
        string Interface { get; set; }
        string InterfacePartner { get; set; }
        string ExtID { get; set; }
        string SubmittedId { get; set; }
        DateTime? submitted { get; set; }
        DateTime? imported { get; set; }
    }
}
