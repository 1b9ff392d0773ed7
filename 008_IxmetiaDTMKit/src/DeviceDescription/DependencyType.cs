/*
 * Comparison kinds for dependencies: equal, less, more, exclusive-or, and their inclusive bounds.
 */
namespace Ixmetia.DTMKit.DeviceDescription
{
    public enum DependencyType
    {
        CE_EQUAL,
        CE_LESS,
        CE_MORE,
        CE_EXCLUSIVE_OR,
        CE_MORE_OR_EQUAL,
        CE_LESS_OR_EQUAL
    }
}
