using System.Collections.Generic;

namespace Mimevel.WinForms.DiagramDesigner
{
    /// <summary>
    /// An element of a process that the designer shows: a state or a connection.
    /// </summary>
    public interface IProcessItem
    {
    }

    /// <summary>
    /// A process as the designer loads it: its states and the connections between them.
    /// DesignerHints keeps the designer's settings, e.g. "v1;zoom=1.0".
    /// </summary>
    public class Process
    {
        public string DesignerHints;
        public List<ProcessState> ProcessStates = new List<ProcessState>();
        public List<Connection> Connections = new List<Connection>();
    }

    /// <summary>
    /// A state of a process. DesignerHints holds its place on the canvas as "v1;x;y".
    /// </summary>
    public class ProcessState : IProcessItem
    {
        public string Key;
        public string Text;
        public bool IsStartNode;
        public string UserName;
        public string SpecialForm;
        public string DesignerHints;
        public object eAgenturObject;
    }
}
