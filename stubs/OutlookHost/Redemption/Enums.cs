// Stand-in for the Redemption library's enums; the values are those of the library
// (copied from 006_Zenbetra/src/Redemption/RedemptionTypes.cs).
namespace Redemption
{
    public enum rdoAccountCategory
    {
        acStore = 1,
        acMail,
        acAddressBook = 4
    }

    public enum rdoDefaultFolders
    {
        olFolderDeletedItems = 3,
        olFolderOutbox = 4,
        olFolderSentMail = 5,
        olFolderInbox = 6,
        olFolderCalendar = 9,
        olFolderContacts = 10,
        olFolderTasks = 13,
        olFolderDrafts = 16,
        olFolderConflicts = 19,
        olFolderSyncIssues = 20,
        olFolderLocalFailures = 21,
        olFolderServerFailures = 22,
        olFolderJunk = 23,
        olFolderRssSubscriptions = 25
    }

    public enum rdoExchangeConnectionMode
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

    public enum rdoUserPropertyType
    {
        olText = 1,
        olInteger = 20
    }

    public enum PropsRelop
    {
        RELOP_GE = 3,
        RELOP_GT = 2,
        RELOP_LE = 1,
        RELOP_LT = 0,
        RELOP_NE = 5,
        RELOP_EQ = 4
    }

    public enum RestrictionKind
    {
        RES_AND = 0,
        RES_CONTENT = 3,
        RES_EXIST = 8,
        RES_NOT = 2,
        RES_OR = 1,
        RES_PROPERTY = 4
    }

    /// <summary>
    /// Unlike MAPI, which names FL_FULLSTRING as level 0 for an exact match, this stub leaves level
    /// 0 unnamed.
    /// </summary>
    public enum ContentFuzzyLevel
    {
        FL_PREFIX = 2,
        FL_SUBSTRING = 1,
        FL_IGNORECASE = 65536
    }
}
