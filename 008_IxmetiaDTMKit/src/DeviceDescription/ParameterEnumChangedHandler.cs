/*
 * Event handler signature in sender-and-arguments form carrying ParameterEnumChangedEventArgs.
 */
namespace Ixmetia.DTMKit.DeviceDescription
{
    #region ParameterEnumChangedHandler
    public delegate void ParameterEnumChangedHandler(object sender, ParameterEnumChangedEventArgs e);
    #endregion
}
