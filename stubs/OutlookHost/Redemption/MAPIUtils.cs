// Stand-in for Redemption's MAPIUtils and RedemptionLoader (which loads the Redemption DLL and creates its
// objects): here the objects are the in-memory stand-ins and no DLL is loaded.
using OutlookHost;

namespace Redemption
{
    public partial class MAPIUtils
    {
        public object MAPIOBJECT { get; set; }

        /// <summary>A binary value (byte array) as a hex string.</summary>
        public string HrArrayToString(object Value) => PropTags.ToHex((byte[])Value);
    }

    public static partial class RedemptionLoader
    {
        public static string DllLocation64Bit { get; set; }

        public static string DllLocation32Bit { get; set; }

        public static RDOSession new_RDOSession() => new RDOSession();

        public static MAPIUtils new_MAPIUtils() => new MAPIUtils();
    }
}
