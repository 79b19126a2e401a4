/*
 * Declares handler signatures for expand and collapse notifications, each pairing the sender with
 * its own event-args type.
 */
namespace garveLin.Net.Controls;

public delegate void CollapsedEventHandler(object sender, CollapsedEventArgs e);

public delegate void CollapsingEventHandler(object sender, CollapsingEventArgs e);

public delegate void ExpandedEventHandler(object sender, ExpandedEventArgs e);

public delegate void ExpandingEventHandler(object sender, ExpandingEventArgs e);
