// Stand-in for the RDP client add-in: the container in which the program sends an object that is
// not serializable itself (its type name and its values by name) over the virtual channel.
using System;
using System.Collections.Generic;

namespace mimevelRDPClientAddIn
{
    [Serializable]
    public class SerializedObjectContainer
    {
        public string SerializedObjectTypeName;
        public Dictionary<string, object> serializedValues;
    }
}
