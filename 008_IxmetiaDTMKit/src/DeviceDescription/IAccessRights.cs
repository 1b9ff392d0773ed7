/*
 * Access-rights contract: check against other rights, copy, convert to and from the FDT rights
 * type, and report the access level as the separate remote AccessRights type.
 */
using Ixmetia.DTMKit.FDT;
using Ixmetia.IDTMKitRemote;

namespace Ixmetia.DTMKit.DeviceDescription
{
    public interface IAccessRights
    {
        bool Check(IAccessRights rights);     
        IAccessRights Copy();
        Ixmetia.DTMKit.FDT.AccessRights ToFdtRights();
        void FromFdtRights(Ixmetia.DTMKit.FDT.AccessRights fdtRights);
        Ixmetia.IDTMKitRemote.AccessRights GetAccessLevel();
    }
}
