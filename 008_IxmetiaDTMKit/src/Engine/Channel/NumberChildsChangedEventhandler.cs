/*
 * Standard sender-and-arguments handler signature for NumberOfChildsChangedEventArgs
 * notifications.
 */
namespace Ixmetia.DTMKit.Engine.Channel
{
    public delegate void NumberChildsChangedEventhandler(object sender, NumberOfChildsChangedEventArgs e);
}
