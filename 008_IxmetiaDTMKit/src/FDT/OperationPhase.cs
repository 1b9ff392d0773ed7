namespace Ixmetia.DTMKit.FDT
{
    /// <summary>
    /// FDT_DTM_Parameter: InterfaceIDE_DTM_Parameter
    /// </summary>
    public enum OperationPhase
    {
        //  0x00
        NotSupported,
        //  0x01
        Engineering,
        //  0x02
        Commissioning,
        //  0x03
        Runtime
    };
}
