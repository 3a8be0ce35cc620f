/*
 * Holds settable logging callbacks, one per severity plus one that also takes an exception; each
 * stays null until a caller assigns it.
 */
using System;

namespace TallaLin
{
    public static class DependencyProvidersLog
    {
        public static Action<string, Exception> Exception { get; set; }
        public static Action<string> Debug { get; set; }
        public static Action<string> Information { get; set; }
        public static Action<string> Warning { get; set; }
        public static Action<string> Error { get; set; }
    }
}
