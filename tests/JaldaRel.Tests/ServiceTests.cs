using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceModel;
using System.Threading;
using System.Windows.Forms;
using JaldaRel.ShadowCopyClient;
using ShadowCopyService;
using ValraTia.ShadowCopySvcLib;
using ValraTia.ShadowCopySvcLib.Contract;
using Xunit;

namespace JaldaRel.Tests
{
    public class ShadowCopyTests
    {
        /// <summary>
        /// The stand-in service in this process, as the channel ShadowClient would have opened.
        /// </summary>
        private class InProcessChannel : IShadowCopySvc, ICommunicationObject
        {
            private readonly ShadowCopySvc service;
            public InProcessChannel(ShadowCopySvc service) { this.service = service; }
            /// <summary>
            /// The channel starts as Opened, and Close or Abort mark it Closed, which the test
            /// reads at the end. The asynchronous Begin methods throw.
            /// </summary>
            public CommunicationState State { get; private set; } = CommunicationState.Opened;
            public void MakeShadowCopy(string pstFilePath, Guid ID) { service.MakeShadowCopy(pstFilePath, ID); }
            public void ReleaseShadowCopy(Guid ID) { service.ReleaseShadowCopy(ID); }
            public ShadowResult GetResult(Guid ID) { return service.GetResult(ID); }
            public void Close() { State = CommunicationState.Closed; }
            public void Abort() { State = CommunicationState.Closed; }
            public void Close(TimeSpan timeout) { Close(); }
            public void Open() { }
            public void Open(TimeSpan timeout) { }
            public IAsyncResult BeginClose(AsyncCallback callback, object state) { throw new NotSupportedException(); }
            public IAsyncResult BeginClose(TimeSpan timeout, AsyncCallback callback, object state) { throw new NotSupportedException(); }
            public IAsyncResult BeginOpen(AsyncCallback callback, object state) { throw new NotSupportedException(); }
            public IAsyncResult BeginOpen(TimeSpan timeout, AsyncCallback callback, object state) { throw new NotSupportedException(); }
            public void EndClose(IAsyncResult result) { }
            public void EndOpen(IAsyncResult result) { }
#pragma warning disable 67
            public event EventHandler Closed, Closing, Faulted, Opened, Opening;
#pragma warning restore 67
        }

        /// <summary>
        /// Mono has no named-pipe client channel, so the client is handed the stand-in service in
        /// process as its open channel; the rest of its flow runs as it is.
        /// </summary>
        [Fact]
        public void ClientCopiesTheSnapshotToTheDestinationAndReleasesIt()
        {
            // Everything goes into one unique folder, which the finally block deletes even when an
            // assertion fails.
            string folder = Path.Combine(Path.GetTempPath(), "ShadowCopyTests", Guid.NewGuid().ToString());
            string source = Path.Combine(folder, "Outlook.pst");
            // The test never creates Backup\ShadowCopy, so the client has to create it for the
            // copy to arrive.
            string destination = Path.Combine(folder, "Backup", "ShadowCopy", "Outlook.pst");
            string snapshots = Path.Combine(folder, "Snapshots");
            Directory.CreateDirectory(folder);
            File.WriteAllText(source, "store contents");
            try
            {
                ShadowClient client = new ShadowClient();
                InProcessChannel channel = new InProcessChannel(new ShadowCopySvc(snapshots));
                // If the field is renamed, GetField returns null and SetValue throws.
                typeof(ShadowClient).GetField("_serviceClient", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(client, channel);

                ShadowResult result = client.MakeShadowCopy(source, destination);

                Assert.True(result.IsComplete);
                Assert.Null(result.Error);
                // The service placed its copy under snapshots/ID before the client copied it on to
                // the destination.
                Assert.StartsWith(snapshots, result.CopiedFilePath);
                Assert.Equal("store contents", File.ReadAllText(destination));
                // The release deleted the snapshot folder, and the copy inside it with it.
                Assert.False(File.Exists(result.CopiedFilePath));
                Assert.Equal(CommunicationState.Closed, channel.State);
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }
    }
}
