// Stand-in for the Redemption (Outlook MAPI) COM library: the enumerations the program names.
namespace Redemption
{
    /// <summary>Default folders of a store, numbered as Outlook numbers them.</summary>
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
        olFolderLocalFailures = 21,
        olFolderJunk = 23,
        olFolderRssFeeds = 25
    }

    /// <summary>Kind of a store. Every store of this stand-in is a Unicode PST.</summary>
    public enum TxStoreKind
    {
        skUnknown = 0,
        skPstAnsi = 1,
        skPstUnicode = 2,
        skPrimaryExchangeMailbox = 3,
        skDelegateExchangeMailbox = 4,
        skPublicFolders = 5
    }

    /// <summary>Property tags; the program only casts integer tags to this type.</summary>
    public enum MAPITags
    {
    }

    /// <summary>Which item count a folder shows.</summary>
    public enum rdoShowItemCount
    {
        olNoItemCount = 0,
        olShowUnreadItemCount = 1,
        olShowTotalItemCount = 2
    }

    /// <summary>Kinds of restriction a table filter is built from.</summary>
    public enum RestrictionKind
    {
        RES_AND = 0,
        RES_OR = 1,
        RES_NOT = 2,
        RES_PROPERTY = 4,
        RES_EXIST = 8
    }

    /// <summary>Relational operators of a property restriction.</summary>
    public enum RestrictionRelOp
    {
        RELOP_LT = 0,
        RELOP_LE = 1,
        RELOP_GT = 2,
        RELOP_GE = 3,
        RELOP_EQ = 4,
        RELOP_NE = 5
    }
}
