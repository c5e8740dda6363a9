// Stand-in for the Redemption library's other enums that the add-in names.
namespace Redemption
{
    public enum rdoSaveAsType
    {
        olTXT = 0,
        olRTF = 1,
        olMSG = 3,
        olHTML = 5,
        olMSGUnicode = 9,
        olRFC822_Redemption = 1024
    }

    public enum rdoAttachmentType
    {
        olByValue = 1,
        olByReference = 4,
        olEmbeddedItem = 5,
        olOLE = 6
    }

    public enum redDeleteFlags
    {
        dfSoftDelete = 0,
        dfMoveToDeletedItems = 1,
        dfHardDelete = 2
    }

    public enum rdoItemType
    {
        olMailItem = 0,
        olAppointmentItem = 1
    }
}
