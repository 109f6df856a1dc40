/*
 * Copies a file to a destination by way of a shadow copy made by a local service reached over a
 * named pipe. MakeShadowCopy checks the paths and opens a channel through Connect. It then starts
 * the copy under a new Guid, polls GetResult until the service reports completion, and copies the
 * snapshot file with backup and restore privileges enabled. Finally it releases the snapshot and
 * closes the channel. The one channel field is shared by these steps, and because each call closes
 * it, the next call builds a fresh one.
 */
using System;
using System.IO;
using System.ServiceModel;
using System.Threading;
using ValraTia.ShadowCopySvcLib.Contract;
using ValraTia.ShadowCopySvcLib;
using System.Xml;
using System.Net.Security;
using JaldaRel.Log;
using Alphaleonis.Win32.Security;
using Alphaleonis.Win32.Filesystem;

namespace JaldaRel.ShadowCopyClient
{
    public class ShadowClient
    {
        /// <summary>
        /// Channel proxy to the service, null until Connect runs; it is cast to
        /// ICommunicationObject to read its state and to close it.
        /// </summary>
        private IShadowCopySvc _serviceClient;

        public ShadowResult MakeShadowCopy(string sourceFile, string destinationFile)
        {
            if (String.IsNullOrEmpty(sourceFile))
            {
                throw new ArgumentException("sourceFile parameter is empty", "sourceFile");
            }
            if (!System.IO.File.Exists(sourceFile))
            {
                throw new Exception("sourceFile does not exist. " + sourceFile);
            }

            // GetDirectoryName returns null for a root path, so both the creation and the check
            // are skipped in that case.
            string destPath = System.IO.Path.GetDirectoryName(destinationFile);
            if (destPath != null && !System.IO.Directory.Exists(destPath))
            {
                System.IO.Directory.CreateDirectory(destPath);
            }
            // Checked again after creation, so the service is only contacted once the destination
            // folder is present.
            if (destPath != null && !System.IO.Directory.Exists(destPath))
            {
                throw new Exception("destination directory does not exist.");
            }

            Connect();
            ShadowResult result = null;
            // This Guid ties the start, poll and release calls to one operation on the service.
            Guid operationID = Guid.NewGuid();

            try
            {
                // The operation is one-way, so this returns without waiting, and failures on the
                // service side only appear through GetResult.
                _serviceClient.MakeShadowCopy(sourceFile, operationID);
            }
            catch(Exception ex)
            {
                throw new Exception("could not invoke shadow copy operation. " + ex);
            }            

            // Polls every three seconds until IsComplete is set; the sleep also follows the
            // completing poll, so each call spends at least three seconds here.
            while (result == null || !result.IsComplete)
            {
                try
                {
                    result = _serviceClient.GetResult(operationID);
                }
                catch (Exception ex)
                {
                    throw new Exception("could not get shadow copy operation result. " + ex);
                }
                Thread.Sleep(3000);
            }
            // A completed result that carries an Error has that exception rethrown as it came from
            // the service.
            if (result == null || result.Error != null)
            {
                throw result.Error;
            }

            if (String.IsNullOrEmpty(result.CopiedFilePath))
            {
                throw new Exception("ShadowResult.CopiedFilePath is empty.");
            }

            try
            {
                // Enables the Backup and Restore privileges only for the duration of the copy;
                // disposing the enabler reverts them.
                using (new PrivilegeEnabler(Alphaleonis.Win32.Security.Privilege.Backup, Alphaleonis.Win32.Security.Privilege.Restore))
                {
                    FTLog.Debug($"Copying file from snapshot to Backup Root directory...");
                    var stopwatch = DateTime.Now;
                    // Copy errors are returned in lres rather than thrown, so a failed copy is
                    // logged and then raised as an exception.
                    var lres = Alphaleonis.Win32.Filesystem.File.Copy(result.CopiedFilePath, destinationFile, CopyOptions.None, null, null);
                    FTLog.Debug("Backup copied in " + (DateTime.Now - stopwatch));

                    if (lres.ErrorCode == 0)
                    {
                        FTLog.Debug($"Backed up successfully!");
                    }
                    else
                    {
                        FTLog.Debug($"Backup copy error {lres.ErrorCode}: {lres.ErrorMessage}");
                        throw new Exception($"could not copy file from snapshot. Error {lres.ErrorCode}: {lres.ErrorMessage}");
                    }
                    
                }
            }
            finally
            {
                // Runs whether the copy succeeded or threw; failures in release or close are
                // swallowed so they do not replace the copy's exception or the returned result.
                try
                {
                    //release shadow copy and disconnect
                    _serviceClient.ReleaseShadowCopy(operationID);
                    // Once the channel is closed, the next MakeShadowCopy call finds IsConnected
                    // false and builds a new channel.
                    CloseChannel((ICommunicationObject) _serviceClient);
                }
                catch (Exception)
                {
                }
            }

            return result;
        }

        /// <summary>
        /// Returns at once if the current channel is open, otherwise builds a new factory and
        /// proxy; CreateChannel leaves the channel unopened, and WCF opens it on the first call.
        /// </summary>
        private void Connect()
        {
            if (IsConnected)
            {
                return;
            }

            try
            {
                // MaxBufferSize and MaxReceivedMessageSize are both 64*1024 = 65536 bytes, as
                // buffered transfer requires them to match; the pool is 16*32*1024 = 524288 bytes.
                NetNamedPipeBinding binding = new NetNamedPipeBinding(NetNamedPipeSecurityMode.None)
                {
                    Name = "NetNamedPipeBinding_IShadowCopyService",
                    CloseTimeout = new TimeSpan(0, 1, 0),
                    OpenTimeout = new TimeSpan(0, 1, 0),
                    ReceiveTimeout = TimeSpan.FromHours(12),
                    SendTimeout = new TimeSpan(0, 1, 0),
                    TransactionFlow = false,
                    TransferMode = TransferMode.Buffered,
                    TransactionProtocol = TransactionProtocol.OleTransactions,
                    HostNameComparisonMode = HostNameComparisonMode.StrongWildcard,
                    MaxBufferPoolSize = 16*32*1024,
                    MaxBufferSize = 64*1024,
                    MaxConnections = 10,
                    MaxReceivedMessageSize = 64*1024
                };

                // Caps the XML of each incoming message, for example strings at 8192 characters
                // and nesting at 32 levels.
                var readerQuotas = new XmlDictionaryReaderQuotas();
                readerQuotas.MaxDepth = 32;
                readerQuotas.MaxStringContentLength = 8192;
                readerQuotas.MaxArrayLength = 16384;
                readerQuotas.MaxBytesPerRead = 4096;
                readerQuotas.MaxNameTableCharCount = 16384;

                binding.ReaderQuotas = readerQuotas;

                binding.Security.Transport.ProtectionLevel = ProtectionLevel.EncryptAndSign;
                EndpointAddress endPoint = new EndpointAddress(new Uri("net.pipe://localhost/shadowcopyservice/pipe"),
                    EndpointIdentity.CreateUpnIdentity("valratiabackup"));
                ChannelFactory<IShadowCopySvc> factory = new ChannelFactory<IShadowCopySvc>(binding, endPoint);
                _serviceClient = factory.CreateChannel();
            }
            catch (Exception ex)
            {
                throw new Exception("could not connect to Shadow Copy service. " + ex);
            }
        }

        /// <summary>
        /// A channel that was just created but never used is still in the Created state, so it
        /// counts as not connected.
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return _serviceClient != null && ((ICommunicationObject)_serviceClient).State == CommunicationState.Opened;
            }
        }

        /// <summary>
        /// Close shuts the channel down gracefully; if it throws, for instance on a faulted
        /// channel, Abort tears it down at once.
        /// </summary>
        private void CloseChannel(ICommunicationObject channel)
        {
            try
            {
                channel.Close();
            }
            catch (Exception)
            {
                channel.Abort();
            }
        }
    }
}
