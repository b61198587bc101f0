namespace kabucomRecv
{
    /// <summary>
    /// Tells that the receiver must be started again.
    /// </summary>
    public class ApplicationRestartRequiredException : Exception
    {
        public ApplicationRestartRequiredException(string message) : base(message)
        {
        }
    }
}
