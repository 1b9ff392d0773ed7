using System;
using Ixmetia.DTMKit.DeviceDescription;

namespace Ixmetia.DTMKit.FDT
{
    /// <summary>
    /// Access rights of an FDT user level: a right is granted when the user's level is at least
    /// the level it asks for.
    /// </summary>
    public class AccessRights : IAccessRights
    {
        public AccessRights() : this(UserLevel.PlanningEngineer)
        {
        }

        public AccessRights(UserLevel level)
        {
            Level = level;
        }

        public UserLevel Level { get; set; }

        public bool Check(IAccessRights rights)
        {
            return rights == null || Level >= rights.ToFdtRights().Level;
        }

        public IAccessRights Copy()
        {
            return new AccessRights(Level);
        }

        public AccessRights ToFdtRights()
        {
            return this;
        }

        public void FromFdtRights(AccessRights fdtRights)
        {
            Level = fdtRights.Level;
        }

        /// <summary>An observer may neither change data nor write the device; an operator may not change data.</summary>
        public Ixmetia.IDTMKitRemote.AccessRights GetAccessLevel()
        {
            switch (Level)
            {
                case UserLevel.Observer:
                    return Ixmetia.IDTMKitRemote.AccessRights.NoDataRW | Ixmetia.IDTMKitRemote.AccessRights.NoDeviceRW;
                case UserLevel.Operator:
                    return Ixmetia.IDTMKitRemote.AccessRights.NoDataRW;
                default:
                    return Ixmetia.IDTMKitRemote.AccessRights.None;
            }
        }
    }

    /// <summary>The FDT user of the frame (from IDtm.Config).</summary>
    public class UserInformation
    {
        public UserInformation(AccessRights rights)
        {
            Rights = rights;
            UserName = "";
        }

        public AccessRights Rights { get; private set; }
        public string UserName { get; set; }
    }

    /// <summary>Name, vendor, version and date of a DTM or device type.</summary>
    public class VersionInformation
    {
        public string name = "";
        public string vendor = "";
        public string version = "";
        public DateTime Date = DateTime.Today;
    }

    /// <summary>A fieldbus protocol a device type supports or requires.</summary>
    public class BusCategory
    {
        public Guid guid;
        public string name = "";
        public bool required;
    }

    /// <summary>The device type a DTM handles, as reported by GetInformation.</summary>
    public class DTMDeviceType
    {
        public string Info = "";
        public VersionInformation VersionInformation = new VersionInformation();
        /// <summary>Windows language ids the DTM supports.</summary>
        public int[] LanguageIDs = new int[] { 1033 };
        public BusCategory[] BusCategories;
        public string DeviceIconPath = "";
    }
}
