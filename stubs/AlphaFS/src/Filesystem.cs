// Stand-in for the AlphaFS library (Alphaleonis.Win32.Filesystem), which calls the Windows API and does not
// work under Mono. It holds only the members the project calls and does the work through System.IO.
using System;
using System.IO;

namespace Alphaleonis.Win32.Filesystem
{
    public enum CopyOptions
    {
        None = 0
    }

    public enum CopyMoveProgressResult
    {
        Continue = 0,
        Cancel = 1,
        Stop = 2,
        Quiet = 3
    }

    public enum CopyMoveProgressCallbackReason
    {
        ChunkFinished = 0,
        StreamSwitch = 1
    }

    public delegate CopyMoveProgressResult CopyMoveProgressRoutine(long totalFileSize, long totalBytesTransferred,
        long streamSize, long streamBytesTransferred, uint streamNumber, CopyMoveProgressCallbackReason callbackReason,
        object userData);

    public class CopyMoveResult
    {
        public int ErrorCode { get; internal set; }
        public string ErrorMessage { get; internal set; }
    }

    public static class File
    {
        private const int ChunkSize = 1024 * 1024;
        private const int ErrorRequestAborted = 1235;

        public static bool Exists(string path)
        {
            return System.IO.File.Exists(path);
        }

        public static void Delete(string path)
        {
            System.IO.File.Delete(path);
        }

        /// <summary>
        /// Copies the file in chunks, calling the progress routine after each; Cancel or Stop ends the copy,
        /// and a cancelled copy leaves no destination file.
        /// </summary>
        public static CopyMoveResult Copy(string sourcePath, string destinationPath, CopyOptions copyOptions,
            CopyMoveProgressRoutine progressHandler, object userProgressData)
        {
            var result = new CopyMoveResult { ErrorMessage = string.Empty };
            bool cancelled = false;
            using (var source = new FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var destination = new FileStream(destinationPath, FileMode.Create, FileAccess.Write))
            {
                byte[] buffer = new byte[ChunkSize];
                long total = source.Length, done = 0;
                int read;
                while ((read = source.Read(buffer, 0, buffer.Length)) > 0)
                {
                    destination.Write(buffer, 0, read);
                    done += read;
                    if (progressHandler != null)
                    {
                        // The stub ignores copyOptions and reports, after every 1 MB, a single
                        // stream whose size and progress equal the file's, always with
                        // ChunkFinished. Windows, under AlphaFS, honours the options and also
                        // calls with StreamSwitch at each stream's start.
                        CopyMoveProgressResult answer = progressHandler(total, done, total, done, 1,
                            CopyMoveProgressCallbackReason.ChunkFinished, userProgressData);
                        // Quiet is taken here like Continue and callbacks go on, whereas Windows
                        // stops calling the routine after it.
                        if (answer == CopyMoveProgressResult.Cancel || answer == CopyMoveProgressResult.Stop)
                        {
                            cancelled = answer == CopyMoveProgressResult.Cancel;
                            result.ErrorCode = ErrorRequestAborted;
                            result.ErrorMessage = "The request was aborted.";
                            break;
                        }
                    }
                }
            }
            if (cancelled)
            {
                System.IO.File.Delete(destinationPath);
            }
            return result;
        }
    }

    public class FileInfo
    {
        private readonly System.IO.FileInfo info;

        public FileInfo(string fileName)
        {
            info = new System.IO.FileInfo(fileName);
        }

        public long Length
        {
            get { return info.Length; }
        }
    }

    public static class Path
    {
        public static string Combine(params string[] paths)
        {
            return System.IO.Path.Combine(paths);
        }

        public static string GetFileName(string path)
        {
            return System.IO.Path.GetFileName(path);
        }
    }
}
