/*
 * Declares managed views of system COM interfaces for two jobs: recording which component
 * categories a class implements, and stream persistence. ICatRegister is reached by casting a new
 * StdComponentCategoriesMgr, whose ComImport attribute makes `new` create the COM class named by
 * its Guid. The persistence interfaces redeclare each inherited method in base order, because
 * interop builds a COM vtable only from an interface's own members.
 */
using System;
using System.Runtime.InteropServices;

namespace Ixmetia.DTMKit.COMInterfaces
{
    [ComImport]
    [Guid("0002E012-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface ICatRegister
    {
        void RegisterCategories(int cCategories, IntPtr rgCategoryInfo);
        void UnRegisterCategories(int cCategories, IntPtr rgcatid);
        /// <summary>
        /// cCategories must equal the length of rgcatid, because the array is marshalled as a bare
        /// pointer that carries no length.
        /// </summary>
        void RegisterClassImplCategories([In] ref Guid rclsid, int cCategories, [In, MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatid);
        void UnRegisterClassImplCategories([In] ref Guid rclsid, int cCategories, [In, MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatid);
        void RegisterClassReqCategories([In] ref Guid rclsid, int cCategories, [In, MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatid);
        void UnRegisterClassReqCategories([In] ref Guid rclsid, int cCategories, [In, MarshalAs(UnmanagedType.LPArray)] Guid[] rgcatid);
    }

    /// <summary>The system's component category manager (COM class).</summary>
    [ComImport]
    [Guid("0002E005-0000-0000-C000-000000000046")]
    internal class StdComponentCategoriesMgr
    {
    }

    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("0000010c-0000-0000-C000-000000000046")]
    public interface IPersist
    {
        void GetClassID(out Guid pClassID);
    }

    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("00000109-0000-0000-C000-000000000046")]
    public interface IPersistStream : IPersist
    {
        new void GetClassID(out Guid pClassID);
        /// <summary>
        /// PreserveSig keeps the raw HRESULT, so S_OK for dirty and S_FALSE for clean stay
        /// distinguishable instead of both returning normally.
        /// </summary>
        [PreserveSig]
        int IsDirty();
        void Load([In] UCOMIStream pStm);
        void Save([In] UCOMIStream pStm, [In, MarshalAs(UnmanagedType.Bool)] bool fClearDirty);
        void GetSizeMax(out long pcbSize);
    }

    [ComImport]
    [Guid("7FD52380-4E07-101B-AE2D-08002B2EC713")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IPersistStreamInit : IPersist
    {
        new void GetClassID(out Guid pClassID);
        [PreserveSig]
        int IsDirty();
        void Load([In] UCOMIStream pStm);
        void Save([In] UCOMIStream pStm, [In, MarshalAs(UnmanagedType.Bool)] bool fClearDirty);
        void GetSizeMax(out long pcbSize);
        /// <summary>
        /// A host calls InitNew instead of Load when the object starts with no saved state.
        /// </summary>
        void InitNew();
    }
}
