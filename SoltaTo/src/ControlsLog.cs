/*
 * Holds settable logging callbacks as static properties; each stays null until some code assigns
 * it.
 */
using System;

namespace SoltaTo
{
	public static class ControlsLog
	{
		public static Action<string, Exception> Exception { get; set; }
		public static Action<string> Debug { get; set; }
		public static Action<string> Information { get; set; }
		public static Action<string> Warning { get; set; }
		public static Action<string> Error { get; set; }
	}
}
