// Stand-in for Redemption's RDOMeetingItem: a meeting message (IPM.Schedule.Meeting.*) of an in-memory folder.
namespace Redemption
{
    public partial class RDOMeetingItem : RDOMail
    {
        internal RDOMeetingItem(RDOFolder folder) : base(folder)
        {
        }
    }
}
