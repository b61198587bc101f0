namespace kabucomRecv
{
    /// <summary>
    /// The receiver's log: one line per message on the console, with the time; an exception, when
    /// given, follows its message.
    /// </summary>
    public static class Logger
    {
        private static readonly object _lock = new object();

        public static void Info(string message) => Write("INFO", message, null);

        public static void Error(string message, Exception? exception) => Write("ERROR", message, exception);

        private static void Write(string level, string message, Exception? exception)
        {
            lock (_lock)
            {
                Console.WriteLine($"{DateTime.Now:yyyy/MM/dd HH:mm:ss.fff} [{level}] {message}");
                if (exception != null)
                {
                    Console.WriteLine(exception.ToString());
                }
            }
        }
    }
}
