/*
 * Whether data is Persistent (0) or Transient (1).
 */
namespace Ixmetia.DTMKit.FDT
{
    public enum StorageState
    {
        Persistent = 0,
        Transient = 1
    }
}
