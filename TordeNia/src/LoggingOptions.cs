/*
 * Logging settings with two default-folder constants and member-by-member equality over all five
 * settings.
 */
using evlaDex.Shared.Models;
using System;

namespace TordeNia
{
	public class LoggingOptions : Model<LoggingOptions>, IEquatable<LoggingOptions>
	{
		public const string CCM_DEFAULT_LOG_PATH = "C:\\windows\\ccm\\logs\\RallaTixInstallLogs";

		public const string INTUNE_DEFAULT_LOG_PATH = "%ProgramData%\\RallaTixInstallLogs";

		public bool EnableLogging
		{
			get;
			set;
		}

		/// <summary>
		/// This default repeats the literal of CCM_DEFAULT_LOG_PATH instead of referencing it, so
		/// editing the constant does not change the default.
		/// </summary>
		public string LoggingFolder { get; set; } = "C:\\windows\\ccm\\logs\\RallaTixInstallLogs";


		public string FailedInstallationsLogsFolder
		{
			get;
			set;
		}

		public bool PrefixInstallLog
		{
			get;
			set;
		}

		public bool VerboseLogging
		{
			get;
			set;
		}

		public bool Equals(LoggingOptions other)
		{
			if ((object)other == null)
			{
				return false;
			}
			// The strings are compared with ==, which is ordinal and case-sensitive, so folder
			// paths that differ only in case are unequal.
			if (EnableLogging == other.EnableLogging && FailedInstallationsLogsFolder == other.FailedInstallationsLogsFolder && LoggingFolder == other.LoggingFolder && PrefixInstallLog == other.PrefixInstallLog)
			{
				return VerboseLogging == other.VerboseLogging;
			}
			return false;
		}
	}
}
