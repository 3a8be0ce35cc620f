/*
 * Converts one set of install-run settings (main file and argument, pre/post scripts,
 * blocking-process policy, logging, self-updater actions) between a Package, a single command-line
 * string and an array of tokens, and compares two such sets. The Package constructor and
 * SetLoggingSwitch fill the properties from a package; ParseArguments finds keywords with
 * GetArgIndices and passes each slice to SetArgument; GetCommandLine writes the properties back
 * out as /Name=value tokens. NeedRevision and NeedImpossibleRevision compare a new instance with
 * the current one and with its command-line text. The names GetCommandLine writes, the
 * GetArgIndices keywords, the SetArgument prefixes and the IsArgumentChanged names must stay in
 * step.
 */
using AlroRex;
using velveren.Logger;
using velveren.Logger.Extensions;
using TordeNia;
using PelbeFen;
using TorriLor;
using CylaTra;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using evlaDex.Shared.Enums;

namespace NorviNor
{
    /// <summary>
    /// Every string property starts as an empty string rather than null. The IsNullOrEmpty and
    /// IsNullOrWhiteSpace tests in GetCommandLine and the comparison helpers therefore treat an
    /// unset value and an empty one alike. Booleans start false and are written only as bare flags
    /// when true.
    /// </summary>
    public class CustomActionArguments
    {
        /// <summary>
        /// These are the two MSI logging switches that SetLoggingSwitch chooses between for .msi
        /// and .msp main files. The {path} token is stored in LoggingSwitch exactly as written, and
        /// nothing in this class replaces it.
        /// </summary>
        public const string NonVerboseLoggingSwitch = "/l {path}";
        public const string VerboseLoggingSwitch = "/lv* {path}";

        /// <summary>
        /// GetCommandLine tests this with IsNullOrEmpty rather than IsNullOrWhiteSpace, so a value
        /// made only of spaces is still written, and then it is quoted.
        /// </summary>
        public string AdditionalArg { get; set; } = string.Empty;

        /// <summary>
        /// The Package constructor fills this from the package id only when a blocking policy other
        /// than None applies. Under Notify, GetCommandLine writes it and ApplicationName
        /// unconditionally, even when it is still Guid.Empty.
        /// </summary>
        public Guid ApplicationID { get; set; } = Guid.Empty;
        public string ApplicationName { get; set; } = string.Empty;
        /// <summary>
        /// These defaults are kept when the notification policy is not AllowDefer. GetCommandLine
        /// writes DeferCount only for Count and DeferUntil only for Deadline.
        /// </summary>
        public int DeferCount { get; set; } = 5;
        public int DeferUntil { get; set; } = 5;

        /// <summary>
        /// This is the backing store for MainFile and is written only through that setter. It
        /// therefore holds the value after GetUnquotedArgument has trimmed it and removed one pair
        /// of outer quotes.
        /// </summary>
        private string _mainFile = string.Empty;

        public string MainArg { get; set; } = string.Empty;
        public string OrganizationName { get; set; } = string.Empty;

        // pre-post commands
        private string _preCommand = string.Empty;
        /// <summary>
        /// Script arguments have plain auto setters and are kept as given. The command-name
        /// properties instead pass through GetUnquotedArgument in their setters.
        /// </summary>
        public string PreCommandArgument { get; set; } = string.Empty;
        private string _postCommandUninstall = string.Empty;
        public string PostCommandArgumentUninstall { get; set; } = string.Empty;
        /// <summary>
        /// This is a private auto-property that backs PreCommandUninstall. The public setter stores
        /// the unquoted value here.
        /// </summary>
        private string _preCommandUninstall { get; set; } = string.Empty;
        public string PreCommandArgumentUninstall { get; set; } = string.Empty;
        private string _postCommand = string.Empty;
        public string PostCommandArgument { get; set; } = string.Empty;
        /// <summary>
        /// The Package constructor stores only the last URI segment of each script path, so these
        /// hold bare file names. NeedRevision and NeedImpossibleRevision compare those names
        /// without regard to case.
        /// </summary>
        public string RecommendedPostScriptArgument { get; set; } = string.Empty;
        public string RecommendedPostScriptPath { get; set; } = string.Empty;
        public string RecommendedPreScriptArgument { get; set; } = string.Empty;
        public string RecommendedPreScriptPath { get; set; } = string.Empty;
        public string RequiredPostScriptArgument { get; set; } = string.Empty;
        public string RequiredPostScriptPath { get; set; } = string.Empty;
        public string RequiredPreScriptArgument { get; set; } = string.Empty;
        public string RequiredPreScriptPath { get; set; } = string.Empty;

        //setting
        public string KillProcessList { get; set; } = string.Empty;
        public string SdpTitle { get; set; } = string.Empty;
        public string SkipProcessList { get; set; } = string.Empty;
        public string ShortcutFileName { get; set; } = string.Empty;
        /// <summary>
        /// The setter is private, so the list instance itself never changes; only its contents do.
        /// Entries come from /registry=, /service= and /task= tokens, or from the package's
        /// actions. GetCommandLine writes each action in its own formatted form, and NeedRevision
        /// compares the lists by count and Equals.
        /// </summary>
        public List<SelfUpdaterAction> SelfUpdaterActions { get; private set; } = new List<SelfUpdaterAction>();
        public string TransformFile { get; set; } = string.Empty;
        /// <summary>
        /// The default of 300 survives under Notify when the policy uses max runtime.
        /// GetCommandLine writes this value only under Notify when TimeOutUseMaxRuntime is false.
        /// IsBlockingProcessPolicyChanged compares it under any non-None policy.
        /// </summary>
        public int UserNotificationTimeOut { get; set; } = 300;

        /// <summary>
        /// This single character serves two roles. GetDelimitedCommandLine uses it as the token
        /// separator, and ReplacesDoubleQuotes and SetBackDoubleQuotes use it as the replacement
        /// for a double quote.
        /// </summary>
        public static char CommandLineSeparator { get; private set; } = 'ÿ';

        #region Logging

        /// <summary>
        /// For EXE main files this is the pattern's own switch text. For MSI and MSP files it is
        /// one of the two constants above. It is empty when logging is off or the extension is
        /// anything else.
        /// </summary>
        public string LoggingSwitch { get; set; } = string.Empty;
        public string LoggingPath { get; set; } = string.Empty;
        public string FailedInstallLogFolder { get; set; } = string.Empty;
        /// <summary>
        /// GetCommandLine writes this only when LoggingPath is non-empty, so the default of 28
        /// travels with a logging path and not otherwise. SetArgument parses it with int.Parse,
        /// which throws on non-numeric text.
        /// </summary>
        public int LogRetentionDays { get; set; } = 28;
        /// <summary>
        /// This is written to the command line only when it is not Guid.Empty. SetArgument reads it
        /// with Guid.Parse, which throws on malformed text.
        /// </summary>
        public Guid UpdateID { get; set; } = Guid.Empty;

        #endregion Logging

        /// <summary>
        /// Parses a single command-line string in which keywords may appear in any order and any
        /// case. Text before the first recognised keyword is dropped. Everything after a keyword,
        /// up to the next keyword, becomes that keyword's value.
        /// </summary>
        public CustomActionArguments(string argumentLine)
        {
            ParseArguments(ref argumentLine);
        }

        /// <summary>
        /// Each element is handed whole to SetArgument, so each one must be exactly one token such
        /// as /MainFile=setup.exe; unlike the string constructor, no keyword search happens here. A
        /// later element overwrites an earlier one with the same keyword, except self-updater
        /// actions, which accumulate.
        /// </summary>
        public CustomActionArguments(ref string[] argArray)
        {
            foreach (var arg in argArray)
            {
                SetArgument(arg);
            }
        }

        /// <summary>
        /// Reads everything from package.MatchingSearchPattern and package.Sdp. SetLoggingSwitch
        /// must run last because it branches on the extension of the MainFile assigned just before
        /// it.
        /// </summary>
        public CustomActionArguments(ref Package package)
        {
            // Only the file-name part of the pattern's pre-command path is kept; for example,
            // C:\scripts\pre.cmd becomes pre.cmd. An empty pattern value gives an empty string,
            // which GetCommandLine then omits.
            PreCommand = (!string.IsNullOrEmpty(package.MatchingSearchPattern.PreCommand) ? new System.IO.FileInfo(package.MatchingSearchPattern.PreCommand).Name : string.Empty).ToString();
            PreCommandArgument = package.MatchingSearchPattern.PreCommandArgument;
            RunBeforeSkipOrKill = package.MatchingSearchPattern.RunPreScriptBeforeSkipOrKill;
            AbortOnPreScriptFail = package.MatchingSearchPattern.AbortOnPreScriptFail;
            PreCommandUninstall = (!string.IsNullOrEmpty(package.MatchingSearchPattern.PreCommandUninstall) ? new System.IO.FileInfo(package.MatchingSearchPattern.PreCommandUninstall).Name : string.Empty).ToString();
            PreCommandArgumentUninstall = package.MatchingSearchPattern.PreCommandArgumentUninstall;
            RunBeforeSkipOrKillUninstall = package.MatchingSearchPattern.RunPreScriptBeforeSkipOrKillUninstall;
            AbortOnPreScriptFailUninstall = package.MatchingSearchPattern.AbortOnPreScriptFailUninstall;
            // The recommended pre-script is taken only when the pattern marks it accepted and
            // supplies a path. The required pre-script below needs only a path.
            if (package.MatchingSearchPattern.IsRecommendedPreScriptAccepted && !string.IsNullOrEmpty(package.MatchingSearchPattern.RecommendedPreScriptPath))
            {
                var recommendedPreScriptUrl = new Uri(package.MatchingSearchPattern.RecommendedPreScriptPath);
                RecommendedPreScriptPath = recommendedPreScriptUrl.Segments[recommendedPreScriptUrl.Segments.GetUpperBound(0)];
                RecommendedPreScriptArgument = package.MatchingSearchPattern.RecommendedPreScriptArgument;
                RecommendedPreScriptAbortOnFail = package.MatchingSearchPattern.RecommendedPreScriptSkipOnBadExit;
            }
            if (!string.IsNullOrEmpty(package.MatchingSearchPattern.RequiredPreScriptPath))
            {
                var RequiredPreScriptUrl = new Uri(package.MatchingSearchPattern.RequiredPreScriptPath);
                RequiredPreScriptPath = RequiredPreScriptUrl.Segments[RequiredPreScriptUrl.Segments.GetUpperBound(0)];
                RequiredPreScriptArgument = package.MatchingSearchPattern.RequiredPreScriptArgument;
                RequiredPreScriptAbortOnFail = package.MatchingSearchPattern.RequiredPreScriptSkipOnBadExit;
            }

            // Post-commands get the same file-name-only treatment as pre-commands. Unlike
            // pre-commands, they carry no run-before or abort flags.
            PostCommand = (!string.IsNullOrEmpty(package.MatchingSearchPattern.PostCommand) ? new System.IO.FileInfo(package.MatchingSearchPattern.PostCommand).Name : string.Empty).ToString();
            PostCommandArgument = package.MatchingSearchPattern.PostCommandArgument;
            PostCommandUninstall = (!string.IsNullOrEmpty(package.MatchingSearchPattern.PostCommandUninstall) ? new System.IO.FileInfo(package.MatchingSearchPattern.PostCommandUninstall).Name : string.Empty).ToString();
            PostCommandArgumentUninstall = package.MatchingSearchPattern.PostCommandArgumentUninstall;
            // As with pre-scripts, only the last URI segment of an accepted recommended
            // post-script is kept. Post-scripts have no abort-on-fail flag to copy.
            if (package.MatchingSearchPattern.IsRecommendedPostScriptAccepted && !string.IsNullOrEmpty(package.MatchingSearchPattern.RecommendedPostScriptPath))
            {
                var recommendedPostScriptUrl = new Uri(package.MatchingSearchPattern.RecommendedPostScriptPath);
                RecommendedPostScriptPath = recommendedPostScriptUrl.Segments[recommendedPostScriptUrl.Segments.GetUpperBound(0)];
                RecommendedPostScriptArgument = package.MatchingSearchPattern.RecommendedPostScriptArgument;
            }
            if (!string.IsNullOrEmpty(package.MatchingSearchPattern.RequiredPostScriptPath))
            {
                var RequiredPostScriptUrl = new Uri(package.MatchingSearchPattern.RequiredPostScriptPath);
                RequiredPostScriptPath = RequiredPostScriptUrl.Segments[RequiredPostScriptUrl.Segments.GetUpperBound(0)];
                RequiredPostScriptArgument = package.MatchingSearchPattern.RequiredPostScriptArgument;
            }

            // Under None this whole block is skipped. BlockingProcessPolicy, the notification
            // settings, ApplicationID and ApplicationName then keep their initial values,
            // UserNotificationTimeOut stays 300, and DeferCount and DeferUntil stay 5.
            if (package.MatchingSearchPattern.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                BlockingProcessPolicy = package.MatchingSearchPattern.BlockingProcessManagementPolicy.Policy;
                PreventConflictingProcessRestart = package.MatchingSearchPattern.BlockingProcessManagementPolicy.PreventConflictingProcessRestart;
                ApplicationID = package.Sdp.PackageId;
                ApplicationName = package.MatchingSearchPattern.Product;
                if (package.MatchingSearchPattern.BlockingProcessManagementPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify)
                {
                    var timeoutUseMaxRuntime = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.TimeOutUseMaxRuntime;
                    // With max runtime on, UserNotificationTimeOut keeps its default of 300, and
                    // GetCommandLine writes /TimeoutUseMaxRuntime instead of a timeout value.
                    if (timeoutUseMaxRuntime)
                    {
                        TimeOutUseMaxRuntime = timeoutUseMaxRuntime;
                    }
                    else
                    {
                        UserNotificationTimeOut = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.TimeOut;
                    }
                    FocusAssistPolicy = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.FocusAssistPolicy;
                    PreventConflictingProcessRestart = package.MatchingSearchPattern.BlockingProcessManagementPolicy.PreventConflictingProcessRestart;
                    NotificationPolicy = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.Policy;
                    // Defer settings are copied only for AllowDefer; otherwise DeferCount and
                    // DeferUntil stay at 5.
                    if (package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.Policy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
                    {
                        DeferPolicy = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.DeferPolicy.Policy;
                        DeferPolicyDefaultAction = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.DeferPolicy.DefaultAction;
                        DeferCount = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.DeferPolicy.DeferCount;
                        DeferUntil = package.MatchingSearchPattern.BlockingProcessManagementPolicy.NotificationPolicy.DeferPolicy.Deadline;
                    }
                }
            }

            // A non-empty customized list replaces the base list entirely; the two are not merged.
            KillProcessList = !string.IsNullOrEmpty(package.MatchingSearchPattern.CustomizedKillProcessList) ? package.MatchingSearchPattern.CustomizedKillProcessList : package.MatchingSearchPattern.KillProcessList;
            SkipProcessList = !string.IsNullOrEmpty(package.MatchingSearchPattern.CustomizedSkipProcessList) ? package.MatchingSearchPattern.CustomizedSkipProcessList : package.MatchingSearchPattern.SkipProcessList;
            ShortcutFileName = package.MatchingSearchPattern.ShortcutFileName;
            // AddRange appends to the list created by the initializer. Since this constructor
            // starts from an empty list, the result holds exactly the pattern's actions.
            SelfUpdaterActions.AddRange(package.MatchingSearchPattern.SelfUpdaterActions);
            AdditionalArg = package.MatchingSearchPattern.AdditionalArg;

            // MainFile passes through its unquoting setter. MainArg below prefers a non-empty
            // command-line override over the SDP's own main argument.
            MainFile = package.Sdp.GetMainFile();
            MainArg = string.IsNullOrEmpty(package.MatchingSearchPattern.CommandLineOverride) ? package.Sdp.GetMainArg(false) : package.MatchingSearchPattern.CommandLineOverride;

            UpdateID = package.Sdp.PackageId;
            SdpTitle = package.Sdp.Title;

            // The stored name is whatever GetSafeMstFilename returns for a TransformFile built
            // from the pattern's value. Without a pattern value, TransformFile stays empty and
            // GetCommandLine leaves it out.
            if (!String.IsNullOrEmpty(package.MatchingSearchPattern.TransformFile))
            {
                var transformFile = new TransformFile(package.MatchingSearchPattern.TransformFile, "");
                this.TransformFile = transformFile.GetSafeMstFilename();
            }

            SetLoggingSwitch(ref package);
        }

        /// <summary>
        /// This drives the policy section of GetCommandLine. None writes nothing. Notify writes the
        /// timeout, notification, defer and application fields. Kill writes at most the restart
        /// flag. Any other value writes only the policy name.
        /// </summary>
        public ScriptRunnerEnums.BlockingProcessMgmtPolicy BlockingProcessPolicy { get; set; }
        public ScriptRunnerEnums.DeferPolicy DeferPolicy { get; set; }
        public ScriptRunnerEnums.DeferPolicyDefaultAction DeferPolicyDefaultAction { get; set; }
        public ScriptRunnerEnums.FocusAssistPolicy FocusAssistPolicy { get; set; }

        /// <summary>
        /// GetCommandLine writes this first and with no leading separator. SetLoggingSwitch reads
        /// its extension without regard to case.
        /// </summary>
        public string MainFile
        {
            get { return _mainFile; }
            set { _mainFile = GetUnquotedArgument(ref value); }
        }

        /// <summary>
        /// Zero means unset. GetCommandLine writes this only when it is non-zero, and only
        /// SetArgument ever assigns it.
        /// </summary>
        public int MsiInstallationTimeout { get; set; }

        public ScriptRunnerEnums.NotificationPolicy NotificationPolicy { get; set; }

        /// <summary>
        /// The setters of the four command-name properties run the value through
        /// GetUnquotedArgument. A quoted "pre.cmd" is therefore stored as pre.cmd and compares
        /// equal to an unquoted name in IsFilenameAddedOrChanged.
        /// </summary>
        public string PreCommand
        {
            get { return _preCommand; }
            set { _preCommand = GetUnquotedArgument(ref value); }
        }

        public string PostCommandUninstall
        {
            get { return _postCommandUninstall; }
            set { _postCommandUninstall = GetUnquotedArgument(ref value); }
        }

        public string PreCommandUninstall
        {
            get { return _preCommandUninstall; }
            set { _preCommandUninstall = GetUnquotedArgument(ref value); }
        }

        /// <summary>
        /// This is compared in IsBlockingProcessPolicyChanged, and only when the current policy is
        /// not None; AreBooleanArgumentsChanged does not look at it.
        /// </summary>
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

        /// <summary>
        /// GetCommandLine writes the two abort flags only together with their script path. A flag
        /// set without a path is lost when the command line is rebuilt.
        /// </summary>
        public bool RecommendedPreScriptAbortOnFail { get; set; }
        public bool RequiredPreScriptAbortOnFail { get; set; }
        public bool PrefixInstallLog { get; set; }
        public bool TimeOutUseMaxRuntime { get; set; }

        /// <summary>
        /// Swaps every double quote for CommandLineSeparator, and SetBackDoubleQuotes swaps them
        /// back. The pair restores the text exactly only when the text did not already contain the
        /// separator character.
        /// </summary>
        public static string ReplacesDoubleQuotes(string text)
        {
            return text.Replace('"', CommandLineSeparator);
        }

        public static string SetBackDoubleQuotes(string text)
        {
            return text.Replace(CommandLineSeparator, '"');
        }

        /// <summary>
        /// Cuts the string into one slice per keyword occurrence and applies each slice with
        /// SetArgument, in order of keyword position. Because slicing relies on keyword positions
        /// alone, a value may contain spaces without being quoted. The ref parameter is never
        /// reassigned here.
        /// </summary>
        public void ParseArguments(ref string args)
        {
            // Pairs come back ordered by each keyword's first position. Each pair lists every
            // start index of its keyword, in ascending order.
            var indexes = GetArgIndices(args);
            foreach (var indexPair in indexes)
            {
                foreach (var index in indexPair.Value)
                {
                    int stopAt;
                    // Start indices within one list are distinct and ascending, so IndexOf returns
                    // this index's own position.
                    int position = indexPair.Value.IndexOf(index);
                    int count = indexPair.Value.Count;
                    // A later occurrence of the same keyword ends this slice. Otherwise the first
                    // occurrence of the next keyword ends it, and the final keyword runs to the
                    // end of the string. The -1 drops the character just before the next keyword,
                    // normally the separating space or an opening quote.
                    if (count > 1 && count - 1 > position)
                    {
                        stopAt = indexPair.Value[position + 1] - 1;
                    }
                    else
                    {
                        int nextPairPosition = indexes.IndexOf(indexPair) + 1;
                        if (indexes.Count > nextPairPosition)
                        {
                            stopAt = indexes[nextPairPosition].Value[0] - 1;
                        }
                        else
                        {
                            stopAt = args.Length;
                        }
                    }
                    // For "/MainFile=setup.exe /MainArg=/S", /mainarg= is found at 20, so stopAt
                    // is 19 and the slice is characters 0 to 18, "/MainFile=setup.exe". The last
                    // keyword's slice runs to the end, giving "/MainArg=/S".
                    var argument = args.Substring(index, stopAt - index);
                    // For "\"/MainFile=a b\" \"/MainArg=x\"", the MainFile slice ends with a quote
                    // and then a space. This step drops the space, and the next step drops the
                    // quote.
                    if (argument.Substring(argument.Length - 2, 2) == "\" ")
                    {
                        argument = argument.Substring(0, argument.Length - 1);
                    }
                    // An opening quote just before the keyword means the slice ends with the
                    // matching closing quote. Removing that quote leaves, for example,
                    // "/MainArg=x".
                    if (index > 0 && args[index - 1] == '"')
                    {
                        argument = argument.Substring(0, argument.Length - 1);
                    }
                    // Slices that are empty after trimming are skipped, so they never reach
                    // SetArgument.
                    if (!string.IsNullOrWhiteSpace(argument))
                    {
                        SetArgument(argument);
                    }
                }
            }
        }

        /// <summary>
        /// Finds every position of every known keyword in a lowercased copy of the line. Where two
        /// keywords start at the same position, only the longer one keeps it. The result is sorted
        /// by first position for ParseArguments to slice on.
        /// </summary>
        private List<KeyValuePair<string, List<int>>> GetArgIndices(string fullArgs)
        {
            Dictionary<string, List<int>> result = new Dictionary<string, List<int>>();

            Dictionary<int, List<string>> notIndividualKeyWordList = new Dictionary<int, List<string>>();

            List<KeyValuePair<string, List<int>>> sorted;

            if (fullArgs != null)
            {
                // Keywords must stay lowercase, because they are matched against a lowercased
                // copy. Flag keywords carry no "=". A flag that is a prefix of another flag, such
                // as /runbeforeskiporkill and /runbeforeskiporkilluninstall, matches at the same
                // spot, and the loops below resolve that overlap.
                List<string> cmdLineArguments = new List<string>()
                {
                    "/mainfile=", "/mainarg=",
                    "/precommand=", "/precommandarg=", "/precommanduninstall=", "/precommandarguninstall=",
                    "/runbeforeskiporkill", "/runbeforeskiporkilluninstall", "/abortonprescriptfail",
                    "/abortonprescriptfailuninstall", "/recommendedprescriptpath=", "/recommendedprescriptargument=",
                    "/recommendedprescriptabortonfail", "/requiredprescriptpath=", "/requiredprescriptargument=",
                    "/requiredprescriptabortonfail", "/postcommand=", "/postcommandarg=", "/postcommanduninstall=",
                    "/postcommandarguninstall=", "/recommendedpostscriptpath=", "/recommendedpostscriptargument=",
                    "/requiredpostscriptpath=", "/requiredpostscriptargument=",
                    "/killprocesslist=", "/skipprocesslist=", "/shortcutfilename=",
                    "/registry=", "/service=", "/task=",
                    "/loggingswitch", "/prefixinstalllog", "/loggingpath=", "/failedinstalllogfolder=",
                    "/additionalarg=", "/transformfile=", "/logretentiondays=",
                    "/blockingprocesspolicy=", "/usernotificationtimeout=", "/timeoutusemaxruntime",
                    "/displaycompanylogo", "/notificationpolicy=",
                    "/deferpolicy=", "/deferpolicydefaultaction=", "/defercount=", "/deferuntil=",
                    "/applicationname=", "/applicationid=", "/organizationname=", "/preventconflictingprocessrestart",
                    "/focusassistpolicy=",
                    "/updateid=",
                    "/sdptitle=",
                    "/msiinstallationtimeout="
                };

                foreach (string arg in cmdLineArguments)
                {
                    // Searching the lowercased copy makes matching case-insensitive. Only keywords
                    // found at least once get an entry, so every list in result is non-empty.
                    List<int> indexes = GetIndexes(fullArgs.ToLower(System.Globalization.CultureInfo.InvariantCulture), arg);
                    if (indexes.Any())
                    {
                        result.Add(arg, indexes);
                    }
                }

                // Collects, for each start index claimed by more than one keyword, the names of
                // all keywords claiming it. Each name is recorded once per index.
                foreach (KeyValuePair<string, List<int>> argumentIndexesPair in result)
                {
                    foreach (int argumentStartIndex in argumentIndexesPair.Value)
                    {
                        // FirstOrDefault returns the default pair, with a null key and a null
                        // list, when no other keyword shares this index. The Equals test below
                        // detects that case.
                        var KeyValuePairConditionCheckWhenMoreArgumentNameAtSameIndex = result.FirstOrDefault(arg => arg.Value.Contains(argumentStartIndex) && (arg.Key ?? "") != (argumentIndexesPair.Key ?? ""));
                        if (!KeyValuePairConditionCheckWhenMoreArgumentNameAtSameIndex.Equals(default(KeyValuePair<string, List<int>>)))
                        {
                            if (notIndividualKeyWordList.ContainsKey(argumentStartIndex))
                            {
                                if (!notIndividualKeyWordList[argumentStartIndex].Contains(argumentIndexesPair.Key))
                                {
                                    notIndividualKeyWordList[argumentStartIndex].Add(argumentIndexesPair.Key);
                                }
                                if (!notIndividualKeyWordList[argumentStartIndex].Contains(KeyValuePairConditionCheckWhenMoreArgumentNameAtSameIndex.Key))
                                {
                                    notIndividualKeyWordList[argumentStartIndex].Add(KeyValuePairConditionCheckWhenMoreArgumentNameAtSameIndex.Key);
                                }
                            }
                            else
                            {
                                notIndividualKeyWordList.Add(argumentStartIndex, new List<string>() { argumentIndexesPair.Key, KeyValuePairConditionCheckWhenMoreArgumentNameAtSameIndex.Key });
                            }
                        }
                    }
                }

                // Each shared index is given to the longest keyword by removing it from the
                // shortest one's list.
                foreach (var wrongKeyWordPair in notIndividualKeyWordList)
                {
                    // Sorting by length descending and then taking Last picks the shortest name.
                    // For "/RunBeforeSkipOrKillUninstall" at 0, both flags claim 0, so
                    // /runbeforeskiporkill loses that index and the uninstall flag keeps it.
                    string lastArgumentName = wrongKeyWordPair.Value.OrderByDescending(s => s.Length).Last();
                    // When that was the shorter keyword's only hit, its whole entry is dropped, so
                    // the sort below never sees an empty list.
                    if (result[lastArgumentName].Count == 1)
                    {
                        result.Remove(lastArgumentName);
                    }
                    else
                    {
                        result[lastArgumentName].Remove(wrongKeyWordPair.Key);
                    }
                }
            }

            // Ordering by first position lets ParseArguments use the next pair's first index to
            // end the current keyword's last slice. A null fullArgs yields an empty list.
            sorted = result.OrderBy(tPair => tPair.Value[0]).ToList();

            return sorted;
        }

        /// <summary>
        /// Returns every start position, overlaps included, by resuming one character past each
        /// hit. For "/a=1 /a=2" and "/a=" the result is 0 and 5. It returns an empty list when
        /// there is no hit.
        /// </summary>
        private List<int> GetIndexes(string searchWithinThis, string searchForThis)
        {
            var indexes = new List<int>();
            var hit = searchWithinThis.IndexOf(searchForThis);
            while (hit != -1)
            {
                indexes.Add(hit);
                hit = searchWithinThis.IndexOf(searchForThis, hit + 1);
            }
            return indexes;
        }

        /// <summary>
        /// Strips outer quotes, tests the lowercase copy against keyword prefixes in a fixed order,
        /// and takes the value from the original text so its case is kept. The first matching
        /// branch wins, and unmatched text is ignored. A repeated keyword overwrites the earlier
        /// value, except /registry=, /service= and /task=, which each append an action.
        /// </summary>
        private void SetArgument(string argument)
        {
            argument = GetUnquotedArgument(ref argument);
            string lowerCaseArgument = argument.ToLower();

            if (lowerCaseArgument.StartsWith("/mainfile="))
            {
                MainFile = argument.Substring("/mainfile=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/mainarg="))
            {
                MainArg = argument.Substring("/mainarg=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/precommand="))
            {
                PreCommand = argument.Substring("/precommand=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/precommandarg="))
            {
                PreCommandArgument = argument.Substring("/precommandarg=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/precommanduninstall="))
            {
                PreCommandUninstall = argument.Substring("/precommanduninstall=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/precommandarguninstall="))
            {
                PreCommandArgumentUninstall = argument.Substring("/precommandarguninstall=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/runbeforeskiporkill") &&
                     !lowerCaseArgument.StartsWith("/runbeforeskiporkilluninstall"))
            {
                RunBeforeSkipOrKill = true;
            }
            else if (lowerCaseArgument.StartsWith("/runbeforeskiporkilluninstall"))
            {
                RunBeforeSkipOrKillUninstall = true;
            }
            else if (lowerCaseArgument.StartsWith("/abortonprescriptfail") &&
                     !lowerCaseArgument.StartsWith("/abortonprescriptfailuninstall"))
            {
                AbortOnPreScriptFail = true;
            }
            else if (lowerCaseArgument.StartsWith("/abortonprescriptfailuninstall"))
            {
                AbortOnPreScriptFailUninstall = true;
            }
            else if (lowerCaseArgument.StartsWith("/recommendedprescriptpath="))
            {
                RecommendedPreScriptPath = argument.Substring("/recommendedprescriptpath=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/recommendedprescriptargument="))
            {
                RecommendedPreScriptArgument = argument.Substring("/recommendedprescriptargument=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/recommendedprescriptabortonfail"))
            {
                RecommendedPreScriptAbortOnFail = true;
            }
            else if (lowerCaseArgument.StartsWith("/requiredprescriptpath="))
            {
                RequiredPreScriptPath = argument.Substring("/requiredprescriptpath=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/requiredprescriptargument="))
            {
                RequiredPreScriptArgument = argument.Substring("/requiredprescriptargument=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/requiredprescriptabortonfail"))
            {
                RequiredPreScriptAbortOnFail = true;
            }
            else if (lowerCaseArgument.StartsWith("/postcommand="))
            {
                PostCommand = argument.Substring("/postcommand=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/postcommandarg="))
            {
                PostCommandArgument = argument.Substring("/postcommandarg=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/postcommanduninstall="))
            {
                PostCommandUninstall = argument.Substring("/postcommanduninstall=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/postcommandarguninstall="))
            {
                PostCommandArgumentUninstall = argument.Substring("/postcommandarguninstall=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/recommendedpostscriptpath="))
            {
                RecommendedPostScriptPath = argument.Substring("/recommendedpostscriptpath=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/recommendedpostscriptargument="))
            {
                RecommendedPostScriptArgument = argument.Substring("/recommendedpostscriptargument=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/requiredpostscriptpath="))
            {
                RequiredPostScriptPath = argument.Substring("/requiredpostscriptpath=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/requiredpostscriptargument="))
            {
                RequiredPostScriptArgument = argument.Substring("/requiredpostscriptargument=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/killprocesslist="))
            {
                KillProcessList = argument.Substring("/killprocesslist=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/skipprocesslist="))
            {
                SkipProcessList = argument.Substring("/skipprocesslist=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/shortcutfilename="))
            {
                ShortcutFileName = argument.Substring("/shortcutfilename=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/registry="))
            {
                // Each action type parses its own value text. Every token adds a new entry, so
                // repeated tokens give repeated actions.
                SelfUpdaterActions.Add(new RegistryAction(argument.Substring("/registry=".Length)));
            }
            else if (lowerCaseArgument.StartsWith("/service="))
            {
                SelfUpdaterActions.Add(new ServiceAction(argument.Substring("/service=".Length)));
            }
            else if (lowerCaseArgument.StartsWith("/task="))
            {
                SelfUpdaterActions.Add(new TaskAction(argument.Substring("/task=".Length)));
            }
            else if (lowerCaseArgument.StartsWith("/loggingswitch"))
            {
                // The keyword is matched without "=", but the value is cut after the length of
                // "/loggingswitch=". The form GetCommandLine writes, /LoggingSwitch=value,
                // therefore yields just the value.
                LoggingSwitch = argument.Substring("/loggingswitch=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/prefixinstalllog"))
            {
                PrefixInstallLog = true;
            }
            else if (lowerCaseArgument.StartsWith("/loggingpath="))
            {
                LoggingPath = argument.Substring("/loggingpath=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/failedinstalllogfolder="))
            {
                FailedInstallLogFolder = argument.Substring("/failedinstalllogfolder=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/additionalarg="))
            {
                AdditionalArg = argument.Substring("/additionalarg=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/transformfile="))
            {
                TransformFile = argument.Substring("/transformfile=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/logretentiondays="))
            {
                // int.Parse throws on text that is not an integer, and that exception leaves
                // SetArgument, the loop and the constructor.
                LogRetentionDays = int.Parse(argument.Substring("/logretentiondays=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/blockingprocesspolicy="))
            {
                // Enum.Parse here is case-sensitive and throws on unknown names. GetCommandLine
                // writes enum values with ToString, and those names parse back.
                BlockingProcessPolicy = (ScriptRunnerEnums.BlockingProcessMgmtPolicy)Enum.Parse(typeof(ScriptRunnerEnums.BlockingProcessMgmtPolicy), argument.Substring("/blockingprocesspolicy=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/usernotificationtimeout="))
            {
                UserNotificationTimeOut = Int32.Parse(argument.Substring("/usernotificationtimeout=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/timeoutusemaxruntime"))
            {
                TimeOutUseMaxRuntime = true;
            }
            else if (lowerCaseArgument.StartsWith("/displaycompanylogo"))
            {
                PreventConflictingProcessRestart = true;
            }
            else if (lowerCaseArgument.StartsWith("/notificationpolicy="))
            {
                NotificationPolicy = (ScriptRunnerEnums.NotificationPolicy)Enum.Parse(typeof(ScriptRunnerEnums.NotificationPolicy), argument.Substring("/notificationpolicy=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/deferpolicy="))
            {
                DeferPolicy = (ScriptRunnerEnums.DeferPolicy)Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicy), argument.Substring("/deferpolicy=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/deferpolicydefaultaction="))
            {
                DeferPolicyDefaultAction = (ScriptRunnerEnums.DeferPolicyDefaultAction)Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicyDefaultAction), argument.Substring("/deferpolicydefaultaction=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/defercount="))
            {
                DeferCount = Int32.Parse(argument.Substring("/defercount=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/deferuntil="))
            {
                DeferUntil = Int32.Parse(argument.Substring("/deferuntil=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/applicationname="))
            {
                ApplicationName = argument.Substring("/applicationname=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/applicationid="))
            {
                // The Guid constructor throws on malformed text, just as Guid.Parse does for
                // UpdateID.
                ApplicationID = new Guid(argument.Substring("/applicationid=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/organizationname="))
            {
                OrganizationName = argument.Substring("/organizationname=".Length);
            }
            else if (lowerCaseArgument.StartsWith("/preventconflictingprocessrestart"))
            {
                PreventConflictingProcessRestart = true;
            }
            else if (lowerCaseArgument.StartsWith("/focusassistpolicy="))
            {
                FocusAssistPolicy = (ScriptRunnerEnums.FocusAssistPolicy)Enum.Parse(typeof(ScriptRunnerEnums.FocusAssistPolicy), argument.Substring("/focusassistpolicy=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/updateid="))
            {
                // The mixed-case literals in this branch and the next two have the same length as
                // the lowercase keywords, so the value is cut at the same place.
                UpdateID = Guid.Parse(argument.Substring("/UpdateID=".Length));
            }
            else if (lowerCaseArgument.StartsWith("/sdptitle="))
            {
                SdpTitle = argument.Substring("/SdpTitle=".Length);
            }
            else if(lowerCaseArgument.StartsWith("/msiinstallationtimeout="))
            {
                MsiInstallationTimeout = int.Parse(argument.Substring("/MsiInstallationTimeout=".Length));
            }
        }

        /// <summary>
        /// Chooses logging settings by main-file extension, ignoring case, and only when the
        /// pattern enables logging. For other extensions, or with logging off, all four logging
        /// properties keep their previous values.
        /// </summary>
        public void SetLoggingSwitch(ref Package package)
        {
            // EXE installers get logging only when the pattern supplies its own switch text,
            // because there is no generic EXE switch to fall back on.
            if (MainFile.ToLower().EndsWith(".exe"))
            {
                if (package.MatchingSearchPattern.EnableLogging)
                {
                    if (!string.IsNullOrEmpty(package.MatchingSearchPattern.LoggingSwitch))
                    {
                        LoggingSwitch = package.MatchingSearchPattern.LoggingSwitch;
                        PrefixInstallLog = package.MatchingSearchPattern.PrefixInstallLog;
                        LoggingPath = package.MatchingSearchPattern.LoggingFolder;
                        FailedInstallLogFolder = package.MatchingSearchPattern.FailedInstallLogFolder;
                        return;
                    }
                }
            }
            else if (MainFile.ToLower().EndsWith(".msi") || MainFile.ToLower().EndsWith(".msp"))
            {
                if (package.MatchingSearchPattern.EnableLogging)
                {
                    // MSI and MSP files always get one of the two fixed switches, chosen by the
                    // pattern's VerboseLogging flag.
                    LoggingSwitch = package.MatchingSearchPattern.VerboseLogging ? VerboseLoggingSwitch : NonVerboseLoggingSwitch;
                    PrefixInstallLog = package.MatchingSearchPattern.PrefixInstallLog;
                    LoggingPath = package.MatchingSearchPattern.LoggingFolder;
                    FailedInstallLogFolder = package.MatchingSearchPattern.FailedInstallLogFolder;
                }
            }
        }

        /// <summary>
        /// Trims the text and removes one pair of enclosing double quotes, so "  \"C:\\a b.exe\" "
        /// becomes C:\a b.exe. Inner quotes and unbalanced quotes stay. Through ref, the caller's
        /// variable is left holding the trimmed text.
        /// </summary>
        public static string GetUnquotedArgument(ref string arg)
        {
            arg = arg.Trim();

            bool isValidMainFileArgument = !string.IsNullOrWhiteSpace(arg) && arg.StartsWith("\"") && arg.EndsWith("\"");
            if (isValidMainFileArgument)
            {
                return arg.Substring(1, arg.Length - 2);
            }

            return arg;
        }

        /// <summary>
        /// Builds "/Name=value" tokens in a fixed order: main file, script settings, blocking
        /// policy, process lists, self-updater actions, logging, transform, title, update id and
        /// MSI timeout. Each token is prefixed with the separator, and tokens containing a space
        /// are quoted. The names lowercase to the GetArgIndices keywords, so a space-separated
        /// result parses back through the string constructor.
        /// </summary>
        public string GetCommandLine(string separator = " ")
        {
            string argument = string.Empty;

            // MainFile gets an empty separator so the line does not start with one.
            if (!string.IsNullOrWhiteSpace(MainFile))
            {
                argument += GetFormattedArgument(MainFile, "MainFile", string.Empty);
            }
            if (!string.IsNullOrWhiteSpace(MainArg))
            {
                argument += GetFormattedArgument(MainArg, "MainArg", separator);
            }
            if (!string.IsNullOrEmpty(AdditionalArg))
            {
                argument += GetFormattedArgument(AdditionalArg, "AdditionalArg", separator);
            }

            // Script arguments and flags are written only when their script name is set, so they
            // are silently left out when it is not.
            if (!string.IsNullOrWhiteSpace(PreCommand))
            {
                argument += GetFormattedArgument(PreCommand, "PreCommand", separator);
                if (!string.IsNullOrEmpty(PreCommandArgument))
                {
                    argument += GetFormattedArgument(PreCommandArgument, "PreCommandArg", separator);
                }
                if (RunBeforeSkipOrKill)
                {
                    argument += separator + "/RunBeforeSkipOrKill";
                }
                if (AbortOnPreScriptFail)
                {
                    argument += separator + "/AbortOnPreScriptFail";
                }
            }
            if (!string.IsNullOrWhiteSpace(PreCommandUninstall))
            {
                argument += GetFormattedArgument(PreCommandUninstall, "PreCommandUninstall", separator);
                if (!string.IsNullOrEmpty(PreCommandArgumentUninstall))
                {
                    argument += GetFormattedArgument(PreCommandArgumentUninstall, "PreCommandArgUninstall", separator);
                }
                if (RunBeforeSkipOrKillUninstall)
                {
                    argument += separator + "/RunBeforeSkipOrKillUninstall";
                }
                if (AbortOnPreScriptFailUninstall)
                {
                    argument += separator + "/AbortOnPreScriptFailUninstall";
                }
            }

            // Recommended and required script paths are tested with IsNullOrEmpty, while the pre-
            // and post-command names above use IsNullOrWhiteSpace.
            if (!string.IsNullOrEmpty(RecommendedPreScriptPath))
            {
                argument += GetFormattedArgument(RecommendedPreScriptPath, "RecommendedPreScriptPath", separator);
                if (!string.IsNullOrEmpty(RecommendedPreScriptArgument))
                {
                    argument += GetFormattedArgument(RecommendedPreScriptArgument, "RecommendedPreScriptArgument", separator);
                }
                if (RecommendedPreScriptAbortOnFail)
                {
                    argument += separator + "/RecommendedPreScriptAbortOnFail";
                }
            }
            if (!string.IsNullOrEmpty(RequiredPreScriptPath))
            {
                argument += GetFormattedArgument(RequiredPreScriptPath, "RequiredPreScriptPath", separator);
                if (!string.IsNullOrEmpty(RequiredPreScriptArgument))
                {
                    argument += GetFormattedArgument(RequiredPreScriptArgument, "RequiredPreScriptArgument", separator);
                }
                if (RequiredPreScriptAbortOnFail)
                {
                    argument += separator + "/RequiredPreScriptAbortOnFail";
                }
            }

            if (!string.IsNullOrWhiteSpace(PostCommand))
            {
                argument += GetFormattedArgument(PostCommand, "PostCommand", separator);
                if (!string.IsNullOrEmpty(PostCommandArgument))
                {
                    argument += GetFormattedArgument(PostCommandArgument, "PostCommandArg", separator);
                }
            }
            if (!string.IsNullOrWhiteSpace(PostCommandUninstall))
            {
                argument += GetFormattedArgument(PostCommandUninstall, "PostCommandUninstall", separator);
                if (!string.IsNullOrEmpty(PostCommandArgumentUninstall))
                {
                    argument += GetFormattedArgument(PostCommandArgumentUninstall, "PostCommandArgUninstall", separator);
                }
            }
            if (!string.IsNullOrEmpty(RecommendedPostScriptPath))
            {
                argument += GetFormattedArgument(RecommendedPostScriptPath, "RecommendedPostScriptPath", separator);
                if (!string.IsNullOrEmpty(RecommendedPostScriptArgument))
                {
                    argument += GetFormattedArgument(RecommendedPostScriptArgument, "RecommendedPostScriptArgument", separator);
                }
            }
            if (!string.IsNullOrEmpty(RequiredPostScriptPath))
            {
                argument += GetFormattedArgument(RequiredPostScriptPath, "RequiredPostScriptPath", separator);
                if (!string.IsNullOrEmpty(RequiredPostScriptArgument))
                {
                    argument += GetFormattedArgument(RequiredPostScriptArgument, "RequiredPostScriptArgument", separator);
                }
            }

            // For Notify with AllowDefer and Count, the output reads
            // /BlockingProcessPolicy=Notify, then the timeout or /TimeoutUseMaxRuntime, the
            // optional restart flag, NotificationPolicy, FocusAssistPolicy, DeferPolicy,
            // DeferPolicyDefaultAction, DeferCount, the optional OrganizationName, and finally
            // ApplicationName and ApplicationID.
            if (BlockingProcessPolicy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                argument += GetFormattedArgument(BlockingProcessPolicy.ToString(), "BlockingProcessPolicy", separator);
                if (BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify)
                {
                    if (TimeOutUseMaxRuntime == true)
                    {
                        argument += separator + "/TimeoutUseMaxRuntime";
                    }
                    else
                    {
                        argument += GetFormattedArgument(UserNotificationTimeOut.ToString(), "UserNotificationTimeout", separator); 
                    }
                    if (PreventConflictingProcessRestart)
                    {
                        argument += separator + "/PreventConflictingProcessRestart";
                    }
                    // NotificationPolicy and FocusAssistPolicy are written under Notify even when
                    // they still hold their enum default.
                    argument += GetFormattedArgument(NotificationPolicy.ToString(), "NotificationPolicy", separator);
                    argument += GetFormattedArgument(FocusAssistPolicy.ToString(), "FocusAssistPolicy", separator);
                    if (NotificationPolicy == ScriptRunnerEnums.NotificationPolicy.AllowDefer)
                    {
                        argument += GetFormattedArgument(DeferPolicy.ToString(), "DeferPolicy", separator);
                        argument += GetFormattedArgument(DeferPolicyDefaultAction.ToString(), "DeferPolicyDefaultAction", separator);
                        // Only the value matching the defer policy is written: DeferCount for
                        // Count and DeferUntil for Deadline. Any other defer policy writes
                        // neither.
                        if (DeferPolicy == ScriptRunnerEnums.DeferPolicy.Count)
                        {
                            argument += GetFormattedArgument(DeferCount.ToString(), "DeferCount", separator);
                        }
                        if (DeferPolicy == ScriptRunnerEnums.DeferPolicy.Deadline)
                        {
                            argument += GetFormattedArgument(DeferUntil.ToString(), "DeferUntil", separator);
                        }
                    }
                    if (!string.IsNullOrWhiteSpace(OrganizationName))
                    {
                        argument += GetFormattedArgument(OrganizationName, "OrganizationName", separator);
                    }
                    // ApplicationName is written even when empty. GetFormattedArgument then yields
                    // a bare "/ApplicationName=".
                    argument += GetFormattedArgument(ApplicationName, "ApplicationName", separator);
                    argument += GetFormattedArgument(ApplicationID.ToString(), "ApplicationID", separator);
                }
                else if (BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Kill && PreventConflictingProcessRestart)
                {
                    // Under Kill, only the restart flag is written; the
                    // notification and application fields stay out.
                    argument += separator + "/PreventConflictingProcessRestart";
                }
            }

            if (!string.IsNullOrWhiteSpace(KillProcessList))
            {
                argument += GetFormattedArgument(KillProcessList, "KillProcessList", separator);
            }
            if (!string.IsNullOrWhiteSpace(SkipProcessList))
            {
                argument += GetFormattedArgument(SkipProcessList, "SkipProcessList", separator);
            }
            if (!string.IsNullOrWhiteSpace(ShortcutFileName))
            {
                argument += GetFormattedArgument(ShortcutFileName, "ShortcutFileName", separator);
            }

            // Adds one separator, then each action followed by a separator, then trims trailing
            // separator characters. With " ", TrimEnd also removes trailing spaces from the last
            // action's text. An empty separator string would throw at separator[0].
            if (SelfUpdaterActions.Count > 0)
            {
                argument += separator;
                foreach (var action in SelfUpdaterActions)
                {
                    argument += action.GetCommandLineFormattedAction() + separator;
                }
                argument = argument.TrimEnd(separator[0]);
            }

            if (!string.IsNullOrEmpty(LoggingSwitch))
            {
                argument += GetFormattedArgument(LoggingSwitch, "LoggingSwitch", separator);
            }
            if (PrefixInstallLog)
            {
                argument += separator + "/PrefixInstallLog";
            }
            if (!string.IsNullOrEmpty(LoggingPath))
            {
                argument += GetFormattedArgument(LoggingPath, "LoggingPath", separator);
            }
            if (!string.IsNullOrEmpty(FailedInstallLogFolder))
            {
                argument += GetFormattedArgument(FailedInstallLogFolder, "FailedInstallLogFolder", separator);
            }
            if (!string.IsNullOrEmpty(TransformFile))
            {
                argument += GetFormattedArgument(TransformFile, "TransformFile", separator);
            }
            // LogRetentionDays always has text, so this test depends on LoggingPath alone.
            if (!string.IsNullOrEmpty(LogRetentionDays.ToString()) && !string.IsNullOrEmpty(LoggingPath))
            {
                argument += GetFormattedArgument(LogRetentionDays.ToString(), "LogRetentionDays", separator);
            }

            if (!string.IsNullOrEmpty(SdpTitle))
            {
                argument += GetFormattedArgument(SdpTitle, "SdpTitle", separator);
            }

            if (UpdateID != Guid.Empty)
            {
                argument += GetFormattedArgument(UpdateID.ToString(), "UpdateID", separator);
            }
            
            // default here is 0 for int, so a timeout of 0 is never written.
            if(MsiInstallationTimeout != default)
            {
                argument += GetFormattedArgument(MsiInstallationTimeout.ToString(), "MsiInstallationTimeout", separator);
            }
            return argument;
        }

        /// <summary>
        /// Quotes the whole token when the value contains a space. ("C:\\a b", "LoggingPath", " ")
        /// gives " \"/LoggingPath=C:\\a b\"", and ("x", "MainArg", " ") gives " /MainArg=x". A
        /// value with quotes of its own is not escaped.
        /// </summary>
        public static string GetFormattedArgument(string arg, string argName, string separator)
        {
            if (!arg.Contains(" "))
            {
                return separator + "/" + argName + "=" + arg;
            }
            else
            {
                return separator + "\"/" + argName + "=" + arg + "\"";
            }
        }

        /// <summary>
        /// Produces the same tokens separated by CommandLineSeparator instead of a space.
        /// IsArgumentChanged always searches for space-prefixed tokens, so it is meant for the
        /// space-separated form.
        /// </summary>
        public string GetDelimitedCommandLine()
        {
            return GetCommandLine(CommandLineSeparator.ToString());
        }

        /// <summary>
        /// Maps a script position to its stored file name. Positions with no case here get an empty
        /// string.
        /// </summary>
        public string GetScriptName(Enums.PrePostScriptType position)
        {
            switch (position)
            {
                case Enums.PrePostScriptType.PreCommand: return PreCommand;
                case Enums.PrePostScriptType.PostCommand: return PostCommand;
                case Enums.PrePostScriptType.PreCommandUninstall: return PreCommandUninstall;
                case Enums.PrePostScriptType.PostCommandUninstall: return PostCommandUninstall;
                case Enums.PrePostScriptType.RecommendedPreCommand: return RecommendedPreScriptPath;
                case Enums.PrePostScriptType.RecommendedPostCommand: return RecommendedPostScriptPath;
                case Enums.PrePostScriptType.RequiredPreCommand: return RequiredPreScriptPath;
                case Enums.PrePostScriptType.RequiredPostCommand: return RequiredPostScriptPath;
                default: return String.Empty;
            }
        }

        /// <summary>
        /// Returns true at the first difference found, checking in this order: argument text
        /// against actualStringCommandLine, then Winget-only application id and added or changed
        /// file names, then blocking policy, boolean flags, removed file names and self-updater
        /// actions. MainFile, MainArg's file name and the script file names for non-Winget products
        /// are not checked for addition here; NeedImpossibleRevision covers those file names.
        /// </summary>
        public static bool NeedRevision(ref CustomActionArguments newCommandLine, ref CustomActionArguments actualCommandLine, ref string actualStringCommandLine, Enums.ProductType productType = Enums.ProductType.SdpApplication, VelverenLogger? logger = null)
        {
            var _newCL = newCommandLine;
            var _actualCL = actualCommandLine;
            var _actualStringCL = actualStringCommandLine;
            // Each local helper copies a property into a local, passes the local by ref, and then
            // writes it back, because properties cannot be passed by ref. The captured copies
            // refer to the same instances as the ref parameters.
            bool isArgumentChangedMainArg()
            {
                var tempArgValue = _newCL.MainArg;
                var argName = "MainArg";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                _newCL.MainArg = tempArgValue;
                return result;
            }

            bool isArgumentChangedAdditionalArg()
            {
                var tempAdditionalArg = _newCL.AdditionalArg;
                var argName = "AdditionalArg";
                var result = IsArgumentChanged(ref tempAdditionalArg, ref argName, ref _actualStringCL, logger);
                _newCL.AdditionalArg = tempAdditionalArg;
                return result;
            }

            bool isArgumentChangedPreCommandArgument()
            {
                var tempPreCommandArgument = _newCL.PreCommandArgument;
                var argName = "PreCommandArg";
                var result = IsArgumentChanged(ref tempPreCommandArgument, ref argName, ref _actualStringCL, logger);
                _newCL.PreCommandArgument = tempPreCommandArgument;
                return result;
            }

            bool isArgumentChangedPreCommandArgumentUninstall()
            {
                var tempPreCommandArgumentUninstall = _newCL.PreCommandArgumentUninstall;
                var argName = "PreCommandArgUninstall";
                var result = IsArgumentChanged(ref tempPreCommandArgumentUninstall, ref argName, ref _actualStringCL, logger);
                _newCL.PreCommandArgumentUninstall = tempPreCommandArgumentUninstall;
                return result;
            }

            bool isArgumentChangedPostCommandArgument()
            {
                var tempPostCommandArgument = _newCL.PostCommandArgument;
                var argName = "PostCommandArg";
                var result = IsArgumentChanged(ref tempPostCommandArgument, ref argName, ref _actualStringCL, logger);
                _newCL.PostCommandArgument = tempPostCommandArgument;
                return result;
            }

            bool isArgumentChangedPostCommandArgumentUninstall()
            {
                var tempPostCommandArgumentUninstall = _newCL.PostCommandArgumentUninstall;
                var argName = "PostCommandArgUninstall";
                var result = IsArgumentChanged(ref tempPostCommandArgumentUninstall, ref argName, ref _actualStringCL, logger);
                _newCL.PostCommandArgumentUninstall = tempPostCommandArgumentUninstall;
                return result;
            }

            bool isArgumentChangedRecommendedPreScriptArgument()
            {
                var tempArgValue = _newCL.RecommendedPreScriptArgument;
                var argName = "RecommendedPreScriptArgument";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                _newCL.RecommendedPreScriptArgument = tempArgValue;
                return result;
            }

            bool isArgumentChangedRequiredPreScriptArgument()
            {
                var tempArgValue = _newCL.RequiredPreScriptArgument;
                var argName = "RequiredPreScriptArgument";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                _newCL.RequiredPreScriptArgument = tempArgValue;
                return result;
            }

            bool isArgumentChangedRecommendedPostScriptArgument()
            {
                var tempArgValue = _newCL.RecommendedPostScriptArgument;
                var argName = "RecommendedPostScriptArgument";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                _newCL.RecommendedPostScriptArgument = tempArgValue;
                return result;
            }

            bool isArgumentChangedRequiredPostScriptArgument()
            {
                var tempArgValue = _newCL.RequiredPostScriptArgument;
                var argName = "RequiredPostScriptArgument";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                _newCL.RequiredPostScriptArgument = tempArgValue;
                return result;
            }

            bool isArgumentChangedShortcutFileName()
            {
                var tempArgValue = _newCL.ShortcutFileName;
                var argName = "ShortcutFileName";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                _newCL.ShortcutFileName = tempArgValue;
                return result;
            }

            bool isArgumentChangedLoggingSwitch()
            {
                var tempArgValue = _newCL.LoggingSwitch;
                var argName = "LoggingSwitch";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                _newCL.LoggingSwitch = tempArgValue;
                return result;
            }

            bool isArgumentChangedLoggingPath()
            {
                var tempArgValue = _newCL.LoggingPath;
                var argName = "LoggingPath";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                _newCL.LoggingPath = tempArgValue;
                return result;
            }

            bool isArgumentChangedFailedInstallLogFolder()
            {
                var tempArgValue = _newCL.FailedInstallLogFolder;
                var argName = "FailedInstallLogFolder";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                _newCL.FailedInstallLogFolder = tempArgValue;
                return result;
            }

            bool isArgumentChangedApplicationId()
            {
                // ApplicationID is compared as its ToString text and, being a Guid, is not written
                // back.
                var tempArgValue = _newCL.ApplicationID.ToString();
                var argName = "ApplicationID";
                var result = IsArgumentChanged(ref tempArgValue, ref argName, ref _actualStringCL, logger);
                return result;
            }

            // The added-or-changed helpers and the removed helpers below use the same new and old
            // pairs. Together they cover all three outcomes for each of the nine file names.
            bool isFilenameAddedOrChangedPreCommand()
            {
                var newFilename = _newCL.PreCommand;
                var oldFilename = _actualCL.PreCommand;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newCL.PreCommand = newFilename;
                _actualCL.PreCommand = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedPreCommandUnintall()
            {
                var newFilename = _newCL.PreCommandUninstall;
                var oldFilename = _actualCL.PreCommandUninstall;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newCL.PreCommandUninstall = newFilename;
                _actualCL.PreCommandUninstall = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedPostCommand()
            {
                var newFilename = _newCL.PostCommand;
                var oldFilename = _actualCL.PostCommand;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newCL.PostCommand = newFilename;
                _actualCL.PostCommand = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedPostCommandUnintall()
            {
                var newFilename = _newCL.PostCommandUninstall;
                var oldFilename = _actualCL.PostCommandUninstall;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newCL.PostCommandUninstall = newFilename;
                _actualCL.PostCommandUninstall = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedRecommendedPreScriptPath()
            {
                var newFilename = _newCL.RecommendedPreScriptPath;
                var oldFilename = _actualCL.RecommendedPreScriptPath;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newCL.RecommendedPreScriptPath = newFilename;
                _actualCL.RecommendedPreScriptPath = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedRecommendedPostScriptPath()
            {
                var newFilename = _newCL.RecommendedPostScriptPath;
                var oldFilename = _actualCL.RecommendedPostScriptPath;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newCL.RecommendedPostScriptPath = newFilename;
                _actualCL.RecommendedPostScriptPath = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedRequiredPreScriptPath()
            {
                var newFilename = _newCL.RequiredPreScriptPath;
                var oldFilename = _actualCL.RequiredPreScriptPath;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newCL.RequiredPreScriptPath = newFilename;
                _actualCL.RequiredPreScriptPath = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedRequiredPostScriptPath()
            {
                var newFilename = _newCL.RequiredPostScriptPath;
                var oldFilename = _actualCL.RequiredPostScriptPath;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newCL.RequiredPostScriptPath = newFilename;
                _actualCL.RequiredPostScriptPath = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedTransformFile()
            {
                var newFilename = _newCL.TransformFile;
                var oldFilename = _actualCL.TransformFile;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newCL.TransformFile = newFilename;
                _actualCL.TransformFile = oldFilename;
                return result;
            }

            bool isFilenameRemovedPreCommand()
            {
                var newFilename = _newCL.PreCommand;
                var oldFilename = _actualCL.PreCommand;
                var result = IsFilenameRemoved(ref newFilename, ref oldFilename, logger);
                _newCL.PreCommand = newFilename;
                _actualCL.PreCommand = oldFilename;
                return result;
            }

            bool isFilenameRemovedPreCommandUAnintall()
            {
                var newFilename = _newCL.PreCommandUninstall;
                var oldFilename = _actualCL.PreCommandUninstall;
                var result = IsFilenameRemoved(ref newFilename, ref oldFilename, logger);
                _newCL.PreCommandUninstall = newFilename;
                _actualCL.PreCommandUninstall = oldFilename;
                return result;
            }

            bool isFilenameRemovedPostCommand()
            {
                var newFilename = _newCL.PostCommand;
                var oldFilename = _actualCL.PostCommand;
                var result = IsFilenameRemoved(ref newFilename, ref oldFilename, logger);
                _newCL.PostCommand = newFilename;
                _actualCL.PostCommand = oldFilename;
                return result;
            }

            bool isFilenameRemovedPostCommandUninstall()
            {
                var newFilename = _newCL.PostCommandUninstall;
                var oldFilename = _actualCL.PostCommandUninstall;
                var result = IsFilenameRemoved(ref newFilename, ref oldFilename, logger);
                _newCL.PostCommandUninstall = newFilename;
                _actualCL.PostCommandUninstall = oldFilename;
                return result;
            }

            bool isFilenameRemovedRecommendedPreScriptPath()
            {
                var newFilename = _newCL.RecommendedPreScriptPath;
                var oldFilename = _actualCL.RecommendedPreScriptPath;
                var result = IsFilenameRemoved(ref newFilename, ref oldFilename, logger);
                _newCL.RecommendedPreScriptPath = newFilename;
                _actualCL.RecommendedPreScriptPath = oldFilename;
                return result;
            }

            bool isFilenameRemovedRecommendedPostScriptPath()
            {
                var newFilename = _newCL.RecommendedPostScriptPath;
                var oldFilename = _actualCL.RecommendedPostScriptPath;
                var result = IsFilenameRemoved(ref newFilename, ref oldFilename, logger);
                _newCL.RecommendedPostScriptPath = newFilename;
                _actualCL.RecommendedPostScriptPath = oldFilename;
                return result;
            }

            bool isFilenameRemovedRequiredPreScriptPath()
            {
                var newFilename = _newCL.RequiredPreScriptPath;
                var oldFilename = _actualCL.RequiredPreScriptPath;
                var result = IsFilenameRemoved(ref newFilename, ref oldFilename, logger);
                _newCL.RequiredPreScriptPath = newFilename;
                _actualCL.RequiredPreScriptPath = oldFilename;
                return result;
            }

            bool isFilenameRemovedRequiredPostScriptPath()
            {
                var newFilename = _newCL.RequiredPostScriptPath;
                var oldFilename = _actualCL.RequiredPostScriptPath;
                var result = IsFilenameRemoved(ref newFilename, ref oldFilename, logger);
                _newCL.RequiredPostScriptPath = newFilename;
                _actualCL.RequiredPostScriptPath = oldFilename;
                return result;
            }

            bool isFilenameRemovedTransformFile()
            {
                var newFilename = _newCL.TransformFile;
                var oldFilename = _actualCL.TransformFile;
                var result = IsFilenameRemoved(ref newFilename, ref oldFilename, logger);
                _newCL.TransformFile = newFilename;
                _actualCL.TransformFile = oldFilename;
                return result;
            }

            // check arguments by argument name in rather given command line then a new/changed one
            if (isArgumentChangedMainArg() ||
                isArgumentChangedAdditionalArg() ||
                isArgumentChangedPreCommandArgument() ||
                isArgumentChangedPreCommandArgumentUninstall() ||
                isArgumentChangedPostCommandArgument() ||
                isArgumentChangedPostCommandArgumentUninstall() ||
                isArgumentChangedRecommendedPreScriptArgument() ||
                isArgumentChangedRequiredPreScriptArgument() ||
                isArgumentChangedRecommendedPostScriptArgument() ||
                isArgumentChangedRequiredPostScriptArgument() ||
                isArgumentChangedShortcutFileName() ||
                isArgumentChangedLoggingSwitch() ||
                isArgumentChangedLoggingPath() ||
                isArgumentChangedFailedInstallLogFolder())
            {
                return true;
            }

            // Only Winget products compare the application id and added or changed file names at
            // this point. Removals are checked further down for every product type.
            if (productType == Enums.ProductType.Winget)
            {
                Guid emptyGuid = Guid.Empty;
                // ApplicationID is checked only when the new one is set and the published policy
                // is Notify, the only policy under which GetCommandLine writes it.
                if ((emptyGuid.ToString()?? "") != (_newCL.ApplicationID.ToString()?? "") && _actualCL.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify)
                {
                    if (isArgumentChangedApplicationId())
                    {
                        return true;
                    }
                }

                if (isFilenameAddedOrChangedPreCommand() ||
                    isFilenameAddedOrChangedPreCommandUnintall() ||
                    isFilenameAddedOrChangedPostCommand() ||
                    isFilenameAddedOrChangedPostCommandUnintall() ||
                    isFilenameAddedOrChangedRecommendedPreScriptPath() ||
                    isFilenameAddedOrChangedRecommendedPostScriptPath() ||
                    isFilenameAddedOrChangedRequiredPreScriptPath() ||
                    isFilenameAddedOrChangedRequiredPostScriptPath() ||
                    isFilenameAddedOrChangedTransformFile())
                {
                    return true;
                }
            }

            // The policy comparison runs before the boolean flags. When both differ, the policy
            // logs its change and the boolean check never runs.
            if (IsBlockingProcessPolicyChanged(ref newCommandLine, ref actualCommandLine, logger))
            {
                return true;
            }

            if (AreBooleanArgumentsChanged(ref newCommandLine, ref actualCommandLine, logger))
            {
                return true;
            }

            // A file name present before and empty now counts as a change for every product type.
            if (isFilenameRemovedPreCommand() ||
                isFilenameRemovedPreCommandUAnintall() ||
                isFilenameRemovedPostCommand() ||
                isFilenameRemovedPostCommandUninstall() ||
                isFilenameRemovedRecommendedPreScriptPath() ||
                isFilenameRemovedRecommendedPostScriptPath() ||
                isFilenameRemovedRequiredPreScriptPath() ||
                isFilenameRemovedRequiredPostScriptPath() ||
                isFilenameRemovedTransformFile())
            {
                return true;
            }

            // The self-updater comparison ignores order: each new action only has to Equals some
            // current action. With equal counts, new [A, A] against current [A, B] finds A twice
            // and reports no change.
            logger?.LogDebug($"Checking if SelfUpdater actions have changed. Current count: [{_actualCL.SelfUpdaterActions.Count}], New count: [{_newCL.SelfUpdaterActions.Count}]");

            bool selfUpdaterActionNotFoundInCurrentCommandLine = false;
            if (_newCL.SelfUpdaterActions.Count == _actualCL.SelfUpdaterActions.Count)
            {
                logger?.LogDebug("SelfUpdater action counts match - checking individual actions");

                foreach (var action in _newCL.SelfUpdaterActions)
                {
                    var found = false;
                    foreach (var currentAction in _actualCL.SelfUpdaterActions)
                    {
                        if (action.Equals(currentAction))
                        {
                            found = true;
                            logger?.LogDebug($"SelfUpdater action found: [{action.GetCommandLineFormattedAction()}]");
                            break;
                        }
                    }
                    if (!found)
                    {
                        logger?.LogDebug($"SelfUpdater action not found in existing actions: [{action.GetCommandLineFormattedAction()}]");
                        selfUpdaterActionNotFoundInCurrentCommandLine = true;
                        break;
                    }
                }

                if (!selfUpdaterActionNotFoundInCurrentCommandLine)
                {
                    logger?.LogDebug("All SelfUpdater actions match");
                }
            }
            else
            {
                logger?.LogDebug($"SelfUpdater action counts differ - Current: [{_actualCL.SelfUpdaterActions.Count}], New: [{_newCL.SelfUpdaterActions.Count}]");
                // A different count is always a change, whatever the actions are.
                return true;
            }
            return selfUpdaterActionNotFoundInCurrentCommandLine;
        }

        /// <summary>
        /// Checks the new value against the text of the current command line, not against a parsed
        /// instance. A non-empty value is formatted as GetCommandLine would write it, with a space
        /// separator, and must appear verbatim: " /MainArg=/S" is found in "/MainFile=setup.exe
        /// /MainArg=/S". Matching is case-sensitive, so argName must use the exact casing
        /// GetCommandLine writes.
        /// </summary>
        public static bool IsArgumentChanged(ref string arg, ref string argName, ref string fullCommandLine, VelverenLogger? logger = null)
        {
            if (!string.IsNullOrEmpty(arg))
            {
                var formattedArg = GetFormattedArgument(arg, argName, " ");
                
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
                // An empty new value counts as a removal whenever "/Name=" appears anywhere in the
                // current line.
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
        /// The first argument is the new name and the second the old one. The result is true only
        /// when the old name is non-empty and the new one is null or empty; a changed name counts
        /// as not removed here.
        /// </summary>
        public static bool IsFilenameRemoved(ref string firstFilename, ref string secondFilename, VelverenLogger? logger = null)
        {
            logger?.LogDebug($"Checking if filename has been removed. Old: [{secondFilename}], New: [{firstFilename}]");
            
            var result = !string.IsNullOrEmpty(secondFilename) && string.IsNullOrEmpty(firstFilename);
            
            if (result)
            {
                logger?.LogDebug($"Filename has been removed - old filename [{secondFilename}] exists but new filename is empty");
            }
            else
            {
                logger?.LogDebug($"Filename not removed");
            }
            
            return result;
        }

        /// <summary>
        /// Returns true when any of the nine script and transform file names was added or changed,
        /// ignoring case. Removals do not count here; NeedRevision reports those. Evaluation stops
        /// at the first hit.
        /// </summary>
        public static bool NeedImpossibleRevision(ref CustomActionArguments newInstance, ref CustomActionArguments oldInstance, VelverenLogger? logger = null)
        {
            var _newInst = newInstance;
            var _oldInst = oldInstance;
            bool isFilenameAddedOrChangedPreCommand()
            {
                var newFilename = _newInst.PreCommand;
                var oldFilename = _oldInst.PreCommand;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newInst.PreCommand = newFilename;
                _oldInst.PreCommand = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedPreCommandUninstall()
            {
                var newFilename = _newInst.PreCommandUninstall;
                var oldFilename = _oldInst.PreCommandUninstall;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newInst.PreCommandUninstall = newFilename;
                _oldInst.PreCommandUninstall = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedPostCommand()
            {
                var newFilename = _newInst.PostCommand;
                var oldFilename = _oldInst.PostCommand;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newInst.PostCommand = newFilename;
                _oldInst.PostCommand = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedPostCommandUninstall()
            {
                var newFilename = _newInst.PostCommandUninstall;
                var oldFilename = _oldInst.PostCommandUninstall;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newInst.PostCommandUninstall = newFilename;
                _oldInst.PostCommandUninstall = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedRecommendedPreScriptPath()
            {
                var newFilename = _newInst.RecommendedPreScriptPath;
                var oldFilename = _oldInst.RecommendedPreScriptPath;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newInst.RecommendedPreScriptPath = newFilename;
                _oldInst.RecommendedPreScriptPath = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedRecommendedPostScriptPath()
            {
                var newFilename = _newInst.RecommendedPostScriptPath;
                var oldFilename = _oldInst.RecommendedPostScriptPath;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newInst.RecommendedPostScriptPath = newFilename;
                _oldInst.RecommendedPostScriptPath = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedRequiredPreScriptPath()
            {
                var newFilename = _newInst.RequiredPreScriptPath;
                var oldFilename = _oldInst.RequiredPreScriptPath;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newInst.RequiredPreScriptPath = newFilename;
                _oldInst.RequiredPreScriptPath = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedRequiredPostScriptPath()
            {
                var newFilename = _newInst.RequiredPostScriptPath;
                var oldFilename = _oldInst.RequiredPostScriptPath;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newInst.RequiredPostScriptPath = newFilename;
                _oldInst.RequiredPostScriptPath = oldFilename;
                return result;
            }

            bool isFilenameAddedOrChangedTransformFile()
            {
                var newFilename = _newInst.TransformFile;
                var oldFilename = _oldInst.TransformFile;
                var result = IsFilenameAddedOrChanged(ref newFilename, ref oldFilename, logger);
                _newInst.TransformFile = newFilename;
                _oldInst.TransformFile = oldFilename;
                return result;
            }

            return isFilenameAddedOrChangedPreCommand() ||
                   isFilenameAddedOrChangedPreCommandUninstall() ||
                   isFilenameAddedOrChangedPostCommand() ||
                   isFilenameAddedOrChangedPostCommandUninstall() ||
                   isFilenameAddedOrChangedRecommendedPreScriptPath() ||
                   isFilenameAddedOrChangedRecommendedPostScriptPath() ||
                   isFilenameAddedOrChangedRequiredPreScriptPath() ||
                   isFilenameAddedOrChangedRequiredPostScriptPath() ||
                   isFilenameAddedOrChangedTransformFile();
        }

        /// <summary>
        /// Returns true when a name appears ("" to pre.cmd) or differs ignoring case (pre.cmd to
        /// post.cmd). Pre.CMD against pre.cmd is unchanged, and pre.cmd to "" returns false because
        /// IsFilenameRemoved handles removals.
        /// </summary>
        public static bool IsFilenameAddedOrChanged(ref string newFilename, ref string oldFilename, VelverenLogger? logger = null)
        {
            logger?.LogDebug($"Checking if filename has been added or changed. Old: [{oldFilename}], New: [{newFilename}]");
            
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

        /// <summary>
        /// With no current policy, only a kill policy with a kill list, or Skip with a
        /// skip list, counts as a change. Otherwise it compares the restart flag, the policy, the
        /// timeout, focus assist, notification and defer settings, then only the list that belongs
        /// to the current policy. DeferCount, DeferUntil and ApplicationName are not compared.
        /// </summary>
        private static bool IsBlockingProcessPolicyChanged(ref CustomActionArguments newCommandLine, ref CustomActionArguments actualCommandLine, VelverenLogger? logger = null)
        {
            logger?.LogDebug($"Checking if blocking process policy has changed. Current: [{actualCommandLine.BlockingProcessPolicy}], New: [{newCommandLine.BlockingProcessPolicy}]");
            
            if (actualCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                logger?.LogDebug($"Current blocking process policy is None");

                if (!string.IsNullOrWhiteSpace(newCommandLine.KillProcessList))
                {
                    // Under a None current policy, Notify is grouped with Kill and judged by the
                    // kill list. A new policy that arrives without its list is not reported here.
                    if (newCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Kill ||
                        newCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify)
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

                // Timeout, focus-assist, notification and defer settings are compared under every
                // non-None current policy, including Kill and Skip, for which GetCommandLine does
                // not write them.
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
                else if (actualCommandLine.UserNotificationTimeOut != newCommandLine.UserNotificationTimeOut)
                {
                    logger?.LogDebug($"UserNotificationTimeOut changed from [{actualCommandLine.UserNotificationTimeOut}] to [{newCommandLine.UserNotificationTimeOut}]");
                    return true;
                }
                else if (actualCommandLine.FocusAssistPolicy != newCommandLine.FocusAssistPolicy)
                {
                    logger?.LogDebug($"FocusAssistPolicy changed from [{actualCommandLine.FocusAssistPolicy}] to [{newCommandLine.FocusAssistPolicy}]");
                    return true;
                }
                else if (actualCommandLine.NotificationPolicy != newCommandLine.NotificationPolicy)
                {
                    logger?.LogDebug($"NotificationPolicy changed from [{actualCommandLine.NotificationPolicy}] to [{newCommandLine.NotificationPolicy}]");
                    return true;
                }
                else if (actualCommandLine.DeferPolicy != newCommandLine.DeferPolicy)
                {
                    logger?.LogDebug($"DeferPolicy changed from [{actualCommandLine.DeferPolicy}] to [{newCommandLine.DeferPolicy}]");
                    return true;
                }
                else if (actualCommandLine.DeferPolicyDefaultAction != newCommandLine.DeferPolicyDefaultAction)
                {
                    logger?.LogDebug($"DeferPolicyDefaultAction changed from [{actualCommandLine.DeferPolicyDefaultAction}] to [{newCommandLine.DeferPolicyDefaultAction}]");
                    return true;
                }
                else if (actualCommandLine.BlockingProcessPolicy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip && (actualCommandLine.SkipProcessList ?? "") != (newCommandLine.SkipProcessList ?? ""))
                {
                    // Under Skip only the skip list is compared; under other policies
                    // only the kill list. Null and empty count as the same.
                    logger?.LogDebug($"SkipProcessList changed from [{actualCommandLine.SkipProcessList}] to [{newCommandLine.SkipProcessList}]");
                    return true;
                }
                else if (actualCommandLine.BlockingProcessPolicy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip && (actualCommandLine.KillProcessList ?? "") != (newCommandLine.KillProcessList ?? ""))
                {
                    logger?.LogDebug($"KillProcessList changed from [{actualCommandLine.KillProcessList}] to [{newCommandLine.KillProcessList}]");
                    return true;
                }
                else if (!string.IsNullOrEmpty(actualCommandLine.OrganizationName) && !string.IsNullOrEmpty(newCommandLine.OrganizationName) && (actualCommandLine.OrganizationName ?? "") != (newCommandLine.OrganizationName ?? ""))
                    {
                        logger?.LogDebug($"OrganizationName changed from [{actualCommandLine.OrganizationName}] to [{newCommandLine.OrganizationName}]");
                        return true;
                    }
                logger?.LogDebug($"No blocking process policy changes detected");
                return false;
            }
            return false;
        }

        /// <summary>
        /// Compares eight flags in a fixed order and stops at the first difference, which is the
        /// one logged. PreventConflictingProcessRestart is compared in
        /// IsBlockingProcessPolicyChanged instead.
        /// </summary>
        private static bool AreBooleanArgumentsChanged(ref CustomActionArguments newCommandLine, ref CustomActionArguments actualCommandLine, VelverenLogger? logger = null)
        {
            logger?.LogDebug($"Checking if boolean arguments have changed");
            
            if (newCommandLine.AbortOnPreScriptFail != actualCommandLine.AbortOnPreScriptFail)
            {
                logger?.LogDebug($"AbortOnPreScriptFail changed from [{actualCommandLine.AbortOnPreScriptFail}] to [{newCommandLine.AbortOnPreScriptFail}]");
                return true;
            }
            else if (newCommandLine.AbortOnPreScriptFailUninstall != actualCommandLine.AbortOnPreScriptFailUninstall)
            {
                logger?.LogDebug($"AbortOnPreScriptFailUninstall changed from [{actualCommandLine.AbortOnPreScriptFailUninstall}] to [{newCommandLine.AbortOnPreScriptFailUninstall}]");
                return true;
            }
            else if (newCommandLine.RunBeforeSkipOrKill != actualCommandLine.RunBeforeSkipOrKill)
            {
                logger?.LogDebug($"RunBeforeSkipOrKill changed from [{actualCommandLine.RunBeforeSkipOrKill}] to [{newCommandLine.RunBeforeSkipOrKill}]");
                return true;
            }
            else if (newCommandLine.RunBeforeSkipOrKillUninstall != actualCommandLine.RunBeforeSkipOrKillUninstall)
            {
                logger?.LogDebug($"RunBeforeSkipOrKillUninstall changed from [{actualCommandLine.RunBeforeSkipOrKillUninstall}] to [{newCommandLine.RunBeforeSkipOrKillUninstall}]");
                return true;
            }
            else if (newCommandLine.RecommendedPreScriptAbortOnFail != actualCommandLine.RecommendedPreScriptAbortOnFail)
            {
                logger?.LogDebug($"RecommendedPreScriptAbortOnFail changed from [{actualCommandLine.RecommendedPreScriptAbortOnFail}] to [{newCommandLine.RecommendedPreScriptAbortOnFail}]");
                return true;
            }
            else if (newCommandLine.RequiredPreScriptAbortOnFail != actualCommandLine.RequiredPreScriptAbortOnFail)
            {
                logger?.LogDebug($"RequiredPreScriptAbortOnFail changed from [{actualCommandLine.RequiredPreScriptAbortOnFail}] to [{newCommandLine.RequiredPreScriptAbortOnFail}]");
                return true;
            }
            else if (newCommandLine.PrefixInstallLog != actualCommandLine.PrefixInstallLog)
            {
                logger?.LogDebug($"PrefixInstallLog changed from [{actualCommandLine.PrefixInstallLog}] to [{newCommandLine.PrefixInstallLog}]");
                return true;
            }
            else if (newCommandLine.TimeOutUseMaxRuntime != actualCommandLine.TimeOutUseMaxRuntime)
            {
                logger?.LogDebug($"TimeOutUseMaxRuntime changed from [{actualCommandLine.TimeOutUseMaxRuntime}] to [{newCommandLine.TimeOutUseMaxRuntime}]");
                return true;
            }
            else
            {
                logger?.LogDebug($"No boolean argument changes detected");
                return false;
            }
        }
    }
}
