/*
 * Turns the installer's command-line switches into typed settings and prepares the two
 * pass-through argument strings for use. A constructor first runs InitializeFromArgArray. It
 * strips quoting and the leading switch character from each argument, then matches the lowercased
 * key against a fixed chain of prefixes and stores the value in a property. If AdditionalArg
 * contains a TRANSFORMS= clause, AddFullPath then rewrites its first .mst reference into a quoted
 * path resolved against the running assembly's folder. Finally ExpandVariables expands environment
 * variables and the four %...% placeholders in MainArg and AdditionalArg. The product, vendor and
 * version values feed those placeholders, so they must be set before expansion, which only the
 * four-parameter constructor does.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using evlaDex.Shared.Enums;

namespace BeldaVia
{
    /// <summary>
    /// Holds one parsed command line. A setting whose switch is absent keeps its initializer value
    /// (for example DeferCount 5, UserNotificationTimeOut 300) or the type default for bools, ints
    /// and enums. The setters are public, so values can be changed after construction, but nothing
    /// re-expands them afterwards.
    /// </summary>
    public class Arguments
    {
        /// <summary>
        /// Tokens that ReplacePlaceholders knows how to fill; ExpandVariables uses this list only
        /// to decide whether to call it. Matching is case-insensitive, so %version% counts too. A
        /// token added here without a matching case in ReplacePlaceholders falls to the default
        /// branch, gets an empty value and is left in the text unchanged.
        /// </summary>
        private static readonly string[] Placeholders =
        {
            "%CURRENTDIR%",
            "%PRODUCTNAME%",
            "%VERSION%",
            "%VENDORNAME%"
        };

        /// <summary>
        /// Parses without product, vendor or version, so those stay empty. Because
        /// ReplacePlaceholders skips empty values, only %CURRENTDIR% is replaced here;
        /// %PRODUCTNAME%, %VERSION% and %VENDORNAME% remain literally in MainArg and AdditionalArg.
        /// </summary>
        public Arguments(string[] args)
        {
            // Parsing must come first: the TRANSFORMS test and the expansion below read the
            // MainArg and AdditionalArg values it fills in.
            InitializeFromArgArray(args);

            // Upper-casing makes this test case-insensitive, in line with the
            // InvariantCultureIgnoreCase search inside AddFullPath. The rewrite runs before
            // general expansion: AddFullPath expands variables in the MST name itself, and the
            // rest of AdditionalArg is expanded afterwards.
            if (AdditionalArg.ToUpper().Contains("TRANSFORMS="))
                AdditionalArg = AddFullPath(AdditionalArg);

            Logger.Write("Checking command-line arguments for placeholders and enviornment variables.",
                Logger.Severity.Information);
            // Only these two strings are expanded. PreCommand, the script paths and the other
            // string settings are kept exactly as parsed, and LoggingPath was already expanded
            // during parsing.
            MainArg = ExpandVariables(MainArg);
            AdditionalArg = ExpandVariables(AdditionalArg);
        }

        /// <summary>
        /// Follows the same sequence as the other constructor. The difference is that product,
        /// vendor and version are assigned after parsing but before the TRANSFORMS rewrite and
        /// expansion. That lets both the MST name expansion in AddFullPath and the later
        /// ExpandVariables calls replace all four placeholders.
        /// </summary>
        public Arguments(string[] args, string productName, string vendorName, string versionNumber)
        {
            InitializeFromArgArray(args);

            // No switch writes these three properties, so the parameters are their only source.
            // They must be in place before AddFullPath and ExpandVariables run below.
            ProductName = productName;
            VendorName = vendorName;
            Version = versionNumber;

            if (AdditionalArg.ToUpper().Contains("TRANSFORMS="))
                AdditionalArg = AddFullPath(AdditionalArg);

            // Logs the raw arguments a second time, with their enclosing quotes and leading switch
            // character still present.
            foreach (var arg in args)
            {
                Logger.Write("Arg " + arg, Logger.Severity.Information);
            }

            Logger.Write($"Vendor Name: {VendorName}, Version: {Version}, Product Name: {ProductName}", Logger.Severity.Information);

            Logger.Write("Checking command-line arguments for placeholders and enviornment variables.",
                Logger.Severity.Information);
            MainArg = ExpandVariables(MainArg);
            AdditionalArg = ExpandVariables(AdditionalArg);
        }

        /// <summary>
        /// After construction this holds the additionalarg= value with each ÿ turned into a double
        /// quote, its first TRANSFORMS= .mst reference made absolute, and its variables expanded.
        /// </summary>
        public string AdditionalArg { get; set; } = string.Empty;
        public Guid ApplicationID { get; set; } = Guid.Empty;
        public string ApplicationName { get; set; } = string.Empty;
        /// <summary>
        /// These defaults apply when the matching switch is absent; defercount= and deferuntil=
        /// overwrite them through int.Parse.
        /// </summary>
        public int DeferCount { get; set; } = 5;
        public int DeferUntil { get; set; } = 5;
        /// <summary>
        /// Evaluated once, when the instance is created, as five days from that moment. No switch
        /// sets it, and it is not derived from DeferUntil.
        /// </summary>
        public DateTime DeferUntilDate { get; set; } = DateTime.Now.AddDays(5);
        public bool DeleteShortcut { get; set; } = true;
        public bool DisableSelfUpdaters { get; set; } = true;
        public string FailedInstallLogFolder { get; set; } = string.Empty;
        /// <summary>
        /// KillProcessList, SkipProcessList and ShortcutFileName are built by GetItems, so entries
        /// are lowercased. A repeated switch replaces the whole list rather than appending to it.
        /// </summary>
        public List<string> KillProcessList { get; set; } = new List<string>();
        /// <summary>
        /// Already passed through ExpandFolderPath during parsing, unlike FailedInstallLogFolder,
        /// which is stored as given.
        /// </summary>
        public string LoggingPath { get; set; } = string.Empty;
        public string LoggingSwitch { get; set; } = string.Empty;
        public string MainArg { get; set; } = string.Empty;
        public string MainFile { get; set; } = string.Empty;
        public string MinifiedCommandLine { get; set; } = string.Empty;
        public string OrganizationName { get; set; } = string.Empty;
        public string PostCommand { get; set; } = string.Empty;
        public string PostCommandArg { get; set; } = string.Empty;
        public string PostCommandArgUninstall { get; set; } = string.Empty;
        public string PostCommandUninstall { get; set; } = string.Empty;
        public string PreCommand { get; set; } = string.Empty;
        public string PreCommandArg { get; set; } = string.Empty;
        public string PreCommandArgUninstall { get; set; } = string.Empty;
        public string PreCommandUninstall { get; set; } = string.Empty;
        public string ProductName { get; set; } = string.Empty;
        public string RecommendedPostScriptArgument { get; set; } = string.Empty;
        public string RecommendedPostScriptPath { get; set; } = string.Empty;
        public string RecommendedPreScriptArgument { get; set; } = string.Empty;
        public string RecommendedPreScriptPath { get; set; } = string.Empty;
        public string RequiredPostScriptArgument { get; set; } = string.Empty;
        public string RequiredPostScriptPath { get; set; } = string.Empty;
        public string RequiredPreScriptArgument { get; set; } = string.Empty;
        public string RequiredPreScriptPath { get; set; } = string.Empty;
        public string SdpTitle { get; set; } = string.Empty;
        /// <summary>
        /// Filled in command-line order by registry=, service= and task= switches. Unlike every
        /// other setting, repeats accumulate here instead of overwriting.
        /// </summary>
        public List<SelfUpdaterAction> SelfUpdaterActions { get; set; } = new List<SelfUpdaterAction>();
        public List<string> ShortcutFileName { get; set; } = new List<string>();
        public List<string> SkipProcessList { get; set; } = new List<string>();
        public string TransformFile { get; set; } = string.Empty;
        public string InstallScriptArgument { get; set; } = string.Empty;
        public string InstallScriptPath { get; set; } = string.Empty;
        public string UninstallScriptArgument { get; set; } = string.Empty;
        public string UninstallScriptPath { get; set; } = string.Empty;
        public Guid UpdateId { get; set; } = Guid.Empty;
        public int UserNotificationTimeOut { get; set; } = 300;
        public string VendorName { get; set; } = string.Empty;
        public string Version { get; set; } = string.Empty;
        /// <summary>
        /// Boolean settings from here down are false unless their switch appears. A flag switch
        /// takes no value and is set to true by a prefix match alone.
        /// </summary>
        public bool AbortOnPreScriptFail { get; set; }
        public bool AbortOnPreScriptFailUninstall { get; set; }
        /// <summary>
        /// Enum settings left unset keep the enum's default (zero) value. When supplied they go
        /// through Enum.Parse without ignoreCase, so the text must match a member name's case or be
        /// a numeric value, or construction throws.
        /// </summary>
        public ScriptRunnerEnums.BlockingProcessMgmtPolicy BlockingProcessPolicy { get; set; }
        public ScriptRunnerEnums.DeferPolicy DeferPolicy { get; set; }
        public ScriptRunnerEnums.DeferPolicyDefaultAction DeferPolicyDefaultAction { get; set; }
        public ScriptRunnerEnums.FocusAssistPolicy FocusAssistPolicy { get; set; }
        public bool InstallPackage { get; set; }
        /// <summary>
        /// True once the mcl= switch supplied anything other than whitespace.
        /// </summary>
        public bool IsMinified => !string.IsNullOrWhiteSpace(MinifiedCommandLine);
        public int LogRetentionDays { get; set; }
        public int MsiInstallationTimeout { get; set; }
        public ScriptRunnerEnums.NotificationPolicy NotificationPolicy { get; set; }
        public bool PreventConflictingProcessRestart { get; set; }
        public ScriptRunnerEnums.PsadtContentVersion PsadtVersion { get; set; }
        public bool RecommendedPreScriptAbortOnFail { get; set; }
        public bool RequiredPreScriptAbortOnFail { get; set; }
        public bool RunBeforeSkipOrKill { get; set; }
        public bool RunBeforeSkipOrKillUninstall { get; set; }
        public int SnoozingNotificationDelay { get; set; }
        public bool TimeOutUseMaxRuntime { get; set; }
        public bool UnblockProcess { get; set; }
        public bool UninstallPackage { get; set; }
        public bool UpdatePackage { get; set; }
        public bool PrefixInstallLog { get; set; }

        /// <summary>
        ///     For arguments with an MST file after the TRANSFORMS=, change the relative references to full path references.
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public string AddFullPath(string text)
        {
            // Any failure is logged and the input returned unchanged, including an index past the
            // end when TRANSFORMS= closes the string. This works because text is only reassigned
            // once the new path has been built.
            try
            {
                var index = text.IndexOf("TRANSFORMS=", StringComparison.InvariantCultureIgnoreCase);
                if (index != -1)
                {
                    var endIndex = -1;

                    //look for the end of the MST file in the string, either a space or quote
                    var endMarker = text[index + "TRANSFORMS=".Length] == '"' ? ".mst\"" : ".mst";
                    // The character right after TRANSFORMS= picks the terminator: a quote means
                    // the name ends at .mst followed by a quote, which is kept in the match;
                    // otherwise it ends at .mst. The search starts at TRANSFORMS=, so only the
                    // first .mst after it counts. With a list such as a.mst;b.mst, only a.mst is
                    // rewritten.
                    endIndex = text.IndexOf(endMarker, index, StringComparison.InvariantCultureIgnoreCase);

                    if (endIndex != -1)
                    {
                        // Moves endIndex past the marker so the substring includes it. Example:
                        // for TRANSFORMS="custom.mst" /qn, index is 0, the marker is found at 18,
                        // endIndex becomes 23 and the match is TRANSFORMS="custom.mst".
                        endIndex += endMarker.Length;

                        //extract the MST portion of the string
                        var mstTransform = text.Substring(index, endIndex - index);
                        Logger.Write("MST file found in " + text + ": " + mstTransform, Logger.Severity.Information);

                        //strip the TRANSFORM= to yield just the file name portion of the MST string

                        string mstFileName;
                        // Continuing the example, the quoted branch skips the 12-character
                        // TRANSFORMS=" prefix and drops the closing quote, taking 23 - 12 - 1 = 10
                        // characters: custom.mst. The unquoted branch removes only the
                        // 11-character TRANSFORMS= prefix and keeps everything up to and including
                        // .mst.
                        if (mstTransform.StartsWith("TRANSFORMS=\""))
                            mstFileName = mstTransform.Substring("TRANSFORMS=\"".Length,
                                mstTransform.Length - "TRANSFORMS=\"".Length - 1);
                        else
                            mstFileName = mstTransform.Substring("TRANSFORMS=".Length,
                                mstTransform.Length - "TRANSFORMS=".Length);

                        //expand the value in case it had some variables in it
                        mstFileName = ExpandVariables(mstFileName);

                        // Path.Combine returns the second path unchanged when it is rooted. An
                        // absolute name, or one that became absolute through expansion such as
                        // %CURRENTDIR%\x.mst, is therefore kept as is. Relative names are resolved
                        // against the executing assembly's folder, not the working directory.
                        var fullMstPath =
                            Path.Combine(
                                Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), mstFileName);

                        // Every occurrence of the matched text is swapped for a quoted form, so
                        // the result is quoted whether or not the input was. The example becomes
                        // TRANSFORMS="<assembly folder>\custom.mst" /qn.
                        text = text.Replace(mstTransform, "TRANSFORMS=\"" + fullMstPath + "\"");
                    }
                    else
                        Logger.Write("Unable to parse MST file in the TRANSFORMS command.", Logger.Severity.Warning);
                }
            }
            catch (Exception ex)
            {
                Logger.Write(
                    "An error occurred while parsing TRANSFORMS file in the command [" + text + "]: " + ex.Message,
                    Logger.Severity.Errors);
            }

            return text;
        }

        /// <summary>
        ///     Take an input string and replace any RallaTix specific dynamic placeholders with their values and expand any
        ///     environment variables
        /// </summary>
        /// <param name="originalCmdLine"></param>
        /// <returns></returns>
        public string ExpandVariables(string originalCmdLine)
        {
            var cmdLine = originalCmdLine;

            // Null or empty input is returned as is, with no logging.
            if (string.IsNullOrEmpty(originalCmdLine))
                return originalCmdLine;

            // The pattern test (a pair of % signs with at least one other character between them)
            // only decides whether to call Environment.ExpandEnvironmentVariables. That call
            // leaves unknown names such as %VERSION% untouched, so placeholders survive this step.
            // If an environment variable shares a placeholder's name, the environment value wins,
            // because this step runs first.
            if (Regex.IsMatch(originalCmdLine, @"%[^%]+%"))
            {
                Logger.Write("Expanding environment variables in: " + originalCmdLine, Logger.Severity.Information);
                cmdLine = Environment.ExpandEnvironmentVariables(originalCmdLine);
                Logger.Write("New input after expanding environment variables: " + cmdLine, Logger.Severity.Information);
            }

            // The placeholder test looks at the original input, not the expanded string. Any
            // single match hands the whole string to ReplacePlaceholders, which then tries all
            // four tokens.
            if (Placeholders.Any(placeholder =>
                Regex.IsMatch(originalCmdLine, Regex.Escape(placeholder), RegexOptions.IgnoreCase)))
            {
                Logger.Write("Expanding placeholder variables: " + originalCmdLine, Logger.Severity.Information);
                cmdLine = ReplacePlaceholders(cmdLine);
            }

            return cmdLine;
        }

        /// <summary>
        ///     Expand folder path for values such as "%programdata%"
        /// </summary>
        /// <param name="folderName"></param>
        /// <returns></returns>
        public static string ExpandFolderPath(string folderName)
        {
            // Unlike ExpandVariables, this does no placeholder replacement and no null check. The
            // parser uses it for the loggingpath= value.
            return Environment.ExpandEnvironmentVariables(folderName);
        }

        /// <summary>
        ///     Takes a string of items separated by a "|" character and returns them as a list
        /// </summary>
        /// <param name="items"></param>
        /// <returns></returns>
        public static List<string> GetItems(string items)
        {
            var itemsList = new List<string>();

            // Null or empty input yields an empty list, never null.
            if (!string.IsNullOrEmpty(items))
            {
                // Empty segments are dropped, and entries are lowercased but not trimmed. For
                // example, "Foo.EXE||Bar.exe " gives foo.exe and "bar.exe " with its trailing
                // space.
                foreach (var process in items.Split(new[] {'|'}, StringSplitOptions.RemoveEmptyEntries))
                {
                    itemsList.Add(process.ToLower(CultureInfo.InvariantCulture));
                }
            }
            return itemsList;
        }

        /// <summary>
        ///     Replace placeholders with their corresponding values
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public string ReplacePlaceholders(string text)
        {
            // An exception here is logged, and the text as replaced so far is returned, since text
            // is updated token by token.
            try
            {
                foreach (var placeholder in Placeholders)
                {
                    // The escaped token is used as a pattern so that it matches its own characters
                    // literally.
                    var strippedPlaceholder = Regex.Escape(placeholder);
                    string tempText;

                    switch (placeholder)
                    {
                        case "%CURRENTDIR%":
                        {
                            // %CURRENTDIR% is the folder of the executing assembly, the same base
                            // folder that AddFullPath uses for MST files.
                            tempText = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) ??
                                       string.Empty;
                            break;
                        }
                        case "%VENDORNAME%":
                        {
                            tempText = VendorName;
                            break;
                        }
                        case "%PRODUCTNAME%":
                        {
                            tempText = ProductName;
                            break;
                        }
                        case "%VERSION%":
                        {
                            tempText = Version;
                            break;
                        }
                        default:
                            tempText = string.Empty;
                            break;
                    }

                    // An empty value leaves the token in place rather than erasing it. With the
                    // one-argument constructor, %PRODUCTNAME%, %VERSION% and %VENDORNAME%
                    // therefore pass through literally.
                    if (!string.IsNullOrEmpty(tempText))
                    {
                        // Replacement ignores case and covers every occurrence, so %version% and
                        // %Version% are both filled in.
                        text = Regex.Replace(text, strippedPlaceholder, tempText, RegexOptions.IgnoreCase);
                        Logger.Write($"Replacing placeholder {placeholder} with {tempText}",
                            Logger.Severity.Information);
                        Logger.Write("New command-line after replacing placeholder: " + text,
                            Logger.Severity.Information);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Write("An error occurred while replacing placeholders: " + ex.Message, Logger.Severity.Errors);
            }

            return text;
        }

        public string GetPrefixedInstallationFilename()
        {
            // Example: on machine PC01 with MainFile setup.msi, this yields PC01-setup.msi.log.
            // MainFile is used exactly as parsed, including its extension and any folder part.
            return Environment.MachineName + "-" + MainFile + ".log";
        }

        /// <summary>
        ///     Create values for the Arguments class from an array of arguments.
        /// </summary>
        /// <param name="args"></param>
        private void InitializeFromArgArray(string[] args)
        {
            // Keys are compared with the lowercased argument. Keys ending in = carry a value after
            // the sign; the others are flags. The trailing = also stops value keys from matching
            // longer names: precommandarg=x does not start with precommand=, because a differs
            // from =.
            const string abortOnPreScriptFail = "abortonprescriptfail";
            const string abortOnPreScriptFailUninstall = "abortonprescriptfailuninstall";
            const string additionalArg = "additionalarg=";
            const string appId = "applicationid=";
            const string appName = "applicationname=";
            const string ballockingProcessPolicy = "blockingprocesspolicy=";
            const string bUnblockProcess = "unblockprocess";
            const string deferCount = "defercount=";
            const string deferPolicy = "deferpolicy=";
            const string deferPolicyDefaultAction = "deferpolicydefaultaction=";
            const string deferUntil = "deferuntil=";
            const string finalInstallLogFolder = "failedinstalllogfolder=";
            const string focusAssistPolicy = "focusassistpolicy=";
            const string install = "installpackage";
            const string killProcessList = "killprocesslist=";
            const string loggingPath = "loggingpath=";
            const string loggingSwitch = "loggingswitch=";
            const string logRetentionDays = "logretentiondays=";
            const string mainArg = "mainarg=";
            const string mainFile = "mainfile=";
            const string minifiedCommandLine = "mcl=";
            const string notificationPolicy = "notificationpolicy=";
            const string orgName = "organizationname=";
            const string postCommand = "postcommand=";
            const string postCommandArg = "postcommandarg=";
            const string postCommandArgUninstall = "postcommandarguninstall=";
            const string postCommandUninstall = "postcommanduninstall=";
            const string prefixInstallLog = "prefixinstalllog";
            const string preCommand = "precommand=";
            const string preCommandArg = "precommandarg=";
            const string preCommandArgUninstall = "precommandarguninstall=";
            const string preCommandUninstall = "precommanduninstall=";
            const string preventConflictingProcessRestart = "preventconflictingprocessrestart";
            const string recommendedPostScriptArg = "recommendedpostscriptargument=";
            const string recommendedPostScriptPath = "recommendedpostscriptpath=";
            const string recommendedPreScriptAbortOnFail = "recommendedprescriptabortonfail";
            const string recommendedPreScriptArg = "recommendedprescriptargument=";
            const string recommendedPreScriptPath = "recommendedprescriptpath=";
            const string registry = "registry=";
            const string requiredPostScriptArg = "requiredpostscriptargument=";
            const string requiredPostScriptPath = "requiredpostscriptpath=";
            const string requiredPreScriptAbortOnFail = "requiredprescriptabortonfail";
            const string requiredPreScriptArg = "requiredprescriptargument=";
            const string requiredPreScriptPath = "requiredprescriptpath=";
            const string runBeforeSkipOrKill = "runbeforeskiporkill";
            const string runBeforeSkipOrKillUninstall = "runbeforeskiporkilluninstall";
            const string sdpTitle = "sdptitle=";
            const string service = "service=";
            const string shortcutFileName = "shortcutfilename=";
            const string skipProcessList = "skipprocesslist=";
            const string task = "task=";
            const string timeOutUseMaxRuntime = "timeoutusemaxruntime";
            const string transformFile = "transformfile=";
            const string uninstall = "uninstallpackage";
            const string updateId = "updateid=";
            const string update = "updatepackage";
            const string userNotificationTimeOut = "usernotificationtimeout=";
            const string uninstallScriptPath = "uninstallscriptpath=";
            const string uninstallScriptArgument = "uninstallscriptargument=";
            const string psadtVersion = "psadtversion=";
            const string msiInstallationTimeout = "msiinstallationtimeout=";

            //Get args
            var argNumber = 1;
            // Trimming with this array removes any run of leading and trailing double quotes from
            // registry=, service= and task= values.
            var removeQuotes = new[] {'"'};
            // Arguments are handled one at a time with no exception handling. A bad number, enum
            // name or GUID, or an empty argument, throws out of InitializeFromArgArray and
            // therefore out of the constructor.
            foreach (var arg in args)
            {
                var processArg = arg;
                Logger.Write($"Argument #{argNumber} is: {processArg}", Logger.Severity.Information);
                // Only a pair of enclosing quotes is removed; an argument such as -mainarg="x"
                // starts with the dash, so it keeps its inner quotes.
                if (processArg.StartsWith("\"") && processArg.EndsWith("\""))
                {
                    //remove any leading and trailing quotes
                    processArg = processArg.Substring(1, processArg.Length - 2);
                }
                // Each backslash-quote pair becomes a bare quote; this runs after the enclosing
                // quotes have been stripped.
                if (processArg.Contains("\\\""))
                {
                    //remove any escaped quotes
                    processArg = processArg.Replace("\\\"", "\"");
                }
                //strip off the leading dash (forward slash still supported for backwards compatibility)
                processArg = processArg.Substring(1);

                // The first character was removed unconditionally just above, whatever it is, so a
                // switch written without - or / is read from its second character. Matching uses
                // this lowercased copy, but values are cut from processArg. Keys are therefore
                // case-insensitive while values keep their case.
                string inputValue = processArg.ToLower(CultureInfo.InvariantCulture);

                Logger.Write("Inspects argument: " + inputValue, Logger.Severity.Debug);

                // The first matching test wins and the rest of the chain is skipped for that
                // argument. A repeated value switch simply overwrites the earlier value.
                if (inputValue.StartsWith(preCommand))
                {
                    PreCommand = processArg.Substring(preCommand.Length);
                    Logger.Write("PreCommand is: " + PreCommand, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(preCommandArg))
                {
                    PreCommandArg = processArg.Substring(preCommandArg.Length);
                    Logger.Write("PreCommandArg is: " + PreCommandArg, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(preCommandUninstall))
                {
                    PreCommandUninstall = processArg.Substring(preCommandUninstall.Length);
                    Logger.Write("PreCommandUninstall is: " + PreCommandUninstall, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(preCommandArgUninstall))
                {
                    PreCommandArgUninstall = processArg.Substring(preCommandArgUninstall.Length);
                    Logger.Write("PreCommandArgUninstall is: " + PreCommandArgUninstall, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(runBeforeSkipOrKill) &&
                         !inputValue.StartsWith(runBeforeSkipOrKillUninstall))
                {
                    RunBeforeSkipOrKill = true;
                    Logger.Write($"RunBeforeSkipOrKill is: {RunBeforeSkipOrKill}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(runBeforeSkipOrKillUninstall))
                {
                    RunBeforeSkipOrKillUninstall = true;
                    Logger.Write($"RunBeforeSkipOrKillUninstall is: {RunBeforeSkipOrKillUninstall}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(abortOnPreScriptFail) &&
                         !inputValue.StartsWith(abortOnPreScriptFailUninstall))
                {
                    AbortOnPreScriptFail = true;
                    Logger.Write($"AbortOnPreScriptFail is: {AbortOnPreScriptFail}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(abortOnPreScriptFailUninstall))
                {
                    AbortOnPreScriptFailUninstall = true;
                    Logger.Write($"AbortOnPreScriptFailUninstall is: {AbortOnPreScriptFailUninstall}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(recommendedPreScriptPath))
                {
                    RecommendedPreScriptPath = processArg.Substring(recommendedPreScriptPath.Length);
                    Logger.Write("RecommendedPrescriptPath is: " + RecommendedPreScriptPath,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(recommendedPreScriptArg))
                {
                    RecommendedPreScriptArgument = processArg.Substring(recommendedPreScriptArg.Length);
                    Logger.Write("RecommendedPrescriptArgument is: " + RecommendedPreScriptArgument,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(recommendedPreScriptAbortOnFail))
                {
                    RecommendedPreScriptAbortOnFail = true;
                    Logger.Write($"RecommendedPrescriptAbortOnFail is: {RecommendedPreScriptAbortOnFail}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(requiredPreScriptPath))
                {
                    RequiredPreScriptPath = processArg.Substring(requiredPreScriptPath.Length);
                    Logger.Write("RequiredPrescriptPath is: " + RequiredPreScriptPath, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(requiredPreScriptArg))
                {
                    RequiredPreScriptArgument = processArg.Substring(requiredPreScriptArg.Length);
                    Logger.Write("RequiredPrescriptArgument is: " + RequiredPreScriptArgument,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(requiredPreScriptAbortOnFail))
                {
                    RequiredPreScriptAbortOnFail = true;
                    Logger.Write($"RequiredPrescriptAbortOnFail is: {RequiredPreScriptAbortOnFail}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(postCommand))
                {
                    PostCommand = processArg.Substring(postCommand.Length);
                    Logger.Write("PostCommand is: " + PostCommand, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(postCommandArg))
                {
                    PostCommandArg = processArg.Substring(postCommandArg.Length);
                    Logger.Write("PostCommandArg is: " + PostCommandArg, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(postCommandUninstall))
                {
                    PostCommandUninstall = processArg.Substring(postCommandUninstall.Length);
                    Logger.Write("PostCommandUninstall is: " + PostCommandUninstall, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(postCommandArgUninstall))
                {
                    PostCommandArgUninstall = processArg.Substring(postCommandArgUninstall.Length);
                    Logger.Write("PostCommandArgUninstall is: " + PostCommandArgUninstall, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(recommendedPostScriptPath))
                {
                    RecommendedPostScriptPath = processArg.Substring(recommendedPostScriptPath.Length);
                    Logger.Write("RecommendedPostscriptPath is: " + RecommendedPostScriptPath,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(recommendedPostScriptArg))
                {
                    RecommendedPostScriptArgument = processArg.Substring(recommendedPostScriptArg.Length);
                    Logger.Write("RecommendedPostscriptArgument is: " + RecommendedPostScriptArgument,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(requiredPostScriptPath))
                {
                    RequiredPostScriptPath = processArg.Substring(requiredPostScriptPath.Length);
                    Logger.Write("RequiredPostscriptPath is: " + RequiredPostScriptPath, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(requiredPostScriptArg))
                {
                    RequiredPostScriptArgument = processArg.Substring(requiredPostScriptArg.Length);
                    Logger.Write("RequiredPostscriptArgument is: " + RequiredPostScriptArgument,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(mainFile))
                {
                    MainFile = processArg.Substring(mainFile.Length);
                    Logger.Write("MainFile is: " + MainFile, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(mainArg))
                {
                    MainArg = processArg.Substring(mainArg.Length);
                    Logger.Write("MainArg is: " + MainArg, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(additionalArg))
                {
                    // Each ÿ in the value becomes a double quote. This happens before the
                    // constructor looks for TRANSFORMS=, so AddFullPath sees the resulting quotes
                    // and can take its quoted branch.
                    AdditionalArg = processArg.Substring(additionalArg.Length).Replace('ÿ', '"');
                    Logger.Write("AdditionalArg is: " + AdditionalArg, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(killProcessList))
                {
                    // The log line below shows the raw value, before GetItems splits and
                    // lowercases it.
                    var tempKillProcessList = processArg.Substring(killProcessList.Length);
                    KillProcessList = GetItems(tempKillProcessList);
                    Logger.Write("KillProcessList is: " + processArg.Substring(killProcessList.Length),
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(skipProcessList))
                {
                    var tempSkipProcessList = processArg.Substring(skipProcessList.Length);
                    SkipProcessList = GetItems(tempSkipProcessList);
                    Logger.Write("SkipProcessList is: " + processArg.Substring(skipProcessList.Length),
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(shortcutFileName))
                {
                    var tempShortcutFile = processArg.Substring(shortcutFileName.Length);
                    ShortcutFileName = GetItems(tempShortcutFile);
                    Logger.Write("ShortcutFileName is: " + processArg.Substring(shortcutFileName.Length),
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(registry))
                {
                    //strip off the "registry=" portion
                    processArg = processArg.Substring(registry.Length).Trim(removeQuotes);

                    // The value after registry=, with outer quotes trimmed, is passed whole to the
                    // RegistryAction constructor. Each registry= switch adds one more action to
                    // SelfUpdaterActions.
                    var action = new RegistryAction(processArg);
                    SelfUpdaterActions.Add(action);
                    Logger.Write(
                        $"Added Registry Action: {action.Operation}, {action.RegistryKey}, {action.RegistryValue}, {action.IsWow6432Node}, {action.RegistryValueType}, {action.RegistryData}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(service))
                {
                    //strip off the "service=" portion
                    processArg = processArg.Substring(service.Length).Trim(removeQuotes);

                    // Same pattern as registry=: one ServiceAction is appended per service=
                    // switch, in command-line order.
                    var action = new ServiceAction(processArg);
                    SelfUpdaterActions.Add(action);
                    Logger.Write($"Added Service Action: {action.Operation} {action.ServiceName}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(task))
                {
                    //strip off the "task=" portion
                    processArg = processArg.Substring(task.Length).Trim(removeQuotes);

                    // Same pattern again for task=: one TaskAction is appended per switch.
                    var action = new TaskAction(processArg);
                    SelfUpdaterActions.Add(action);
                    Logger.Write($"Added Task Action: {action.Operation} {action.TaskName}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(loggingSwitch))
                {
                    LoggingSwitch = processArg.Substring(loggingSwitch.Length);
                    Logger.Write("Logging switch is: " + LoggingSwitch, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(prefixInstallLog))
                {
                    PrefixInstallLog = true;
                    Logger.Write($"PrefixInstallLog is: {PrefixInstallLog}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(loggingPath))
                {
                    var tempPath = processArg.Substring(loggingPath.Length);
                    // This is the only path expanded during parsing; ExpandFolderPath handles
                    // environment variables but not the four placeholders.
                    LoggingPath = ExpandFolderPath(tempPath);
                    Logger.Write("Logging path is: " + LoggingPath, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(finalInstallLogFolder))
                {
                    FailedInstallLogFolder = processArg.Substring(finalInstallLogFolder.Length);
                    Logger.Write("Installation log path in case of failure is: " + FailedInstallLogFolder,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(install))
                {
                    InstallPackage = true;
                    Logger.Write("Installation mode requested", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(uninstall))
                {
                    UninstallPackage = true;
                    Logger.Write("Uninstallation mode requested", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(update))
                {
                    UpdatePackage = true;
                    Logger.Write("Update mode requested", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(bUnblockProcess))
                {
                    UnblockProcess = true;
                    Logger.Write("UnblockProcess mode requested", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(transformFile))
                {
                    TransformFile = processArg.Substring(transformFile.Length);
                    Logger.Write("Transform File is: " + TransformFile, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(logRetentionDays))
                {
                    // int.Parse throws on empty or non-numeric text, which ends construction. The
                    // same applies to every int.Parse in this chain.
                    LogRetentionDays = int.Parse(processArg.Substring(logRetentionDays.Length));
                    Logger.Write($"Days to retain logs is: {LogRetentionDays}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(deferUntil))
                {
                    DeferUntil = int.Parse(processArg.Substring(deferUntil.Length));
                    Logger.Write($"DeferUntil set to: {DeferUntil}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(ballockingProcessPolicy))
                {
                    BlockingProcessPolicy =
                        (ScriptRunnerEnums.BlockingProcessMgmtPolicy)
                        Enum.Parse(typeof(ScriptRunnerEnums.BlockingProcessMgmtPolicy),
                            processArg.Substring(ballockingProcessPolicy.Length));
                    Logger.Write($"BlockingProcessPolicy set to: {BlockingProcessPolicy}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(userNotificationTimeOut))
                {
                    UserNotificationTimeOut = int.Parse(processArg.Substring(userNotificationTimeOut.Length));
                    Logger.Write($"UserNotificationTimeOut set to: {UserNotificationTimeOut}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(timeOutUseMaxRuntime))
                {
                    TimeOutUseMaxRuntime = true;
                    Logger.Write($"TimeOutUseMaxRuntime set to: {TimeOutUseMaxRuntime}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(notificationPolicy))
                {
                    NotificationPolicy =
                        (ScriptRunnerEnums.NotificationPolicy)
                        Enum.Parse(typeof(ScriptRunnerEnums.NotificationPolicy),
                            processArg.Substring(notificationPolicy.Length));
                    Logger.Write($"NotificationPolicy set to: {NotificationPolicy}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(deferPolicy))
                {
                    // Testing deferpolicy= before deferpolicydefaultaction= is safe: the = in the
                    // shorter key fails against the d of the longer one.
                    DeferPolicy =
                        (ScriptRunnerEnums.DeferPolicy)
                        Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicy), processArg.Substring(deferPolicy.Length));
                    Logger.Write($"DeferPolicy set to: {DeferPolicy}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(deferPolicyDefaultAction))
                {
                    DeferPolicyDefaultAction =
                        (ScriptRunnerEnums.DeferPolicyDefaultAction)
                        Enum.Parse(typeof(ScriptRunnerEnums.DeferPolicyDefaultAction),
                            processArg.Substring(deferPolicyDefaultAction.Length));
                    Logger.Write($"DeferPolicy default action set to: {DeferPolicyDefaultAction}",
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(deferCount))
                {
                    DeferCount = int.Parse(processArg.Substring(deferCount.Length));
                    Logger.Write($"DeferCount set to: {DeferCount}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(orgName))
                {
                    OrganizationName = processArg.Substring(orgName.Length);
                    Logger.Write("Organization name set to: " + OrganizationName, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(appName))
                {
                    ApplicationName = processArg.Substring(appName.Length);
                    Logger.Write("ApplicationName set to: " + ApplicationName, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(appId))
                {
                    // new Guid throws on text that is not a GUID; when the switch is absent,
                    // ApplicationID stays Guid.Empty.
                    ApplicationID = new Guid(processArg.Substring(appId.Length));
                    Logger.Write($"ApplicationID set to: {ApplicationID}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(preventConflictingProcessRestart))
                {
                    PreventConflictingProcessRestart = true;
                    Logger.Write("PreventConflictingProcessRestart set to: True", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(focusAssistPolicy))
                {
                    FocusAssistPolicy =
                        (ScriptRunnerEnums.FocusAssistPolicy)
                        Enum.Parse(typeof(ScriptRunnerEnums.FocusAssistPolicy),
                            processArg.Substring(focusAssistPolicy.Length));
                    Logger.Write($"FocusAssistPolicy set to: {FocusAssistPolicy}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(updateId))
                {
                    UpdateId = new Guid(processArg.Substring(updateId.Length));
                    Logger.Write($"UpdateId set to: {UpdateId}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(sdpTitle))
                {
                    SdpTitle = processArg.Substring(sdpTitle.Length);
                    Logger.Write("SdpTitle set to: " + SdpTitle, Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(minifiedCommandLine))
                {
                    // Stored raw under the short key mcl=; IsMinified reads this value.
                    MinifiedCommandLine = processArg.Substring(minifiedCommandLine.Length);
                    Logger.Write("MinifiedCommandLine set to: " + MinifiedCommandLine,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(uninstallScriptPath))
                {
                    UninstallScriptPath = processArg.Substring(uninstallScriptPath.Length);
                    Logger.Write("UninstallScriptPath is: " + UninstallScriptPath,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(uninstallScriptArgument))
                {
                    UninstallScriptArgument = processArg.Substring(uninstallScriptArgument.Length);
                    Logger.Write("UninstallScriptArgument is: " + UninstallScriptArgument,
                        Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(psadtVersion))
                {
                    PsadtVersion =
                        (ScriptRunnerEnums.PsadtContentVersion)Enum.Parse(
                            typeof(ScriptRunnerEnums.PsadtContentVersion), processArg.Substring(psadtVersion.Length));
                    Logger.Write($"PsadtVersion set to: {PsadtVersion}", Logger.Severity.Information);
                }
                else if (inputValue.StartsWith(msiInstallationTimeout))
                {
                    MsiInstallationTimeout = int.Parse(processArg.Substring(msiInstallationTimeout.Length));
                    Logger.Write($"MsiInstallationTimeout set to: {MsiInstallationTimeout}",
                        Logger.Severity.Information);
                }
                else
                {
                    // An unrecognised switch is only logged as a warning, and parsing continues
                    // with the next argument.
                    Logger.Write("Unknown argument: " + processArg + ". '" + inputValue +
                                 "' doesn't match any known argument.", Logger.Severity.Warning);
                }
                // argNumber is used only by the log line at the top of the loop and counts from 1.
                argNumber++;
            }
        }
    }
}
