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
        olFolderJournal = 11,
        olFolderNotes = 12,
        olFolderTasks = 13,
        olFolderDrafts = 16,
        olPublicFoldersAllPublicFolders = 18,
        olFolderConflicts = 19,
        olFolderSyncIssues = 20,
        olFolderLocalFailures = 21,
        olFolderServerFailures = 22,
        olFolderJunk = 23,
        olFolderRssSubscriptions = 25,
        olFolderToDo = 28,
        olFolderManagedEmail = 29,
        olPublicFoldersFavorites = 9029,
        olFolderSuggestedContacts = 30,
        olFolderArchive = 9031,
        olFolderAllItemsSearch = 9032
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
        olOutlookInternal = 0,
        olText = 1,
        olNumber = 3,
        olDateTime = 5,
        olYesNo = 6,
        olDuration = 7,
        olKeywords = 11,
        olPercent = 12,
        olCurrency = 14,
        olFormula = 18,
        olCombination = 19,
        olInteger = 20
    }

    public enum PropsRelop
    {
        RELOP_GE = 3,
        RELOP_GT = 2,
        RELOP_LE = 1,
        RELOP_LT = 0,
        RELOP_NE = 5,
        RELOP_RE = 6,
        RELOP_EQ = 4,
        RELOP_MEMBER_OF_DL = 100
    }

    public enum RestrictionKind
    {
        RES_AND = 0,
        RES_BITMASK = 6,
        RES_COMPAREPROPS = 5,
        RES_CONTENT = 3,
        RES_EXIST = 8,
        RES_NOT = 2,
        RES_OR = 1,
        RES_PROPERTY = 4,
        RES_SIZE = 7,
        RES_SUBRESTRICTION = 9,
        RES_COMMENT = 10,
        RES_COUNT = 11
    }

    public enum ContentFuzzyLevel
    {
        FL_FULLSTRING = 0,
        FL_PREFIX = 2,
        FL_SUBSTRING = 1,
        FL_IGNORECASE = 65536,
        FL_IGNORENONSPACE = 131072,
        FL_LOOSE = 262144
    }
}
