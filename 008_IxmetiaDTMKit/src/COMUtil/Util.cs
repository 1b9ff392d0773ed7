/*
 * Registers a COM class as implementing the given component categories through the system category
 * manager. Any failure is caught and logged to the kit's error logger rather than thrown,
 * including a null catids array, which fails at GetLength.
 */
using System;
using Microsoft.Win32;
using Ixmetia.DTMKit.COMInterfaces;
using Ixmetia.DTMKit.Trace;

namespace Ixmetia.DTMKit.COMUtil
{
    public class Util
    {
        public static void COMRegister(Guid clsidDTM, Guid[] catids)
        {
            try
            {
                StdComponentCategoriesMgr catmgr = new StdComponentCategoriesMgr();
                ICatRegister icatregister = (ICatRegister)catmgr;
                icatregister.RegisterClassImplCategories(ref clsidDTM, catids.GetLength(0), catids);
            }
            catch (Exception exc)
            {
                KitLogger.GetErrorLogger().Error(string.Empty, exc);
            }
        }

        public static void COMUnregister(Guid guid)
        { 
        }
    }
}
