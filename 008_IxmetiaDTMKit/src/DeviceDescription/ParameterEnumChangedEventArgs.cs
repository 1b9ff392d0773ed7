using System;

namespace Ixmetia.DTMKit.DeviceDescription
{
    /// <summary>
    /// Parameter Enum changed Event Arguments
    /// </summary>
    [Serializable]
    public class ParameterEnumChangedEventArgs
    {
    }
}
