namespace AlroRex.ConfigApi
{
    /// <summary>
    /// Reference context for the active UI session.
    /// </summary>
    public static class UiSessionContext
    {
        /// <summary>
        /// Volatile makes a write from one thread visible to readers on others. It does not make
        /// read-then-write sequences atomic.
        /// </summary>
        private static volatile string _currentSessionId;

        public static string CurrentSessionId
        {
            get { return _currentSessionId; }
            set { _currentSessionId = value; }
        }
    }
}
