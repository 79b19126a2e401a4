using System;
using System.ComponentModel;

namespace garveLin.Net.Controls;

/// <summary>
/// Setting Cancel in a Collapsing or Expanding handler keeps the node as it is.
/// </summary>
public class CollapsingEventArgs : CancelEventArgs
{
}

public class CollapsedEventArgs : EventArgs
{
}

public class ExpandingEventArgs : CancelEventArgs
{
}

public class ExpandedEventArgs : EventArgs
{
}
