// Stand-in for the Redemption library's other enums that the add-in names.
namespace Redemption
{
    public enum rdoSaveAsType
    {
        olMSGUnicode = 9,
        olRFC822_Redemption = 1024
    }

    public enum rdoAttachmentType
    {
        olByValue = 1,
        olEmbeddedItem = 5
    }

    public enum redDeleteFlags
    {
        dfSoftDelete = 0,
        dfMoveToDeletedItems = 1
    }

    public enum rdoItemType
    {
        olMailItem = 0
    }
}
