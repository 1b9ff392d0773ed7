/*
 * Two scopes with explicit values: local is 0 and global is 1.
 */
namespace Ixmetia.DTMKit.DeviceDescription
{
    public enum DomainEnum
    {
        local = 0,
        @global = 1
    }
}
