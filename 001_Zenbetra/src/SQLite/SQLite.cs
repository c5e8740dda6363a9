#pragma warning disable 1591

#undef USE_CSHARP_SQLITE
#undef USE_SQLITEPCL_RAW
#define USE_NEW_REFLECTION_API
#if USE_SQLITEPCL_RAW && PLATFORM_NET
#define USE_WRITE_AHEAD_LOGGING
#endif

using System;

namespace SQLite
{
    [Flags]
    public enum CreateFlags : int
    {
        None = 0,
        ImplicitPK = 1,
        ImplicitIndex = 2,
        AllImplicit = 3,
        AutoIncPK = 4
    }

    [Flags]
    public enum SQLiteOpenFlags : int
    {
        ReadOnly = 1,
        ReadWrite = 2,
        Create = 4,
        NoMutex = 0x8000,
        FullMutex = 0x10000,
        SharedCache = 0x20000,
        PrivateCache = 0x40000,
        ProtectionComplete = 0x00100000,
        ProtectionCompleteUnlessOpen = 0x00200000,
        ProtectionCompleteUntilFirstUserAuthentication = 0x00300000,
        ProtectionNone = 0x00400000
    }
}
