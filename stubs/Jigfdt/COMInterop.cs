// Stands in for the persistence interfaces of the FDT COM interop assembly (namespace Jigfdt.COMInterop)
// that 008_IxmetiaDTMKit implements.
using System;
using System.Runtime.InteropServices;

namespace Jigfdt.COMInterop
{
#pragma warning disable 618
    public interface UCOMIPersist
    {
        void GetClassID(out Guid guid);
    }

    public interface UCOMIPersistStreamInit
    {
        void GetClassID(out Guid guid);
        int IsDirty();
        void Load(UCOMIStream stream);
        void Save(UCOMIStream stream, bool clearDirty);
        void GetSizeMax(out long size);
        void InitNew();
    }
#pragma warning restore 618
}
