using System;

namespace Ixmetia.DTMKit.DeviceDescription
{
    #region ChangeElement Enum
    /// <summary>
    /// This is not a [Flags] enum. Values run 0 to 8 in declaration order, so members cannot be
    /// combined with bitwise OR.
    /// </summary>
    public enum ChangeElement
    {
        UnitChanged,
        ValueChanged,
        InstanceValueChanged, //This flag is set to true whenever the InstanceValue is modified
        ValidityChanged, //This flag is set to true whenever the validity of the parameter has changed
        UploadValueChanged, //This flag is set to true whenever the uploadvalue is changed
        BrotherValueChanged,
        GlobalSiblingValueChanged,
        ValueOfHintParameterChanged, //This flag is set to true whenever the value of the parameter, that is connected to this parameter thru the hint attribute has changed
        DependentParameterChanged        
        
    }
    #endregion
}
