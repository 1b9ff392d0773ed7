namespace Ixmetia.DTMKit.FDT
{
    /// <summary>
    /// FDT_DTM_Parameter: InterfaceIDE_DTM_Parameter
    /// </summary>
    public enum DataSourceState
    {
        //  0x00
        DataSet,
        //  0x01
        DataSetLocked,
        //  0x02
        Device,
        //  0x03
        DeviceLocked,
        //  0x04
        DataSetDevice,
        //  0x05
        Default
    };
}
