// Stand-in for the Redemption (Outlook MAPI) COM library: the interface names that callers cast to.
using System;
using System.Collections;

namespace Redemption
{
    public interface IRDOSession
    {
        void Logon(object ProfileName, object Password, object ShowDialog, object NewSession, object ParentWindowHandle, object NoMail);
        bool LoggedOn { get; }
        RDOStores Stores { get; }
    }

    public interface iRDOStores
    {
        RDOStore this[object Index] { get; }
        int Count { get; }
        RDOStore UnwrapStore(RDOStore Store);
    }

    public interface IRDOStore
    {
        RDOSession Session { get; }
        string Name { get; set; }
        string EntryID { get; }
    }

    /// <summary>An Exchange store; this stand-in holds PST stores only, so none implements it.</summary>
    public interface IRDOExchangeStore : IRDOStore
    {
        string ServerDN { get; }
    }

    /// <summary>An Exchange mailbox; this stand-in holds PST stores only, so none implements it.</summary>
    public interface IRDOExchangeMailboxStore : IRDOExchangeStore
    {
        string OstPath { get; }
        string ServerName { get; }
        string ServerVersion { get; }
    }

    public interface IRDOFolder
    {
        RDOFolders Folders { get; }
        string EntryID { get; }
        object MAPIOBJECT { get; }
        string Name { get; set; }
        int DefaultItemType { get; }
    }

    public interface IRDOFolder2 : IRDOFolder
    {
        bool CustomViewsOnly { get; set; }
        string FolderPath { get; }
        bool IsInPFFavorites { get; }
        rdoShowItemCount ShowItemCount { get; set; }
        void AddToPFFavorites();
        void EmptyFolder(object DeleteHiddenMessages);
        RDOFolder FindPFFavoritesCopy();
        RDOItems GetActivitiesForTimeRange(DateTime StartTime, DateTime EndTime, bool SortAscending);
        RDOFolders GetAllChildFolders();
        void RemoveFromPFFavorites();
        void SetAsDefaultFolder(int FolderType);
    }

    /// <summary>Every folder of this stand-in is an RDOFolder2.</summary>
    public interface RDOFolder2 : IRDOFolder2
    {
    }

    /// <summary>A search folder; PST folders of this stand-in cannot hold one, so none implements it.</summary>
    public interface IRDOSearchFolder : IRDOFolder
    {
    }

    public interface IRDOFolders
    {
        RDOFolder Add(string Name, object Type);
        RDOFolder GetFirst();
        RDOFolder GetLast();
        RDOFolder GetNext();
        RDOFolder GetPrevious();
        void Remove(int Index);
        IEnumerator GetEnumerator();
        IRDOSearchFolder AddSearchFolder(string Name, object Type);
        int Count { get; }
        object RawTable { get; }
        RDOSession Session { get; }
        RDOFolder this[object Index] { get; }
        MAPITable MAPITable { get; }
    }

    public interface _IMAPITable
    {
        void Sort(object Property, object Descending);
        void GoToFirst();
    }

    public interface IMAPIUtils
    {
        object HrGetOneProp(object MAPIProp, int PropTag);
        void Cleanup();
    }
}
