/*
 * Holds settable logging callbacks; callers in this code invoke them with ?.Invoke, so a callback
 * left unset just drops the message.
 */
using System;

namespace TordeNia
{
    public static class ModelsLog
    {
        public static Action<string, Exception> Exception { get; set; }
        public static Action<string> Debug { get; set; }
        public static Action<string> Information { get; set; }
        public static Action<string> Warning { get; set; }
        public static Action<string> Error { get; set; }
    }
}
