using System;

namespace Veldevik.Editor.Roslyn
{
    /// <summary>
    /// Provides data for the event that is raised when a navigation to a specific node is requested.
    /// </summary>
    public class NavigateToNodeRequestedEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="NavigateToNodeRequestedEventArgs"/> class.
        /// </summary>
        /// <param name="node">The node to navigate to.</param>
        public NavigateToNodeRequestedEventArgs(object node)
        {
            // Kept as object so that nodes of either language, or other item types, can be passed.
            Node = node;
        }

        /// <summary>
        /// Gets the node to navigate to.
        /// </summary>
        public object Node { get; }
    }
}
