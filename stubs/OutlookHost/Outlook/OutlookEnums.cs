// Stand-in for the Outlook object model's enums that the add-in names; the values are Outlook's.
namespace Microsoft.Office.Interop.Outlook
{
    public enum OlDefaultFolders
    {
        olFolderDeletedItems = 3,
        olFolderOutbox = 4,
        olFolderInbox = 6,
        olFolderDrafts = 16,
        olFolderJunk = 23
    }

    /// <summary>
    /// Outlook also defines olPromptForSave = 2, which this stub leaves out.
    /// </summary>
    public enum OlInspectorClose
    {
        olSave = 0,
        olDiscard = 1
    }

    /// <summary>
    /// Outlook's olFormatUnspecified = 0 is left out of this stub.
    /// </summary>
    public enum OlBodyFormat
    {
        olFormatPlain = 1,
        olFormatHTML = 2,
        olFormatRichText = 3
    }

    public enum OlAccountType
    {
        olExchange = 0,
        olImap = 1,
        olPop3 = 2,
        olOtherAccount = 5
    }

    public enum OlSaveAsType
    {
        olMSGUnicode = 9
    }

    public enum OlMailRecipientType
    {
        olTo = 1,
        olCC = 2,
        olBCC = 3
    }

    public enum OlUserPropertyType
    {
        olText = 1
    }

    public enum OlExchangeConnectionMode
    {
        olNoExchange = 0,
        olOffline = 100,
        olCachedOffline = 200,
        olDisconnected = 300,
        olCachedDisconnected = 400,
        olCachedConnectedHeaders = 500,
        olCachedConnectedDrizzle = 600,
        olCachedConnectedFull = 700,
        olOnline = 800
    }

    public enum OlDisplayType
    {
        olUser = 0,
        olDistList = 1,
        olForum = 2,
        olAgent = 3,
        olOrganization = 4,
        olPrivateDistList = 5,
        olRemoteUser = 6
    }

    public enum OlAddressEntryUserType
    {
        olExchangeUserAddressEntry = 0,
        olExchangeDistributionListAddressEntry = 1,
        olExchangeRemoteUserAddressEntry = 5,
        olOutlookDistributionListAddressEntry = 11,
        olSmtpAddressEntry = 30
    }
}
