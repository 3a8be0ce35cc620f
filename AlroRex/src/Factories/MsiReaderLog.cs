using System;

namespace MsiReader
{
    /// <summary>
    /// Log hooks of the MSI reader, set by <see cref="AlroRex.Factories.LoggerFactory"/>. Each hook
    /// is optional; a reader invokes it with ?., so leaving one unset silences that level.
    /// </summary>
    public static class MsiReaderLog
    {
        public static Action<string, Exception> Exception { get; set; }

        public static Action<string> Debug { get; set; }

        public static Action<string> Information { get; set; }

        public static Action<string> Warning { get; set; }

        public static Action<string> Error { get; set; }
    }
}
