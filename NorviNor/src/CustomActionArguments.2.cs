/*
 * Holds one package's custom-action settings: the main file and its arguments, install and
 * uninstall pre/post scripts, blocking-process handling, logging options and self-updater actions.
 * It also converts these settings to and from a "/Name=value" command line. An instance is filled
 * from a Package, from an array of single switches, or from a whole command line. For a whole
 * line, GetArgIndices finds every known switch, ParseArguments cuts the text between switches, and
 * SetArgument assigns each piece. GetCommandLine and GetDelimitedCommandLine write the settings
 * back in the same switch syntax, so their output can be parsed again. NeedRevision and
 * NeedImpossibleRevision compare a new instance with the one recorded for an installed package,
 * partly by searching the recorded command-line text and partly by comparing fields, and stop at
 * the first difference they find.
 */
using PelbeFen;
using TorriLor;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace NorviNor
{
	/// <summary>
	/// String properties default to empty rather than null. MainFile and the four pre/post command
	/// properties go through GetUnquotedArgument on every assignment, so a value given in quotes is
	/// stored without them.
	/// </summary>
	public class CustomActionArguments
	{
		//Variables
		#region Private Properties
		private string _mainFile = string.Empty;

		/// <summary>
		/// These backing fields, like _mainFile above, always hold the value after the setter has
		/// trimmed it and removed one pair of enclosing double quotes.
		/// </summary>
		private string _preCommand = string.Empty;

		private string _postCommand = string.Empty;

		private string _preCommandUninstall = string.Empty;

		private string _postCommandUninstall = string.Empty;
		#endregion

		#region Properties
		/// <summary>
		/// GetDelimitedCommandLine uses this character between switches instead of a space.
		/// ReplacesDoubleQuotes substitutes the same character for double quotes. The setter is
		/// private, and nothing in this class reassigns it.
		/// </summary>
		public static char CommandLineSeparator { get; private set; } = 'ÿ';

		public string MainFile
		{
			get { return _mainFile; }
			// The stored value is trimmed and loses one enclosing pair of quotes, so
			// "\"setup.msi\"" is stored as setup.msi. SetLoggingSwitch later reads the extension
			// of this stored value.
			set { _mainFile = GetUnquotedArgument(ref value); }
		}
		public string AdditionalArg { get; set; } = string.Empty;
		public Guid ApplicationID { get; set; } = Guid.Empty;
		public string ApplicationName  { get; set; } = string.Empty;
		public ScriptRunnerEnums.BlockingProcessMgmtPolicy BlockingProcessPolicy { get; set; }
        /// <summary>
        /// The default of 5 applies unless the package's defer policy or a /DeferCount= switch sets
        /// another value; DeferUntil below follows the same rule with /DeferUntil=.
        /// </summary>
        public int DeferCount { get; set; } = 5;
        public int DeferUntil { get; set; } = 5;
        public ScriptRunnerEnums.DeferPolicy DeferPolicy { get; set; }
        public ScriptRunnerEnums.DeferPolicyDefaultAction DeferPolicyDefaultAction { get; set; }
		public ScriptRunnerEnums.FocusAssistPolicy FocusAssistPolicy { get; set; }
        public string MainArg { get; set; } = string.Empty;
        /// <summary>
        /// Zero means unset: GetCommandLine writes /MsiInstallationTimeout= only for a non-zero
        /// value.
        /// </summary>
        public int MsiInstallationTimeout { get; set; }
        public ScriptRunnerEnums.NotificationPolicy NotificationPolicy { get; set; }
        public string OrganizationName { get; set; } = string.Empty;
		public string PreCommand
		{
			get { return _preCommand; }
			set { _preCommand = GetUnquotedArgument(ref value); }
		}
        public string PreCommandArgument { get; set; } = string.Empty;
        public string PostCommandUninstall
		{
			get { return _postCommandUninstall; }
			set { _postCommandUninstall = GetUnquotedArgument(ref value); }
		}
        public string PostCommandArgumentUninstall { get; set; } = string.Empty;
		public string PreCommandUninstall
		{
			get { return _preCommandUninstall; }
			set { _preCommandUninstall = GetUnquotedArgument(ref value); }
		}
        public string PreCommandArgumentUninstall { get; set; } = string.Empty;
        public bool PreventConflictingProcessRestart { get; set; }
        public bool RunBeforeSkipOrKill { get; set; }
        public bool RunBeforeSkipOrKillUninstall { get; set; }
		public bool AbortOnPreScriptFailUninstall { get; set; }
		public bool AbortOnPreScriptFail { get; set; }
		public string PostCommand
		{
			get { return _postCommand; }
			set { _postCommand = GetUnquotedArgument(ref value); }
		}
        public string PostCommandArgument { get; set; } = string.Empty;
        public string RecommendedPostScriptArgument { get; set; } = string.Empty;
        public string RecommendedPostScriptPath { get; set; } = string.Empty;
        public string RecommendedPreScriptArgument { get; set; } = string.Empty;
        public string RecommendedPreScriptPath { get; set; } = string.Empty;
        public bool RecommendedPreScriptAbortOnFail { get; set; }
		public string RequiredPostScriptArgument { get; set; } = string.Empty;
        public string RequiredPostScriptPath { get; set; } = string.Empty;
        public string RequiredPreScriptArgument { get; set; } = string.Empty;
        public string RequiredPreScriptPath { get; set; } = string.Empty;
        public bool RequiredPreScriptAbortOnFail { get; set; }
		public string KillProcessList { get; set; } = string.Empty;
        public bool PrefixInstallLog { get; set; }
        public string SdpTitle { get; set; } = string.Empty;
        public string SkipProcessList { get; set; } = string.Empty;
        public string ShortcutFileName { get; set; } = string.Empty;
        /// <summary>
        /// The setter is private, so this list instance never changes. The Package constructor and
        /// the /Registry=, /Service= and /Task= switches all append to it, so calling
        /// ParseArguments again on the same instance adds further entries.
        /// </summary>
        public List<SelfUpdaterAction> SelfUpdaterActions { get; private set; } = new List<SelfUpdaterAction>();
        public string TransformFile { get; set; } = string.Empty;
        /// <summary>
        /// When true, GetCommandLine writes /TimeoutUseMaxRuntime instead of
        /// /UserNotificationTimeout, and the timeout value (default 300) is then not written at
        /// all.
        /// </summary>
        public bool TimeOutUseMaxRuntime { get; set; } = false;
        public int UserNotificationTimeOut { get; set; } = 300;
        /// <summary>
        /// Guid.Empty means unset; GetCommandLine writes /UpdateID= only for a non-empty id.
        /// </summary>
        public Guid UpdateID { get; set; } = Guid.Empty;
		/// <summary>
		/// SetLoggingSwitch picks one of these templates for .msi and .msp main files. The {path}
		/// placeholder is not replaced in this class and goes into the command line as written.
		/// </summary>
		public const string NonVerboseLoggingSwitch = "/l {path}";
        public const string VerboseLoggingSwitch = "/lv* {path}";
        public string LoggingSwitch { get; set; } = string.Empty;
		public string LoggingPath { get; set; } = string.Empty;
		public string FailedInstallLogFolder { get; set; } = string.Empty;
		/// <summary>
		/// The default of 28 is written by GetCommandLine only when LoggingPath is non-empty.
		/// </summary>
		public int LogRetentionDays { get; set; } = 28;
		#endregion

		#region Constructors
		public CustomActionArguments(string argumentLine)
		{
			// Any setting that does not appear in the parsed text keeps its property default.
			ParseArguments(ref argumentLine);
		}

		/// <summary>
		/// Gets all custom action arguments from an array of string.
		/// </summary>
		public CustomActionArguments(ref string[] argArray)
		{
			// Each element goes to SetArgument as one complete switch and no splitting happens
			// here. So an element must hold exactly one switch, and elements that match no known
			// switch are ignored.
			foreach (string argument in argArray)
			{
				SetArgument(argument);
			}
		}

		/// <summary>
		/// Gets all custom action arguments from a PackageFile.
		/// </summary>
		public CustomActionArguments(ref Package package)
		{
			//Pre-install commands
			PreCommand = (!string.IsNullOrEmpty(package.MatchingSearchPattern.PreCommand) ? new FileInfo(package.MatchingSearchPattern.PreCommand).Name : string.Empty).ToString();
			// PreCommand above keeps only the file-name part of the package path via
			// FileInfo.Name, so a path ending in \tools\pre.cmd is stored as pre.cmd; an empty
			// path leaves it empty. The other three command properties are filled the same way.
			PreCommandArgument = package.MatchingSearchPattern.PreCommandArgument;
			RunBeforeSkipOrKill = package.MatchingSearchPattern.RunPreScriptBeforeSkipOrKill;
			AbortOnPreScriptFail = package.MatchingSearchPattern.AbortOnPreScriptFail;
			//Pre-uninstall commands
			PreCommandUninstall = (!string.IsNullOrEmpty(package.MatchingSearchPattern.PreCommandUninstall) ? new FileInfo(package.MatchingSearchPattern.PreCommandUninstall).Name : string.Empty).ToString();
			PreCommandArgumentUninstall = package.MatchingSearchPattern.PreCommandArgumentUninstall;
			RunBeforeSkipOrKillUninstall = package.MatchingSearchPattern.RunPreScriptBeforeSkipOrKillUninstall;
			AbortOnPreScriptFailUninstall = package.MatchingSearchPattern.AbortOnPreScriptFailUninstall;
			//Recommended pre-scripts
			if (package.MatchingSearchPattern.IsRecommendedPreScriptAccepted && !string.IsNullOrEmpty(package.MatchingSearchPattern.RecommendedPreScriptPath))
			{
				// The recommended pre-script is taken only when it has been accepted and has a
				// path. The path is parsed as a Uri, which needs an absolute URI string, and only
				// the last segment is kept: segments "/", "scripts/", "pre.ps1" give pre.ps1.
				Uri uri = new(package.MatchingSearchPattern.RecommendedPreScriptPath);
				RecommendedPreScriptPath = uri.Segments[uri.Segments.GetUpperBound(0)];
				RecommendedPreScriptArgument = package.MatchingSearchPattern.RecommendedPreScriptArgument;
				// The abort flag is filled from the package's skip-on-bad-exit setting.
				RecommendedPreScriptAbortOnFail = package.MatchingSearchPattern.RecommendedPreScriptSkipOnBadExit;
			}
			//Required pre-scripts
			if (!string.IsNullOrEmpty(package.MatchingSearchPattern.RequiredPreScriptPath))
			{
				// Unlike the recommended script, the required pre-script is copied whenever a path
				// is present, with no acceptance check.
				Uri uri = new(package.MatchingSearchPattern.RequiredPreScriptPath);
				RequiredPreScriptPath = uri.Segments[uri.Segments.GetUpperBound(0)];
				RequiredPreScriptArgument = package.MatchingSearchPattern.RequiredPreScriptArgument;
				RequiredPreScriptAbortOnFail = package.MatchingSearchPattern.RequiredPreScriptSkipOnBadExit;
			}
			//Post-install commands
			PostCommand = (!string.IsNullOrEmpty(package.MatchingSearchPattern.PostCommand) ? new FileInfo(package.MatchingSearchPattern.PostCommand).Name : string.Empty).ToString();
			PostCommandArgument = package.MatchingSearchPattern.PostCommandArgument;
			//Post-uninstall commands
			PostCommandUninstall = (!string.IsNullOrEmpty(package.MatchingSearchPattern.PostCommandUninstall) ? new FileInfo(package.MatchingSearchPattern.PostCommandUninstall).Name : string.Empty).ToString();
			PostCommandArgumentUninstall = package.MatchingSearchPattern.PostCommandArgumentUninstall;
			//Recommended post-scripts
			if (package.MatchingSearchPattern.IsRecommendedPostScriptAccepted && !string.IsNullOrEmpty(package.MatchingSearchPattern.RecommendedPostScriptPath))
			{
				// The last-segment extraction is the same as for the pre-scripts. Post-scripts
				// carry no abort flag, so only the path and the argument are copied.
				Uri uri = new(package.MatchingSearchPattern.RecommendedPostScriptPath);
				RecommendedPostScriptPath = uri.Segments[uri.Segments.GetUpperBound(0)];
				RecommendedPostScriptArgument = package.MatchingSearchPattern.RecommendedPostScriptArgument;
			}
			//Required post-scripts
			if (!String.IsNullOrEmpty(package.MatchingSearchPattern.RequiredPostScriptPath))
			{
				Uri uri = new(package.MatchingSearchPattern.RequiredPostScriptPath);
				RequiredPostScriptPath = uri.Segments[uri.Segments.GetUpperBound(0)];
				RequiredPostScriptArgument = package.MatchingSearchPattern.RequiredPostScriptArgument;
			}
			// The blocking-process fields, including ApplicationID and ApplicationName, are copied
			// only for a policy other than None. Otherwise they keep their defaults, and
			// GetCommandLine writes none of them.
			if (package.MatchingSearchPattern.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
			{
				BlockingProcessPolicy = package.MatchingSearchPattern.BlockingProcessManagementPolicy.Policy;
				PreventConflictingProcessRestart = package.MatchingSearchPattern.BlockingProcessManagementPolicy.PreventConflictingProcessRestart;
				ApplicationID = package.Sdp.PackageId;
				ApplicationName = package.MatchingSearchPattern.Product;

				if (package.MatchingSearchPattern.BlockingProcessManagementPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.KillOrNotification)
				{
					// Under KillOrNotification, either the max-runtime flag is set or the explicit
					// timeout is copied, never both. When the flag is on, UserNotificationTimeOut
					// keeps its default of 300.
					var TimeOutUseMaxRuntimeSetting = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.TimeOutUseMaxRuntime;
					if (TimeOutUseMaxRuntimeSetting)
					{
						TimeOutUseMaxRuntime = TimeOutUseMaxRuntimeSetting;
					}
					else
					{
						UserNotificationTimeOut = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.TimeOut;
					}

					FocusAssistPolicy = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.FocusAssistPolicy;
					PreventConflictingProcessRestart = package.MatchingSearchPattern.BlockingProcessManagementPolicy.PreventConflictingProcessRestart;
					NotificationPolicy = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.Policy;

					// The defer settings are copied only when the notification policy is Defer, so
					// in every other case DeferCount and DeferUntil stay at 5.
					if (package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.Policy == ScriptRunnerEnums.NotificationPolicy.Defer)
					{
						DeferPolicy = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.DeferPolicy.Policy;
						DeferPolicyDefaultAction = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.DeferPolicy.DefaultAction;
						DeferCount = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.DeferPolicy.DeferCount;
						DeferUntil = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.DeferPolicy.Deadline;
					}
				}
			}
			// A non-empty customized kill or skip list replaces the package's standard list; an
			// empty one falls back to the standard list.
			KillProcessList = !string.IsNullOrEmpty(package.MatchingSearchPattern.CustomizedKillProcessList) ? package.MatchingSearchPattern.CustomizedKillProcessList : package.MatchingSearchPattern.KillProcessList;
			SkipProcessList = !string.IsNullOrEmpty(package.MatchingSearchPattern.CustomizedSkipProcessList) ? package.MatchingSearchPattern.CustomizedSkipProcessList : package.MatchingSearchPattern.SkipProcessList;
			ShortcutFileName = package.MatchingSearchPattern.ShortcutFileName;
			// AddRange appends to the list, which is still empty at this point of construction.
			SelfUpdaterActions.AddRange(package.MatchingSearchPattern.SelfUpdaterActions);
			AdditionalArg = package.MatchingSearchPattern.AdditionalArg;
			// MainFile has to be assigned before SetLoggingSwitch runs at the end of the
			// constructor, because that method chooses the logging style from MainFile's
			// extension.
			MainFile = package.Sdp.GetMainFile();
			// A non-empty CommandLineOverride replaces the main argument from Sdp completely; it
			// is not combined with it.
			MainArg = string.IsNullOrEmpty(package.MatchingSearchPattern.CommandLineOverride) ? package.Sdp.GetMainArg(false) : package.MatchingSearchPattern.CommandLineOverride;
			UpdateID = package.Sdp.PackageId;
			SdpTitle = package.Sdp.Title;

			//Transform file
			if (!string.IsNullOrEmpty(package.MatchingSearchPattern.TransformFile))
			{
				// The stored value is what GetSafeMstFilename returns, not the package's transform
				// path as given.
				TransformFile tmpTransformFile = new(package.MatchingSearchPattern.TransformFile, "");
				TransformFile = tmpTransformFile.GetSafeMstFilename();
			}

			// This runs last so that it sees the final MainFile. It may overwrite LoggingSwitch,
			// PrefixInstallLog, LoggingPath and FailedInstallLogFolder.
			SetLoggingSwitch(ref package);
		}
		#endregion

		#region Public Methods
		/// <summary>
		/// Replaces every double quote with the same character that CommandLineSeparator defaults
		/// to; SetBackDoubleQuotes maps it back.
		/// </summary>
		public static string ReplacesDoubleQuotes(string text)
		{
			return text.Replace('\"', 'ÿ');
		}

		/// <summary>
		/// Turns every occurrence of that character back into a double quote, including any
		/// occurrence that was in the text before ReplacesDoubleQuotes ran.
		/// </summary>
		public static string SetBackDoubleQuotes(string text)
		{
			return text.Replace('ÿ', '\"');
		}

		/// <summary>
		/// Parses all the custom action arguments from a command line.
		/// </summary>
		public void ParseArguments(ref string args)
		{
			// The result holds, for each switch found, its start positions, with the groups
			// ordered by first position. Each occurrence is then cut from its start to just before
			// the next start, so the text between two switches, including values with spaces,
			// belongs to the switch before it.
			List<KeyValuePair<string, List<int>>> argIndices = GetArgIndices(args);
			foreach (KeyValuePair<string, List<int>> argumentIndexesPair in argIndices)
			{
				foreach (int argumentStartIndex in argumentIndexesPair.Value)
				{
					int endIndex;
					int curPairPosition = argumentIndexesPair.Value.IndexOf(argumentStartIndex);
					int totalArgCount = argumentIndexesPair.Value.Count;
					// If this name occurs again later, the slice ends before that occurrence;
					// otherwise it ends before the first occurrence of the next group, or at the
					// end of the text for the last group. The end is exclusive and one less than
					// the next start, so the character just before the next switch is left out.
					// Example: in '/MainFile=a.msi /MainArg=/qn', MainFile starts at 0 and MainArg
					// at 16. endIndex is 15, so the slice is '/MainFile=a.msi'.
					if ((totalArgCount > 1) && ((totalArgCount - 1) > curPairPosition))
					{
						endIndex = argumentIndexesPair.Value[argumentIndexesPair.Value.IndexOf(argumentStartIndex) + 1] - 1;
					}
					else
					{
						int currentPairIndex = argIndices.IndexOf(argumentIndexesPair) + 1;
						if (argIndices.Count > currentPairIndex)
						{
							endIndex = argIndices[argIndices.IndexOf(argumentIndexesPair) + 1].Value[0] - 1;
						}
						else
						{
							endIndex = args.Length;
						}
					}
					string extractedArg = args[argumentStartIndex..endIndex];

					// A slice ending in a quote followed by a space loses the space, so the next
					// check can drop the quote. Example: in '"/MainArg=a b" "/MainFile=c"',
					// MainArg starts at 1 and MainFile at 16. The slice '/MainArg=a b" ' becomes
					// '/MainArg=a b"' here, then '/MainArg=a b' below.
					if (extractedArg.Substring(extractedArg.Length - 2, 2) == "\" ")
					{
						extractedArg = extractedArg[0..^1];
					}
					// When a switch follows an opening quote, the matching closing quote is the
					// last character of the slice and is removed. The opening quote lies before
					// argumentStartIndex, so it is never part of the slice.
					if (argumentStartIndex > 0)
					{
						if (args[argumentStartIndex - 1] == '\"')
						{
							extractedArg = extractedArg[0..^1];
						}
					}
					// Blank slices are skipped. Everything else goes to SetArgument, which trims
					// and unquotes it again and ignores text that matches no known switch.
					if (!string.IsNullOrWhiteSpace(extractedArg))
					{
						SetArgument(extractedArg);
					}
				}
			}
		}

		/// <summary>
		/// Every occurrence of each known name is found in a lower-cased copy of the text, so
		/// matching ignores case, while the positions are later used to slice the original text and
		/// the values keep their casing. An occurrence counts even inside another switch's value.
		/// Some flag names are prefixes of longer flags, such as /runbeforeskiporkill of
		/// /runbeforeskiporkilluninstall, so both report the same position; the passes below take
		/// such a position away from the shorter name.
		/// </summary>
		private List<KeyValuePair<string, List<int>>> GetArgIndices(string fullArgs)
		{
			Dictionary<string, List<int>> argIndicesNonFiltered = new();
			Dictionary<int, List<string>> conflictingArgNames = new();

			// A null input gives an empty list, and ParseArguments then assigns nothing.
			if (fullArgs != null)
			{
				// A name ending in '=' takes a value, and a name without it is a flag. The
				// exception is /loggingswitch, whose value SetArgument reads from after a '='
				// following the name.
				List<string> argNames =
				[
					"/mainfile=",
					"/mainarg=",
					"/precommand=",
					"/precommandarg=",
					"/precommanduninstall=",
					"/precommandarguninstall=",
					"/runbeforeskiporkill",
					"/runbeforeskiporkilluninstall",
					"/abortonprescriptfail",
					"/abortonprescriptfailuninstall",
					"/recommendedprescriptpath=",
					"/recommendedprescriptargument=",
					"/recommendedprescriptabortonfail",
					"/requiredprescriptpath=",
					"/requiredprescriptargument=",
					"/requiredprescriptabortonfail",
					"/postcommand=",
					"/postcommandarg=",
					"/postcommanduninstall=",
					"/postcommandarguninstall=",
					"/recommendedpostscriptpath=",
					"/recommendedpostscriptargument=",
					"/requiredpostscriptpath=",
					"/requiredpostscriptargument=",
					"/killprocesslist=",
					"/skipprocesslist=",
					"/shortcutfilename=",
					"/registry=",
					"/service=",
					"/task=",
					"/loggingswitch",
					"/prefixinstalllog",
					"/loggingpath=",
					"/failedinstalllogfolder=",
					"/additionalarg=",
					"/transformfile=",
					"/logretentiondays=",
					"/blockingprocesspolicy=",
					"/usernotificationtimeout=",
					"/timeoutusemaxruntime",
					"/displaycompanylogo",
					"/notificationpolicy=",
					"/deferpolicy=",
					"/deferpolicydefaultaction=",
					"/defercount=",
					"/deferuntil=",
					"/applicationname=",
					"/applicationid=",
					"/organizationname=",
					"/preventconflictingprocessrestart",
					"/focusassistpolicy=",
					"/updateid=",
					"/sdptitle=",
					"/msiinstallationtimeout="
				];

				foreach (string argName in argNames)
				{
					List<int> indexes = GetIndexes(fullArgs.ToLower(CultureInfo.InvariantCulture), argName);
					// Only names that occur at least once get an entry, and later removals never
					// empty a list. So every list here stays non-empty, which the final ordering
					// by Value[0] relies on.
					if (indexes.Any())
					{
						argIndicesNonFiltered.Add(argName, indexes);
					}
				}

				//Finds the indexes that appear for more than 1 custom action argument
				foreach (KeyValuePair<string, List<int>> argumentIndexesPair in argIndicesNonFiltered)
				{
					foreach (int argumentStartIndex in argumentIndexesPair.Value)
					{
						// Looks for a different name that also starts at this position. When there
						// is none, FirstOrDefault returns a default pair with a null key and null
						// list, which the comparison below detects.
						KeyValuePair<string, List<int>> matchOtherIndexes =
								argIndicesNonFiltered.FirstOrDefault(arg =>
								arg.Value.Contains(argumentStartIndex) &&
								(arg.Key ?? "") != (argumentIndexesPair.Key ?? ""));

						if (!matchOtherIndexes.Equals(default(KeyValuePair<string, List<int>>)))
						{
							// For each shared position, the distinct names that start there are
							// collected. Each conflicting pair is met from both sides, and the
							// Contains checks stop a name from being added twice.
							if (conflictingArgNames.ContainsKey(argumentStartIndex))
							{
								if (!conflictingArgNames[argumentStartIndex].Contains(argumentIndexesPair.Key))
								{
									conflictingArgNames[argumentStartIndex].Add(argumentIndexesPair.Key);
								}
								if (!conflictingArgNames[argumentStartIndex].Contains(matchOtherIndexes.Key))
								{
									conflictingArgNames[argumentStartIndex].Add(matchOtherIndexes.Key);
								}
							}
							else
							{
								conflictingArgNames.Add(argumentStartIndex, new List<string> { argumentIndexesPair.Key, matchOtherIndexes.Key });
							}
						}
					}
				}

				//The shortest argument name (a prefix of the longer, more precise one) loses the conflicting index, and is dropped when it has no other index
				foreach (var key_indexes_pair in conflictingArgNames)
				{
					// Sorting by length in descending order and taking Last selects the shortest
					// name at that position. Example: '/RunBeforeSkipOrKillUninstall
					// /MainFile=a.msi' puts both run-before names at 0. The shorter one has only
					// that position, so it is removed, leaving the uninstall flag at 0 and
					// /mainfile= at 30.
					var argName = key_indexes_pair.Value.OrderByDescending(s => s.Length).Last();
					if (argIndicesNonFiltered[argName].Count == 1)
					{
						argIndicesNonFiltered.Remove(argName);
					}
					else
					{
						argIndicesNonFiltered[argName].Remove(key_indexes_pair.Key);
					}
				}
			}

			// Groups are ordered by their first position. ParseArguments relies on this order to
			// find where the last occurrence of each group ends.
			List<KeyValuePair<string, List<int>>> argIndices = argIndicesNonFiltered.OrderBy(tPair => tPair.Value[0]).ToList();
			return argIndices;
		}

		/// <summary>
		/// Positions are returned in ascending order. Each search resumes one character after the
		/// previous hit, so overlapping matches are included, and an empty list means no match.
		/// </summary>
		private List<int> GetIndexes(string searchWithinThis, string searchForThis)
		{
			List<int> allIndexes = new();
			for (int index = searchWithinThis.IndexOf(searchForThis);
					 index != -1;
					 index = searchWithinThis.IndexOf(searchForThis, index + 1))
			{
				allIndexes.Add(index);
			}

			return allIndexes;
		}

		private void SetArgument(string argument)
		{
			// The argument is trimmed and unquoted first and then matched against each prefix in
			// lower case, while the value is sliced from the original argument so its casing is
			// kept. The first matching branch wins and returns; text matching no branch leaves
			// every property unchanged.
			argument = GetUnquotedArgument(ref argument);
			string argLower = argument.ToLower();
			if (argLower.StartsWith("/mainfile="))
			{
				MainFile = argument[("/mainfile=").Length..];
				return;
			}
			if (argLower.StartsWith("/mainarg="))
			{
				MainArg = argument[("/mainarg=").Length..];
				return;
			}
			if (argLower.StartsWith("/precommand="))
			{
				PreCommand = argument[("/precommand=").Length..];
				return;
			}
			if (argLower.StartsWith("/precommandarg="))
			{
				PreCommandArgument = argument[("/precommandarg=").Length..];
				return;
			}
			if (argLower.StartsWith("/precommanduninstall="))
			{
				PreCommandUninstall = argument[("/precommanduninstall=").Length..];
				return;
			}
			if (argLower.StartsWith("/precommandarguninstall="))
			{
				PreCommandArgumentUninstall = argument[("/precommandarguninstall=").Length..];
				return;
			}
			// /runbeforeskiporkill is a prefix of its uninstall form, so the longer form has to be
			// excluded here. The same applies to /abortonprescriptfail below.
			if (argLower.StartsWith("/runbeforeskiporkill") && !argLower.StartsWith("/runbeforeskiporkilluninstall"))
			{
				RunBeforeSkipOrKill = true;
				return;
			}
			if (argLower.StartsWith("/runbeforeskiporkilluninstall"))
			{
				RunBeforeSkipOrKillUninstall = true;
				return;
			}
			if (argLower.StartsWith("/abortonprescriptfail") && !argLower.StartsWith("/abortonprescriptfailuninstall"))
			{
				AbortOnPreScriptFail = true;
				return;
			}
			if (argLower.StartsWith("/abortonprescriptfailuninstall"))
			{
				AbortOnPreScriptFailUninstall = true;
				return;
			}
			if (argLower.StartsWith("/recommendedprescriptpath="))
			{
				RecommendedPreScriptPath = argument[("/recommendedprescriptpath=").Length..];
				return;
			}
			if (argLower.StartsWith("/recommendedprescriptargument="))
			{
				RecommendedPreScriptArgument = argument[("/recommendedprescriptargument=").Length..];
				return;
			}
			// Flags like this one are set by presence alone. Any text after the name is ignored,
			// and no switch sets them back to false.
			if (argLower.StartsWith("/recommendedprescriptabortonfail"))
			{
				RecommendedPreScriptAbortOnFail = true;
				return;
			}
			if (argLower.StartsWith("/requiredprescriptpath="))
			{
				RequiredPreScriptPath = argument[("/requiredprescriptpath=").Length..];
				return;
			}
			if (argLower.StartsWith("/requiredprescriptargument="))
			{
				RequiredPreScriptArgument = argument[("/requiredprescriptargument=").Length..];
				return;
			}
			if (argLower.StartsWith("/requiredprescriptabortonfail"))
			{
				RequiredPreScriptAbortOnFail = true;
				return;
			}
			if (argLower.StartsWith("/postcommand="))
			{
				PostCommand = argument[("/postcommand=").Length..];
				return;
			}
			if (argLower.StartsWith("/postcommandarg="))
			{
				PostCommandArgument = argument[("/postcommandarg=").Length..];
				return;
			}
			if (argLower.StartsWith("/postcommanduninstall="))
			{
				PostCommandUninstall = argument[("/postcommanduninstall=").Length..];
				return;
			}
			if (argLower.StartsWith("/postcommandarguninstall="))
			{
				PostCommandArgumentUninstall = argument[("/postcommandarguninstall=").Length..];
				return;
			}
			if (argLower.StartsWith("/recommendedpostscriptpath="))
			{
				RecommendedPostScriptPath = argument[("/recommendedpostscriptpath=").Length..];
				return;
			}
			if (argLower.StartsWith("/recommendedpostscriptargument="))
			{
				RecommendedPostScriptArgument = argument[("/recommendedpostscriptargument=").Length..];
				return;
			}
			if (argLower.StartsWith("/requiredpostscriptpath="))
			{
				RequiredPostScriptPath = argument[("/requiredpostscriptpath=").Length..];
				return;
			}
			if (argLower.StartsWith("/requiredpostscriptargument="))
			{
				RequiredPostScriptArgument = argument[("/requiredpostscriptargument=").Length..];
				return;
			}
			if (argLower.StartsWith("/killprocesslist="))
			{
				KillProcessList = argument[("/killprocesslist=").Length..];
				return;
			}
			if (argLower.StartsWith("/skipprocesslist="))
			{
				SkipProcessList = argument[("/skipprocesslist=").Length..];
				return;
			}
			if (argLower.StartsWith("/shortcutfilename="))
			{
				ShortcutFileName = argument[("/shortcutfilename=").Length..];
				return;
			}
			if (argLower.StartsWith("/registry="))
			{
				// /Registry=, /Service= and /Task= each append one action built from the text
				// after '=', so a repeated switch adds one action per occurrence.
				SelfUpdaterActions.Add(new RegistryAction(argument[("/registry=").Length..]));
				return;
			}
			if (argLower.StartsWith("/service="))
			{
				SelfUpdaterActions.Add(new ServiceAction(argument[("/service=").Length..]));
				return;
			}
			if (argLower.StartsWith("/task="))
			{
				SelfUpdaterActions.Add(new TaskAction(argument[("/task=").Length..]));
				return;
			}
			if (argLower.StartsWith("/loggingswitch"))
			{
				LoggingSwitch = argument[("/loggingswitch=").Length..];
				return;
			}
			if (argLower.StartsWith("/prefixinstalllog"))
			{
				PrefixInstallLog = true;
				return;
			}
			if (argLower.StartsWith("/loggingpath="))
			{
				LoggingPath = argument[("/loggingpath=").Length..];
				return;
			}
			if (argLower.StartsWith("/failedinstalllogfolder="))
			{
				FailedInstallLogFolder = argument[("/failedinstalllogfolder=").Length..];
				return;
			}
			if (argLower.StartsWith("/additionalarg="))
			{
				AdditionalArg = argument[("/additionalarg=").Length..];
				return;
			}
			if (argLower.StartsWith("/transformfile="))
			{
				TransformFile = argument[("/transformfile=").Length..];
				return;
			}
			if (argLower.StartsWith("/logretentiondays="))
			{
				// int.Parse, Enum.Parse and the Guid parsing in the branches below throw on an
				// invalid value, and the exception leaves SetArgument and the whole parse.
				// Enum.Parse here matches enum names with case sensitivity.
				LogRetentionDays = int.Parse(argument[("/logretentiondays=").Length..]);
				return;
			}
			if (argLower.StartsWith("/blockingprocesspolicy="))
			{
				BlockingProcessPolicy = (ScriptRunnerEnums.BlockingProcessMgmtPolicy)Enum.Parse(typeof(ScriptRunnerEnums.BlockingProcessMgmtPolicy), argument[("/blockingprocesspolicy=").Length..]);
				return;
			}
			if (argLower.StartsWith("/usernotificationtimeout="))
			{
				UserNotificationTimeOut = int.Parse(argument[("/usernotificationtimeout=").Length..]);
				return;
			}
			if (argLower.StartsWith("/timeoutusemaxruntime"))
			{
				TimeOutUseMaxRuntime = true;
				return;
			}
			if (argLower.StartsWith("/displaycompanylogo"))
			{
				PreventConflictingProcessRestart = true;
				return;
			}
			if (argLower.StartsWith("/notificationpolicy="))
			{
				NotificationPolicy = (ScriptRunnerEnums.NotificationPolicy)Enum.Parse(typeof(ScriptRunnerEnums.NotificationPolicy), argument[("/notificationpolicy=").Length..]);
				return;
			}
			if (argLower.StartsWith("/deferpolicy="))
			{
				DeferPolicy = (ScriptRunnerEnums.DeferPolicy)Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicy), argument[("/deferpolicy=").Length..]);
				return;
			}
			if (argLower.StartsWith("/deferpolicydefaultaction="))
			{
				DeferPolicyDefaultAction = (ScriptRunnerEnums.DeferPolicyDefaultAction)Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicyDefaultAction), argument[("/deferpolicydefaultaction=").Length..]);
				return;
			}
			if (argLower.StartsWith("/defercount="))
			{
				DeferCount = int.Parse(argument[("/defercount=").Length..]);
				return;
			}
			if (argLower.StartsWith("/deferuntil="))
			{
				DeferUntil = int.Parse(argument[("/deferuntil=").Length..]);
				return;
			}
			if (argLower.StartsWith("/applicationname="))
			{
				ApplicationName = argument[("/applicationname=").Length..];
				return;
			}
			if (argLower.StartsWith("/applicationid="))
			{
				ApplicationID = new Guid(argument[("/applicationid=").Length..]);
				return;
			}
			if (argLower.StartsWith("/organizationname="))
			{
				OrganizationName = argument[("/organizationname=").Length..];
				return;
			}
			if (argLower.StartsWith("/preventconflictingprocessrestart"))
			{
				PreventConflictingProcessRestart = true;
				return;
			}
			if (argLower.StartsWith("/focusassistpolicy="))
			{
				FocusAssistPolicy = (ScriptRunnerEnums.FocusAssistPolicy)Enum.Parse(typeof(ScriptRunnerEnums.FocusAssistPolicy), argument[("/focusassistpolicy=").Length..]);
				return;
			}
			if (argLower.StartsWith("/updateid="))
			{
				// The slice length comes from "/UpdateID=", which has the same length as the
				// lower-case prefix tested above, so the value starts right after '='. The same
				// holds for the next two branches.
				UpdateID = Guid.Parse(argument[("/UpdateID=").Length..]);
				return;
			}
			if (argLower.StartsWith("/sdptitle="))
			{
				SdpTitle = argument[("/SdpTitle=").Length..];
				return;
			}
			if (argLower.StartsWith("/msiinstallationtimeout="))
			{
				MsiInstallationTimeout = int.Parse(argument[("/MsiInstallationTimeout=").Length..]);
				return;
			}
		}

		/// <summary>
		/// Copies the logging settings from the package only when logging is enabled there, and the
		/// style depends on MainFile's extension, compared ignoring case. For .exe the package's
		/// own switch text is used and must be non-empty; for .msi and .msp one of the two template
		/// constants is chosen. Any other extension, or an empty MainFile, changes nothing.
		/// </summary>
		public void SetLoggingSwitch(ref Package package)
		{
			if (MainFile.ToLower().EndsWith(".exe"))
			{
				if (package.MatchingSearchPattern.EnableLogging && !string.IsNullOrEmpty(package.MatchingSearchPattern.LoggingSwitch))
				{
					LoggingSwitch = package.MatchingSearchPattern.LoggingSwitch;
					PrefixInstallLog = package.MatchingSearchPattern.PrefixInstallLog;
					LoggingPath = package.MatchingSearchPattern.LoggingFolder;
					FailedInstallLogFolder = package.MatchingSearchPattern.FailedInstallLogFolder;
				}
			}
			else if (MainFile.ToLower().EndsWith(".msi") || MainFile.ToLower().EndsWith(".msp"))
			{
				if (package.MatchingSearchPattern.EnableLogging)
				{
					// Example: with VerboseLogging on, LoggingSwitch becomes '/lv* {path}'.
					// GetCommandLine later writes it as ' "/LoggingSwitch=/lv* {path}"', quoted
					// because the value contains a space.
					LoggingSwitch =
					package.MatchingSearchPattern.VerboseLogging ? VerboseLoggingSwitch : NonVerboseLoggingSwitch
					?? string.Empty;
					PrefixInstallLog = package.MatchingSearchPattern.PrefixInstallLog;
					LoggingPath = package.MatchingSearchPattern.LoggingFolder;
					FailedInstallLogFolder = package.MatchingSearchPattern.FailedInstallLogFolder;
				}
			}
		}

		/// <summary>
		/// Trims the value, writing the trimmed text back to the caller's variable through ref, and
		/// removes exactly one pair of enclosing double quotes when both ends have one. The
		/// argument must not be null, since Trim is called on it. Example: '  "a b"  ' leaves '"a
		/// b"' in the caller and returns 'a b'; '"a' only loses surrounding spaces.
		/// </summary>
		public static string GetUnquotedArgument(ref string arg)
		{
			arg = arg.Trim();
			if (!string.IsNullOrWhiteSpace(arg) && arg.StartsWith("\"") && arg.EndsWith("\""))
			{
				return arg.Substring(1, arg.Length - 2);
			}
			return arg;
		}

		/// <summary>
		/// Generates the command line with custom args using space as separator.
		/// </summary>
		public string GetCommandLine(string separator = " ")
		{
			// Switches are written in a fixed order, each preceded by separator. MainFile comes
			// first with no separator, so a blank MainFile makes the result start with a
			// separator. Dependent switches (script arguments, abort and run-before flags,
			// notification and defer settings) are written only inside their parent's block, so
			// they vanish when the parent is empty. The names are mixed-case, which the parsing
			// accepts because it ignores case.
			var commandLine = string.Empty;

			if (!string.IsNullOrWhiteSpace(MainFile))
			{
				// Example: MainFile 'setup.msi' with MainArg '/qn REBOOT=0' begins the result as
				// '/MainFile=setup.msi "/MainArg=/qn REBOOT=0"'.
				commandLine += GetFormattedArgument(MainFile, argName: "MainFile", "");
			}
			if (!string.IsNullOrWhiteSpace(MainArg))
			{
				commandLine += GetFormattedArgument(MainArg, argName: "MainArg", separator);
			}
			if (!string.IsNullOrEmpty(AdditionalArg))
			{
				commandLine += GetFormattedArgument(AdditionalArg, argName: "AdditionalArg", separator);
			}
			if (!string.IsNullOrWhiteSpace(PreCommand))
			{
				commandLine += GetFormattedArgument(PreCommand, argName: "PreCommand", separator);
				if (!string.IsNullOrEmpty(PreCommandArgument))
				{
					commandLine += GetFormattedArgument(PreCommandArgument, argName: "PreCommandArg", separator);
				}
				if (RunBeforeSkipOrKill)
				{
					commandLine += separator + "/RunBeforeSkipOrKill";
				}
				if (AbortOnPreScriptFail)
				{
					commandLine += separator + "/AbortOnPreScriptFail";
				}
			}
			if (!string.IsNullOrWhiteSpace(PreCommandUninstall))
			{
				commandLine += GetFormattedArgument(PreCommandUninstall, argName: "PreCommandUninstall", separator);
				if (!string.IsNullOrEmpty(PreCommandArgumentUninstall))
				{
					commandLine += GetFormattedArgument(PreCommandArgumentUninstall, argName: "PreCommandArgUninstall", separator);
				}
				if (RunBeforeSkipOrKillUninstall)
				{
					commandLine += separator + "/RunBeforeSkipOrKillUninstall";
				}
				if (AbortOnPreScriptFailUninstall)
				{
					commandLine += separator + "/AbortOnPreScriptFailUninstall";
				}
			}
			if (!string.IsNullOrEmpty(RecommendedPreScriptPath))
			{
				commandLine += GetFormattedArgument(RecommendedPreScriptPath, argName: "RecommendedPreScriptPath", separator);
				if (!string.IsNullOrEmpty(RecommendedPreScriptArgument))
				{
					commandLine += GetFormattedArgument(RecommendedPreScriptArgument, argName: "RecommendedPreScriptArgument", separator);
				}
				if (RecommendedPreScriptAbortOnFail)
				{
					commandLine += separator + "/RecommendedPreScriptAbortOnFail";
				}
			}
			if (!string.IsNullOrEmpty(RequiredPreScriptPath))
			{
				commandLine += GetFormattedArgument(RequiredPreScriptPath, argName: "RequiredPreScriptPath", separator);
				if (!string.IsNullOrEmpty(RequiredPreScriptArgument))
				{
					commandLine += GetFormattedArgument(RequiredPreScriptArgument, argName: "RequiredPreScriptArgument", separator);
				}
				if (RequiredPreScriptAbortOnFail)
				{
					commandLine += separator + "/RequiredPreScriptAbortOnFail";
				}
			}
			if (!string.IsNullOrWhiteSpace(PostCommand))
			{
				commandLine += GetFormattedArgument(PostCommand, argName: "PostCommand", separator);
				if (!string.IsNullOrEmpty(PostCommandArgument))
				{
					commandLine += GetFormattedArgument(PostCommandArgument, argName: "PostCommandArg", separator);
				}
			}
			if (!string.IsNullOrWhiteSpace(PostCommandUninstall))
			{
				commandLine += GetFormattedArgument(PostCommandUninstall, argName: "PostCommandUninstall", separator);
				if (!string.IsNullOrEmpty(PostCommandArgumentUninstall))
				{
					commandLine += GetFormattedArgument(PostCommandArgumentUninstall, argName: "PostCommandArgUninstall", separator);
				}
			}
			if (!string.IsNullOrEmpty(RecommendedPostScriptPath))
			{
				commandLine += GetFormattedArgument(RecommendedPostScriptPath, argName: "RecommendedPostScriptPath", separator);
				if (!string.IsNullOrEmpty(RecommendedPostScriptArgument))
				{
					commandLine += GetFormattedArgument(RecommendedPostScriptArgument, argName: "RecommendedPostScriptArgument", separator);
				}
			}
			if (!string.IsNullOrEmpty(RequiredPostScriptPath))
			{
				commandLine += GetFormattedArgument(RequiredPostScriptPath, argName: "RequiredPostScriptPath", separator);
				if (!string.IsNullOrEmpty(RequiredPostScriptArgument))
				{
					commandLine += GetFormattedArgument(RequiredPostScriptArgument, argName: "RequiredPostScriptArgument", separator);
				}
			}

			// Under KillOrNotification the whole notification set is written, and ApplicationName
			// and ApplicationID are included even when empty. Under Kill only the restart flag can
			// be added, and any other non-None policy writes just the policy name.
			if (BlockingProcessPolicy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
			{
				commandLine += GetFormattedArgument(BlockingProcessPolicy.ToString(), argName: "BlockingProcessPolicy", separator);
				if (BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.KillOrNotification)
				{
					if (TimeOutUseMaxRuntime)
					{
						commandLine += separator + "/TimeoutUseMaxRuntime";
					}
					else
					{
						commandLine += GetFormattedArgument(UserNotificationTimeOut.ToString(), argName: "UserNotificationTimeout", separator);
					}
					if (PreventConflictingProcessRestart)
					{
						commandLine += separator + "/PreventConflictingProcessRestart";
					}
					commandLine += GetFormattedArgument(NotificationPolicy.ToString(), argName: "NotificationPolicy", separator);
					commandLine += GetFormattedArgument(FocusAssistPolicy.ToString(), argName: "FocusAssistPolicy", separator);
					if (NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.Defer)
					{
						commandLine += GetFormattedArgument(DeferPolicy.ToString(), argName: "DeferPolicy", separator);
						commandLine += GetFormattedArgument(DeferPolicyDefaultAction.ToString(), argName: "DeferPolicyDefaultAction", separator);
						// Only the defer value that belongs to the chosen DeferPolicy is written,
						// either Count or Until.
						if (DeferPolicy == ScriptRunnerEnums.DeferPolicy.Count)
						{
							commandLine += GetFormattedArgument(DeferCount.ToString(), argName: "DeferCount", separator);
						}
						if (DeferPolicy == ScriptRunnerEnums.DeferPolicy.Until)
						{
							commandLine += GetFormattedArgument(DeferUntil.ToString(), argName: "DeferUntil", separator);
						}
					}
					if (!string.IsNullOrWhiteSpace(OrganizationName))
					{
						commandLine += GetFormattedArgument(OrganizationName, argName: "OrganizationName", separator);
					}

					commandLine += GetFormattedArgument(ApplicationName, argName: "ApplicationName", separator);
					commandLine += GetFormattedArgument(ApplicationID.ToString(), argName: "ApplicationID", separator);
				}
				else if (BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Kill)
				{
					if (PreventConflictingProcessRestart)
					{
						commandLine += separator + "/PreventConflictingProcessRestart";
					}
				}
			}
			if (!string.IsNullOrWhiteSpace(KillProcessList))
			{
				commandLine += GetFormattedArgument(KillProcessList, argName: "KillProcessList", separator);
			}
			if (!string.IsNullOrWhiteSpace(SkipProcessList))
			{
				commandLine += GetFormattedArgument(SkipProcessList, argName: "SkipProcessList", separator);
			}
			if (!string.IsNullOrWhiteSpace(ShortcutFileName))
			{
				commandLine += GetFormattedArgument(ShortcutFileName, argName: "ShortcutFileName", separator);
			}
			// Each action's own formatted text is appended with a separator after it. TrimEnd then
			// removes every trailing occurrence of the separator's first character, which with the
			// default space drops the last one.
			if (SelfUpdaterActions.Count > 0)
			{
				commandLine += separator;
				foreach (var action in SelfUpdaterActions)
				{
					commandLine += action.GetCommandLineFormattedAction() + separator;
				}

				commandLine = commandLine.TrimEnd(separator[0]);
			}
			if (!string.IsNullOrEmpty(LoggingSwitch))
			{
				commandLine += GetFormattedArgument(LoggingSwitch, argName: "LoggingSwitch", separator);
			}
			if (PrefixInstallLog)
			{
				commandLine += separator + "/PrefixInstallLog";
			}
			if (!string.IsNullOrEmpty(LoggingPath))
			{
				commandLine += GetFormattedArgument(LoggingPath, argName: "LoggingPath", separator);
			}
			if (!string.IsNullOrEmpty(FailedInstallLogFolder))
			{
				commandLine += GetFormattedArgument(FailedInstallLogFolder, argName: "FailedInstallLogFolder", separator);
			}
			if (!string.IsNullOrEmpty(TransformFile))
			{
				commandLine += GetFormattedArgument(TransformFile, argName: "TransformFile", separator);
			}
			// The retention value is written only when LoggingPath is set, so with no logging path
			// even the default 28 is left out.
			if (!string.IsNullOrEmpty(LogRetentionDays.ToString()))
			{
				if (!string.IsNullOrEmpty(LoggingPath))
				{
					commandLine += GetFormattedArgument(LogRetentionDays.ToString(), argName: "LogRetentionDays", separator);
				}
			}
			if (!string.IsNullOrEmpty(SdpTitle))
			{
				commandLine += GetFormattedArgument(SdpTitle, argName: "SdpTitle", separator);
			}
			if (UpdateID != Guid.Empty)
			{
				commandLine += GetFormattedArgument(UpdateID.ToString(), argName: "UpdateID", separator);
			}
			if (MsiInstallationTimeout != 0)
			{
				commandLine += GetFormattedArgument(MsiInstallationTimeout.ToString(), argName: "MsiInstallationTimeout", separator);
			}

			return commandLine;
		}

		/// <summary>
		/// Produces separator + '/Name=value' and wraps the whole switch, name included, in double
		/// quotes when the value contains a space; ParseArguments removes these quotes again.
		/// Example: ('/qn REBOOT=0', 'MainArg', ' ') gives ' "/MainArg=/qn REBOOT=0"', while '/qn'
		/// gives ' /MainArg=/qn'. Only a space triggers quoting, and quotes already in the value
		/// are written as they are.
		/// </summary>
		public static string GetFormattedArgument(string arg, string argName, string separator)
		{
			if (!arg.Contains(' '))
			{
				return separator + '/' + argName + '=' + arg;
			}
			else
			{
				return separator + '\"' + '/' + argName + '=' + arg + '\"';
			}
		}

		public string GetDelimitedCommandLine()
		{
			// Same output as GetCommandLine but with the CommandLineSeparator character between
			// switches. Values with spaces are still quoted, because quoting depends only on the
			// value.
			return GetCommandLine(CommandLineSeparator.ToString());
		}

		public string GetScriptName(Enums.PrePostScriptType position)
		{
			// Maps a script slot to its stored file name; any value not covered by the switch
			// returns an empty string.
			switch (position)
			{
				case Enums.PrePostScriptType.PreScriptInstall:
					return PreCommand;
				case Enums.PrePostScriptType.PostScriptInstall:
					return PostCommand;
				case Enums.PrePostScriptType.PreScriptUninstall:
					return PreCommandUninstall;
				case Enums.PrePostScriptType.PostScriptUninstall:
					return PostCommandUninstall;
				case Enums.PrePostScriptType.RecommendedPreScript:
					return RecommendedPreScriptPath;
				case Enums.PrePostScriptType.RecommendedPostScript:
					return RecommendedPostScriptPath;
				case Enums.PrePostScriptType.RequiredPreScript:
					return RequiredPreScriptPath;
				case Enums.PrePostScriptType.RequiredPostScript:
					return RequiredPostScriptPath;
			}
			return string.Empty;
		}

		/// <summary>
		/// Checks if the command line arguments have changed in a way that we must do a revision on the package already installed.
		/// </summary>
		/// <param name="newCommandLine">The new command line arguments</param>
		/// <param name="actualCommandLine">The actual command line arguments</param>
		/// <param name="actualStringCommandLine">The actualCommandLine as a string</param>
		/// <param name="productType">The type of the product.</param>
		public static bool NeedRevision(ref CustomActionArguments newCommandLine,
		ref CustomActionArguments actualCommandLine,
		ref string actualStringCommandLine,
		Enums.ProductType productType = Enums.ProductType.None,
		VelverenLogger? logger = null)
		{
			// The string arguments are compared as text: each new value, formatted as '
			// /Name=value', must appear in actualStringCommandLine, and an empty new value counts
			// as changed when '/Name=' is still there. The || chain stops at the first change.
			// Each getter/setter pair lets the value pass through IsArgumentChanged by ref, since
			// a property cannot be passed by ref.
			if (IsPropertyArgumentChanged(newCommandLine, arguments => arguments.MainArg, (arguments, value) => arguments.MainArg = value, "MainArg", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.AdditionalArg, (arguments, value) => arguments.AdditionalArg = value, "AdditionalArg", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.PreCommandArgument, (arguments, value) => arguments.PreCommandArgument = value, "PreCommandArg", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.PreCommandArgumentUninstall, (arguments, value) => arguments.PreCommandArgumentUninstall = value, "PreCommandArgUninstall", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.PostCommandArgument, (arguments, value) => arguments.PostCommandArgument = value, "PostCommandArg", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.PostCommandArgumentUninstall, (arguments, value) => arguments.PostCommandArgumentUninstall = value, "PostCommandArgUninstall", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.RecommendedPreScriptArgument, (arguments, value) => arguments.RecommendedPreScriptArgument = value, "RecommendedPreScriptArgument", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.RequiredPreScriptArgument, (arguments, value) => arguments.RequiredPreScriptArgument = value, "RequiredPreScriptArgument", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.RecommendedPostScriptArgument, (arguments, value) => arguments.RecommendedPostScriptArgument = value, "RecommendedPostScriptArgument", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.RequiredPostScriptArgument, (arguments, value) => arguments.RequiredPostScriptArgument = value, "RequiredPostScriptArgument", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.ShortcutFileName, (arguments, value) => arguments.ShortcutFileName = value, "ShortcutFileName", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.LoggingSwitch, (arguments, value) => arguments.LoggingSwitch = value, "LoggingSwitch", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.LoggingPath, (arguments, value) => arguments.LoggingPath = value, "LoggingPath", ref actualStringCommandLine, logger) ||
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.FailedInstallLogFolder, (arguments, value) => arguments.FailedInstallLogFolder = value, "FailedInstallLogFolder", ref actualStringCommandLine, logger))
			{
				return true;
			}
			// For ProductCatalog products, an added or renamed script or transform file also
			// forces a revision, ahead of the policy and flag checks. For every product type, only
			// removal of such a file is checked further down.
			if (productType == Enums.ProductType.ProductCatalog)
			{
				// ApplicationID is compared only when the new id is set and the installed command
				// line uses KillOrNotification, the only policy under which GetCommandLine writes
				// it. No setter is passed because the value compared is a computed string.
				if (Guid.Empty.ToString() != newCommandLine.ApplicationID.ToString() &&
				actualCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.KillOrNotification &&
				IsPropertyArgumentChanged(newCommandLine, arguments => arguments.ApplicationID.ToString(), null, "ApplicationID", ref actualStringCommandLine, logger))
				{
					return true;
				}
				if (IsPropertyFilenameChanged(IsFilenameAddedOrChanged, newCommandLine, actualCommandLine, arguments => arguments.PreCommand, (arguments, value) => arguments.PreCommand = value, logger) ||
					IsPropertyFilenameChanged(IsFilenameAddedOrChanged, newCommandLine, actualCommandLine, arguments => arguments.PreCommandUninstall, (arguments, value) => arguments.PreCommandUninstall = value, logger) ||
					IsPropertyFilenameChanged(IsFilenameAddedOrChanged, newCommandLine, actualCommandLine, arguments => arguments.PostCommand, (arguments, value) => arguments.PostCommand = value, logger) ||
					IsPropertyFilenameChanged(IsFilenameAddedOrChanged, newCommandLine, actualCommandLine, arguments => arguments.PostCommandUninstall, (arguments, value) => arguments.PostCommandUninstall = value, logger) ||
					IsPropertyFilenameChanged(IsFilenameAddedOrChanged, newCommandLine, actualCommandLine, arguments => arguments.RecommendedPreScriptPath, (arguments, value) => arguments.RecommendedPreScriptPath = value, logger) ||
					IsPropertyFilenameChanged(IsFilenameAddedOrChanged, newCommandLine, actualCommandLine, arguments => arguments.RecommendedPostScriptPath, (arguments, value) => arguments.RecommendedPostScriptPath = value, logger) ||
					IsPropertyFilenameChanged(IsFilenameAddedOrChanged, newCommandLine, actualCommandLine, arguments => arguments.RequiredPreScriptPath, (arguments, value) => arguments.RequiredPreScriptPath = value, logger) ||
					IsPropertyFilenameChanged(IsFilenameAddedOrChanged, newCommandLine, actualCommandLine, arguments => arguments.RequiredPostScriptPath, (arguments, value) => arguments.RequiredPostScriptPath = value, logger) ||
					IsPropertyFilenameChanged(IsFilenameAddedOrChanged, newCommandLine, actualCommandLine, arguments => arguments.TransformFile, (arguments, value) => arguments.TransformFile = value, logger))
				{
					return true;
				}
			}

			// These two checks compare fields of the two instances directly rather than searching
			// the recorded string.
			if (IsBlockingProcessPolicyChanged(ref newCommandLine, ref actualCommandLine, logger) ||
				AreBooleanArgumentsChanged(ref newCommandLine, ref actualCommandLine, logger))
			{
				return true;
			}

			// Removal counts for every product type: it means the actual instance had a file name
			// and the new one has none.
			if (IsPropertyFilenameChanged(IsFilenameRemoved, newCommandLine, actualCommandLine, arguments => arguments.PreCommand, (arguments, value) => arguments.PreCommand = value, logger) ||
				IsPropertyFilenameChanged(IsFilenameRemoved, newCommandLine, actualCommandLine, arguments => arguments.PreCommandUninstall, (arguments, value) => arguments.PreCommandUninstall = value, logger) ||
				IsPropertyFilenameChanged(IsFilenameRemoved, newCommandLine, actualCommandLine, arguments => arguments.PostCommand, (arguments, value) => arguments.PostCommand = value, logger) ||
				IsPropertyFilenameChanged(IsFilenameRemoved, newCommandLine, actualCommandLine, arguments => arguments.PostCommandUninstall, (arguments, value) => arguments.PostCommandUninstall = value, logger) ||
				IsPropertyFilenameChanged(IsFilenameRemoved, newCommandLine, actualCommandLine, arguments => arguments.RecommendedPreScriptPath, (arguments, value) => arguments.RecommendedPreScriptPath = value, logger) ||
				IsPropertyFilenameChanged(IsFilenameRemoved, newCommandLine, actualCommandLine, arguments => arguments.RecommendedPostScriptPath, (arguments, value) => arguments.RecommendedPostScriptPath = value, logger) ||
				IsPropertyFilenameChanged(IsFilenameRemoved, newCommandLine, actualCommandLine, arguments => arguments.RequiredPreScriptPath, (arguments, value) => arguments.RequiredPreScriptPath = value, logger) ||
				IsPropertyFilenameChanged(IsFilenameRemoved, newCommandLine, actualCommandLine, arguments => arguments.RequiredPostScriptPath, (arguments, value) => arguments.RequiredPostScriptPath = value, logger) ||
				IsPropertyFilenameChanged(IsFilenameRemoved, newCommandLine, actualCommandLine, arguments => arguments.TransformFile, (arguments, value) => arguments.TransformFile = value, logger))
			{
				return true;
			}

			// Check SelfUpdaterActions
			logger?.LogDebug($"Checking if SelfUpdater actions have changed. Current count: [{actualCommandLine.SelfUpdaterActions.Count}], New count: [{newCommandLine.SelfUpdaterActions.Count}]");
			bool isSelfUpdaterActionsChanged = false;

			// The action lists count as unchanged only when their counts are equal and every new
			// action has an Equals match among the existing ones; order does not matter. The first
			// new action without a match ends the search.
			if (newCommandLine.SelfUpdaterActions.Count == actualCommandLine.SelfUpdaterActions.Count)
			{
				logger?.LogDebug($"SelfUpdater action counts match - checking individual actions");

				foreach (SelfUpdaterAction newAction in newCommandLine.SelfUpdaterActions)
				{
					bool actionFound = false;

					foreach (SelfUpdaterAction existingAction in actualCommandLine.SelfUpdaterActions)
					{
						if (newAction.Equals(existingAction))
						{
							actionFound = true;
							logger?.LogDebug($"SelfUpdater action found: [{newAction.GetCommandLineFormattedAction()}]");
							break;
						}
					}

					if (!actionFound)
					{
						logger?.LogDebug($"SelfUpdater action not found in existing actions: [{newAction.GetCommandLineFormattedAction()}]");
						isSelfUpdaterActionsChanged = true;
						break;
					}
				}

				if (!isSelfUpdaterActionsChanged)
				{
					logger?.LogDebug($"All SelfUpdater actions match");
				}
			}
			else
			{
				logger?.LogDebug($"SelfUpdater action counts differ - Current: [{actualCommandLine.SelfUpdaterActions.Count}], New: [{newCommandLine.SelfUpdaterActions.Count}]");
				isSelfUpdaterActionsChanged = true;
			}

			return isSelfUpdaterActionsChanged;
		}

		public static bool IsArgumentChanged(ref string arg, ref string argName, ref string fullCommandLine, VelverenLogger? logger = null)
		{
			// A change is found by text search in fullCommandLine, which has to use spaces as
			// separators because the formatted switch starts with one; Contains compares with case
			// sensitivity. Example: new MainArg '/qn' becomes ' /MainArg=/qn', and a recorded line
			// '/MainFile=a.msi /MainArg=/qn' contains it, so the result is false. arg and argName
			// are taken by ref but never modified.
			if (!string.IsNullOrEmpty(arg))
			{
				string formattedArg = GetFormattedArgument(arg, argName, " ");
				logger?.LogDebug($"Checking if argument [{argName}] has changed. New value: [{arg}], Formatted: [{formattedArg}]");

				if (!fullCommandLine.Contains(formattedArg))
				{
					logger?.LogDebug($"Argument [{argName}] has changed - formatted argument not found in command line");
					logger?.LogDebug($"Expected to find: [{formattedArg}] in command line: [{fullCommandLine}]");
					return true;
				}
				else
				{
					logger?.LogDebug($"Argument [{argName}] unchanged - found in command line");
				}
			}
			else
			{
				if (fullCommandLine.Contains("/" + argName + "="))
				{
					logger?.LogDebug($"Argument [{argName}] has been removed - new value is empty but argument exists in command line");
					logger?.LogDebug($"Command line contains: /{argName}=");
					return true;
				}
				else
				{
					logger?.LogDebug($"Argument [{argName}] unchanged - both old and new values are empty");
				}
			}
			return false;
		}

		/// <summary>
		/// Checks if the argument has been removed.
		/// </summary>
		/// <param name="firstFilename">The new filename.</param>
		/// <param name="secondFilename">The actual filename.</param>
		/// <returns>Return True if the argument has been removed.</returns>
		public static bool IsFilenameRemoved(ref string firstFilename, ref string secondFilename, VelverenLogger? logger = null)
		{
			// Only the step from a non-empty old name to an empty new one counts as removal. An
			// added or renamed file returns false here and is left to IsFilenameAddedOrChanged.
			logger?.LogDebug($"Checking if filename has been removed. Old: [{secondFilename}], New: [{firstFilename}]");

			bool removed = !string.IsNullOrEmpty(secondFilename) && string.IsNullOrEmpty(firstFilename);

			if (removed)
			{
				logger?.LogDebug($"Filename has been removed - old filename [{secondFilename}] exists but new filename is empty");
			}
			else
			{
				logger?.LogDebug($"Filename not removed");
			}

			return removed;
		}

		public static bool NeedImpossibleRevision(ref CustomActionArguments? newInstance, ref CustomActionArguments? oldInstance, VelverenLogger? logger = null)
		{
			// Reports true when any of the nine script or transform file names was added or
			// renamed between the instances, with the same checks NeedRevision runs for
			// ProductCatalog products; removals are not considered. The ref parameters are copied
			// into locals, which are what IsPropertyFilenameChanged receives.
			CustomActionArguments _newInst = newInstance;
			CustomActionArguments _oldInst = oldInstance;

			return IsPropertyFilenameChanged(IsFilenameAddedOrChanged, _newInst, _oldInst, arguments => arguments.PreCommand, (arguments, value) => arguments.PreCommand = value, logger) ||
			 IsPropertyFilenameChanged(IsFilenameAddedOrChanged, _newInst, _oldInst, arguments => arguments.PreCommandUninstall, (arguments, value) => arguments.PreCommandUninstall = value, logger) ||
			 IsPropertyFilenameChanged(IsFilenameAddedOrChanged, _newInst, _oldInst, arguments => arguments.PostCommand, (arguments, value) => arguments.PostCommand = value, logger) ||
			 IsPropertyFilenameChanged(IsFilenameAddedOrChanged, _newInst, _oldInst, arguments => arguments.PostCommandUninstall, (arguments, value) => arguments.PostCommandUninstall = value, logger) ||
			 IsPropertyFilenameChanged(IsFilenameAddedOrChanged, _newInst, _oldInst, arguments => arguments.RecommendedPreScriptPath, (arguments, value) => arguments.RecommendedPreScriptPath = value, logger) ||
			 IsPropertyFilenameChanged(IsFilenameAddedOrChanged, _newInst, _oldInst, arguments => arguments.RecommendedPostScriptPath, (arguments, value) => arguments.RecommendedPostScriptPath = value, logger) ||
			 IsPropertyFilenameChanged(IsFilenameAddedOrChanged, _newInst, _oldInst, arguments => arguments.RequiredPreScriptPath, (arguments, value) => arguments.RequiredPreScriptPath = value, logger) ||
			 IsPropertyFilenameChanged(IsFilenameAddedOrChanged, _newInst, _oldInst, arguments => arguments.RequiredPostScriptPath, (arguments, value) => arguments.RequiredPostScriptPath = value, logger) ||
			 IsPropertyFilenameChanged(IsFilenameAddedOrChanged, _newInst, _oldInst, arguments => arguments.TransformFile, (arguments, value) => arguments.TransformFile = value, logger);
		}

		/// <summary>
		/// Checks if the filename has been changed or added. Does not consider removed files.
		/// </summary>
		public static bool IsFilenameAddedOrChanged(ref string newFilename, ref string oldFilename, VelverenLogger? logger = null)
		{
			logger?.LogDebug($"Checking if filename has been added or changed. Old: [{oldFilename}], New: [{newFilename}]");

			// The comparison ignores case through string.Compare with ignoreCase true, so pre.CMD
			// against PRE.cmd counts as unchanged. An empty new name always returns false.
			if (!string.IsNullOrEmpty(newFilename) && string.IsNullOrEmpty(oldFilename))
			{
				logger?.LogDebug($"Filename has been added - new filename exists but old filename is empty");
				return true;
			}
			else if (!string.IsNullOrEmpty(newFilename) && !string.IsNullOrEmpty(oldFilename) && string.Compare(newFilename, oldFilename, true) != 0)
			{
				logger?.LogDebug($"Filename has changed - old and new filenames differ");
				logger?.LogDebug($"Old filename: [{oldFilename}], New filename: [{newFilename}]");
				return true;
			}
			else
			{
				logger?.LogDebug($"Filename unchanged");
				return false;
			}
		}

		private static bool IsBlockingProcessPolicyChanged(ref CustomActionArguments newCommandLine, ref CustomActionArguments actualCommandLine, VelverenLogger? logger = null)
		{
			logger?.LogDebug($"Checking if blocking process policy has changed. Current: [{actualCommandLine.BlockingProcessPolicy}], New: [{newCommandLine.BlockingProcessPolicy}]");

			// When the installed policy is None, a change is reported only if the new instance
			// brings Kill or KillOrNotification with a non-blank kill list, or Skip with a
			// non-blank skip list.
			if (actualCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
			{
				logger?.LogDebug($"Current blocking process policy is None");

				if (!string.IsNullOrWhiteSpace(newCommandLine.KillProcessList))
				{
					if (newCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Kill ||
						newCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.KillOrNotification)
					{
						logger?.LogDebug($"Blocking process policy changed - Kill/Notify policy added with process list: [{newCommandLine.KillProcessList}]");
						return true;
					}
				}
				if (!string.IsNullOrWhiteSpace(newCommandLine.SkipProcessList))
				{
					if (newCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip)
					{
						logger?.LogDebug($"Blocking process policy changed - Skip policy added with process list: [{newCommandLine.SkipProcessList}]");
						return true;
					}
				}

				logger?.LogDebug($"No blocking process policy changes detected (policy remains None)");
				return false;
			}
			else if (actualCommandLine.BlockingProcessPolicy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
			{
				logger?.LogDebug($"Current blocking process policy is not None - checking for changes");

				// With a policy already in place, the fields are compared one by one and the first
				// difference returns true. The order only decides which difference gets logged.
				if (actualCommandLine.PreventConflictingProcessRestart != newCommandLine.PreventConflictingProcessRestart)
				{
					logger?.LogDebug($"PreventConflictingProcessRestart changed from [{actualCommandLine.PreventConflictingProcessRestart}] to [{newCommandLine.PreventConflictingProcessRestart}]");
					return true;
				}

				if (actualCommandLine.BlockingProcessPolicy != newCommandLine.BlockingProcessPolicy)
				{
					logger?.LogDebug($"BlockingProcessPolicy changed from [{actualCommandLine.BlockingProcessPolicy}] to [{newCommandLine.BlockingProcessPolicy}]");
					return true;
				}
				if (actualCommandLine.UserNotificationTimeOut != newCommandLine.UserNotificationTimeOut)
				{
					logger?.LogDebug($"UserNotificationTimeOut changed from [{actualCommandLine.UserNotificationTimeOut}] to [{newCommandLine.UserNotificationTimeOut}]");
					return true;
				}
				if (actualCommandLine.FocusAssistPolicy != newCommandLine.FocusAssistPolicy)
				{
					logger?.LogDebug($"FocusAssistPolicy changed from [{actualCommandLine.FocusAssistPolicy}] to [{newCommandLine.FocusAssistPolicy}]");
					return true;
				}
				if (actualCommandLine.NotificationPolicy != newCommandLine.NotificationPolicy)
				{
					logger?.LogDebug($"NotificationPolicy changed from [{actualCommandLine.NotificationPolicy}] to [{newCommandLine.NotificationPolicy}]");
					return true;
				}
				if (actualCommandLine.DeferPolicy != newCommandLine.DeferPolicy)
				{
					logger?.LogDebug($"DeferPolicy changed from [{actualCommandLine.DeferPolicy}] to [{newCommandLine.DeferPolicy}]");
					return true;
				}
				if (actualCommandLine.DeferPolicyDefaultAction != newCommandLine.DeferPolicyDefaultAction)
				{
					logger?.LogDebug($"DeferPolicyDefaultAction changed from [{actualCommandLine.DeferPolicyDefaultAction}] to [{newCommandLine.DeferPolicyDefaultAction}]");
					return true;
				}

				// Only the list the installed policy uses is compared: the skip list under Skip
				// and the kill list under any other policy. The ?? "" makes null and empty compare
				// equal.
				if (actualCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip)
				{
					if ((actualCommandLine.SkipProcessList ?? "") != (newCommandLine.SkipProcessList ?? ""))
					{
						logger?.LogDebug($"SkipProcessList changed from [{actualCommandLine.SkipProcessList}] to [{newCommandLine.SkipProcessList}]");
						return true;
					}
				}

				if (actualCommandLine.BlockingProcessPolicy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip)
				{
					if ((actualCommandLine.KillProcessList ?? "") != (newCommandLine.KillProcessList ?? ""))
					{
						logger?.LogDebug($"KillProcessList changed from [{actualCommandLine.KillProcessList}] to [{newCommandLine.KillProcessList}]");
						return true;
					}
				}

				// OrganizationName is compared only when both sides have one, so adding or
				// removing it on its own is not reported.
				if (!string.IsNullOrEmpty(actualCommandLine.OrganizationName) && !string.IsNullOrEmpty(newCommandLine.OrganizationName))
				{
					if ((actualCommandLine.OrganizationName ?? "") != (newCommandLine.OrganizationName ?? ""))
					{
						logger?.LogDebug($"OrganizationName changed from [{actualCommandLine.OrganizationName}] to [{newCommandLine.OrganizationName}]");
						return true;
					}
				}

				logger?.LogDebug($"No blocking process policy changes detected");
				return false;
			}
			return false;
		}

		private static bool AreBooleanArgumentsChanged(ref CustomActionArguments newCommandLine, ref CustomActionArguments actualCommandLine, VelverenLogger? logger = null)
		{
			logger?.LogDebug($"Checking if boolean arguments have changed");

			// Eight flags are compared directly. PreventConflictingProcessRestart is not among
			// them, because IsBlockingProcessPolicyChanged handles it.
			if (newCommandLine.AbortOnPreScriptFail != actualCommandLine.AbortOnPreScriptFail)
			{
				logger?.LogDebug($"AbortOnPreScriptFail changed from [{actualCommandLine.AbortOnPreScriptFail}] to [{newCommandLine.AbortOnPreScriptFail}]");
				return true;
			}

			if (newCommandLine.AbortOnPreScriptFailUninstall != actualCommandLine.AbortOnPreScriptFailUninstall)
			{
				logger?.LogDebug($"AbortOnPreScriptFailUninstall changed from [{actualCommandLine.AbortOnPreScriptFailUninstall}] to [{newCommandLine.AbortOnPreScriptFailUninstall}]");
				return true;
			}

			if (newCommandLine.RunBeforeSkipOrKill != actualCommandLine.RunBeforeSkipOrKill)
			{
				logger?.LogDebug($"RunBeforeSkipOrKill changed from [{actualCommandLine.RunBeforeSkipOrKill}] to [{newCommandLine.RunBeforeSkipOrKill}]");
				return true;
			}

			if (newCommandLine.RunBeforeSkipOrKillUninstall != actualCommandLine.RunBeforeSkipOrKillUninstall)
			{
				logger?.LogDebug($"RunBeforeSkipOrKillUninstall changed from [{actualCommandLine.RunBeforeSkipOrKillUninstall}] to [{newCommandLine.RunBeforeSkipOrKillUninstall}]");
				return true;
			}

			if (newCommandLine.RecommendedPreScriptAbortOnFail != actualCommandLine.RecommendedPreScriptAbortOnFail)
			{
				logger?.LogDebug($"RecommendedPreScriptAbortOnFail changed from [{actualCommandLine.RecommendedPreScriptAbortOnFail}] to [{newCommandLine.RecommendedPreScriptAbortOnFail}]");
				return true;
			}

			if (newCommandLine.RequiredPreScriptAbortOnFail != actualCommandLine.RequiredPreScriptAbortOnFail)
			{
				logger?.LogDebug($"RequiredPreScriptAbortOnFail changed from [{actualCommandLine.RequiredPreScriptAbortOnFail}] to [{newCommandLine.RequiredPreScriptAbortOnFail}]");
				return true;
			}

			if (newCommandLine.PrefixInstallLog != actualCommandLine.PrefixInstallLog)
			{
				logger?.LogDebug($"PrefixInstallLog changed from [{actualCommandLine.PrefixInstallLog}] to [{newCommandLine.PrefixInstallLog}]");
				return true;
			}

			if (newCommandLine.TimeOutUseMaxRuntime != actualCommandLine.TimeOutUseMaxRuntime)
			{
				logger?.LogDebug($"TimeOutUseMaxRuntime changed from [{actualCommandLine.TimeOutUseMaxRuntime}] to [{newCommandLine.TimeOutUseMaxRuntime}]");
				return true;
			}

			logger?.LogDebug($"No boolean argument changes detected");
			return false;
		}

		/// <summary>
		/// Shared signature of IsFilenameRemoved and IsFilenameAddedOrChanged, so
		/// IsPropertyFilenameChanged can run either check on the same pair of properties.
		/// </summary>
		private delegate bool FilenameComparison(ref string newFilename, ref string oldFilename, VelverenLogger? logger);

		private static bool IsPropertyArgumentChanged(CustomActionArguments commandLine, Func<CustomActionArguments, string> getValue, Action<CustomActionArguments, string>? setValue, string argName, ref string fullCommandLine, VelverenLogger? logger)
		{
			// The property is read into a local so it can be passed by ref. After
			// IsArgumentChanged, the local is written back through setValue when one is given;
			// callers pass null for computed values such as the ApplicationID string.
			string value = getValue(commandLine);
			bool isChanged = IsArgumentChanged(ref value, ref argName, ref fullCommandLine, logger);
			setValue?.Invoke(commandLine, value);
			return isChanged;
		}

		private static bool IsPropertyFilenameChanged(FilenameComparison comparison, CustomActionArguments newCommandLine, CustomActionArguments actualCommandLine, Func<CustomActionArguments, string> getValue, Action<CustomActionArguments, string> setValue, VelverenLogger? logger)
		{
			// Same read, compare and write-back pattern, applied to both instances. Both values go
			// back through the property setters, and for the four pre/post command properties that
			// means trimming and unquoting again.
			string newFilename = getValue(newCommandLine);
			string oldFilename = getValue(actualCommandLine);
			bool isChanged = comparison(ref newFilename, ref oldFilename, logger);
			setValue(newCommandLine, newFilename);
			setValue(actualCommandLine, oldFilename);
			return isChanged;
		}

		#endregion
	}
}
