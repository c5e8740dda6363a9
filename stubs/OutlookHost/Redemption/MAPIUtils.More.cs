// Stand-in for Redemption's MAPIUtils.Cleanup: lets go of the MAPI session the utilities object holds.
namespace Redemption
{
    public partial class MAPIUtils
    {
        public void Cleanup()
        {
            MAPIOBJECT = null;
        }
    }
}
