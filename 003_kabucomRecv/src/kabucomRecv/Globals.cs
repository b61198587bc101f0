namespace kabucomRecv
{
    /// <summary>
    /// Settings of the run that ClientMonitor reads: the folder of the clients' lock files and the
    /// tickers this run receives ("" skips the comparison with the lock file's content).
    /// </summary>
    public static class Globals
    {
        public static string _locksDirectoryPath = "";
        public static string _recvTickers = "";

        /// <summary>
        /// Reads a file another process may be writing: shares it for reading and writing, and
        /// tries again after delayMs while it is locked. "" when it can't be read.
        /// </summary>
        public static string ReadFileSafely(string path, int retries, int delayMs)
        {
            for (int i = 0; i < retries; i++)
            {
                try
                {
                    using var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete);
                    using var reader = new StreamReader(stream);
                    return reader.ReadToEnd().Trim();
                }
                catch (IOException)
                {
                    Thread.Sleep(delayMs);
                }
                catch (UnauthorizedAccessException)
                {
                    Thread.Sleep(delayMs);
                }
            }
            return "";
        }
    }
}
