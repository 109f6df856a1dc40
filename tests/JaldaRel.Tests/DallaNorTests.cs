using System;
using System.IO;
using System.Linq;
using DallaNor;
using Redemption;
using Xunit;

namespace JaldaRel.Tests
{
    public class DallaNorTests
    {
        /// <summary>
        /// This is the MAPI display-name property tag, with Unicode string type 0x1F.
        /// </summary>
        private const int PR_DISPLAY_NAME = 0x3001001F;

        [Fact]
        public void ASessionListsItsStoresAndFoldersInTheOrderOfASortedTable()
        {
            string file = Path.Combine(Path.GetTempPath(), "dallanor-" + Guid.NewGuid(), "mail.pst");
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            RDOFolder top = new RDOSession().LogonPstStore(file, null, "Mail").IPMRootFolder;
            foreach (string name in new[] { "Beta", "Alpha", "Gamma" }) top.Folders.Add(name);
            // The variable is set only after the file exists. Logon then finds the store through
            // it.
            Environment.SetEnvironmentVariable("REDEMPTION_STUB_PSTS", file);

            using (var session = new VELTEVANSession()) {
                session.Logon(null, null, false, true, null, null);
                Assert.True(session.LoggedOn);
                VELTEVANStores stores = session.Stores;
                Assert.Equal(1, stores.Count);
                // The stores collection is indexed from 1.
                VELTEVANStore store = stores[1];
                Assert.Equal("Mail", store.Name);

                var root = new VELTEVANFolder(((RDOStore)store._currentObj).IPMRootFolder);
                VELTEVANFolders folders = root.Folders;
                FTRMAPITable table = folders.MAPITable;
                // Passing true sorts in descending order, so Gamma comes first. "Deleted Items" is
                // a folder the store already holds besides the three that were added.
                table.Sort(PR_DISPLAY_NAME, true);
                table.GoToFirst();
                Assert.Equal(new[] { "Gamma", "Deleted Items", "Beta", "Alpha" }, Enumerable.Range(1, folders.Count).Select(i => folders[i].Name));
                // Folder 4 is Alpha, the last one after the descending sort.
                Assert.Equal(0, folders[4].DefaultItemType);
                root.Dispose();
            }
        }
    }
}
