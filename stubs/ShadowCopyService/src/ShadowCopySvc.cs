// Stands in for the ValraTia shadow-copy (VSS) service: instead of a volume snapshot it copies the
// file into a snapshot folder, reports the copy complete and deletes it on release.
using System;
using System.Collections.Generic;
using System.IO;
using System.ServiceModel;
using ValraTia.ShadowCopySvcLib;
using ValraTia.ShadowCopySvcLib.Contract;

namespace ShadowCopyService
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class ShadowCopySvc : IShadowCopySvc
    {
        private readonly string snapshotFolder;

        private readonly Dictionary<Guid, ShadowResult> results = new Dictionary<Guid, ShadowResult>();

        public ShadowCopySvc(string snapshotFolder)
        {
            this.snapshotFolder = snapshotFolder;
        }

        public void MakeShadowCopy(string pstFilePath, Guid ID)
        {
            ShadowResult result = new ShadowResult();
            try
            {
                string copy = Path.Combine(snapshotFolder, ID.ToString(), Path.GetFileName(pstFilePath));
                Directory.CreateDirectory(Path.GetDirectoryName(copy));
                File.Copy(pstFilePath, copy);
                result.CopiedFilePath = copy;
            }
            catch (Exception e)
            {
                result.Error = e;
            }
            result.IsComplete = true;
            lock (results)
            {
                results[ID] = result;
            }
            Console.WriteLine("{0}: {1} -> {2}", ID, pstFilePath, result.Error == null ? result.CopiedFilePath : result.Error.Message);
        }

        public void ReleaseShadowCopy(Guid ID)
        {
            lock (results)
            {
                results.Remove(ID);
            }
            string folder = Path.Combine(snapshotFolder, ID.ToString());
            if (Directory.Exists(folder))
            {
                Directory.Delete(folder, true);
            }
            Console.WriteLine("{0}: released", ID);
        }

        /// <summary>
        /// An ID not (or no longer) known is reported as not complete.
        /// </summary>
        public ShadowResult GetResult(Guid ID)
        {
            lock (results)
            {
                ShadowResult result;
                return results.TryGetValue(ID, out result) ? result : new ShadowResult();
            }
        }
    }
}
