/*
 * Gives access to the current and the root DtmNode of the topology.
 */
namespace Ixmetia.DTMKit.Engine
{
    public interface ITopologyManager
    {
        DtmNode GetCurrentDtmNode();
        DtmNode GetRootDtmNode();
    }
}
