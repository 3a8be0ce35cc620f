/*
 * Shows a topmost, borderless prompt in one Windows session. It asks the user to close the
 * applications that block an install, update or uninstall. Load reads the XML settings into
 * NotificationPolicy and picks the localized strings for InstallationMode. It then builds the
 * form, and Shown starts a one-second timer and a stopwatch. Each tick rescans processes on the
 * thread pool into the shared AllProcesses array and refreshes the countdown text. A tick ends the
 * prompt when no blocking process remains or the timeout passes. The outcome is a numeric code
 * written to a file named after the session id. The static SendCloseMainWindow entry point
 * separately closes, then kills, named processes in a session.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Linq;
using PelbeFen;
using TordeNia;
using TordeNia.Localization;
using WelbeTec;
using ObdaDor.Properties;
using Microsoft.Win32;

namespace ObdaDor
{
    public partial class FrmUINotification : Form
    {
        #region SETTINGS

        /// <summary>
        /// Read by ReadSettings from the UISettings subfolder under CommonApplicationData; if that
        /// file is absent the form reports SettingsFileMissing and closes.
        /// </summary>
        public const string SETTINGS_FILENAME = "UINotificationSettings.xml";
        /// <summary>
        /// Has no extension: the logo is found by exact file name, first under ProgramData and then
        /// beside the executable, and loaded through Image.FromFile.
        /// </summary>
        public const string COMPANY_LOGO_FILENAME = "CompanyLogo";

        /// <summary>
        /// Placeholder until the AppName setting replaces it; it fills %ProductName% and is the
        /// fallback entry in the conflicting-apps list, and Load reports AppNameMissing when it
        /// ends up blank or whitespace.
        /// </summary>
        private string AppName { get; set; } = "*Application Name*";
        /// <summary>
        /// Holds lowercased file names such as "app.exe", produced by ParseProcessList; matching
        /// compares them with lowercased module names, and an empty list makes Load report
        /// BlockingProcessListEmpty.
        /// </summary>
        private List<string> BlockingProcesses { get; } = new List<string>();
        /// <summary>
        /// Starts as the same banner resource the designer assigns, so the picture is unchanged
        /// when no logo file is found or loading it fails.
        /// </summary>
        private Image CompanyLogo { get; set; } = Resources.UI_Notification_Banner;
        /// <summary>
        /// Defaults to seven days after the form is constructed and is replaced by the DeferUntil
        /// setting; the deferral checks compare it with DateTime.Now.
        /// </summary>
        private DateTime DeferUntil { get; set; } = DateTime.Now.AddDays(7);
        /// <summary>
        /// Only takes effect in the testing constructor path, where LoadLocalizedStrings copies it
        /// into InstallationMode.
        /// </summary>
        private Enums.EngineMode ExpliciteIntent { get; set; } = Enums.EngineMode.Update;

        #endregion SETTINGS
        /// <summary>
        /// A WinForms timer, so Tick runs on the UI thread; Load sets a 1000 ms interval, Shown
        /// starts it, and each Tick stops it while awaiting so ticks never overlap.
        /// </summary>
        readonly System.Windows.Forms.Timer _timer = new System.Windows.Forms.Timer();
        /// <summary>
        /// Started in Shown, so the timeout counts from when the prompt becomes visible rather than
        /// from construction or Load.
        /// </summary>
        readonly Stopwatch _runningTime = new Stopwatch();
        /// <summary>
        /// Set by LoadLocalizedStrings; Load picks _intentStrings out of it by InstallationMode,
        /// and both must exist before SetupForm because ReplaceToken reads the intent strings'
        /// members.
        /// </summary>
        LocalizedNotificationSettings _localizedStrings;
        LocalizedNotificationStrings _intentStrings;
        /// <summary>
        /// Starts as the thread culture's two-letter code; the testing constructor overrides it,
        /// and Load later replaces it with the culture actually loaded, because it is the key
        /// passed to Translator.Translate.
        /// </summary>
        private string Language { get; set;  } = Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName;
        private Enums.EngineMode InstallationMode { get; set; } = Enums.EngineMode.Update;
        /// <summary>
        /// A get-only instance whose fields ReadSettings fills in; every deferral and timeout
        /// decision in this form reads from it.
        /// </summary>
        private TordeNia.NotificationPolicy NotificationPolicy { get; } = new TordeNia.NotificationPolicy();
        private string OrganizationName { get; set; } = "Your organization";
        /// <summary>
        /// Snapshot shared between the UI thread and the thread-pool scans: SetupForm fills it
        /// first, and each Tick replaces it before IsBlockedByProcess and DisplayPolicyMessage read
        /// it.
        /// </summary>
        private Process[] AllProcesses { get; set; }
        /// <summary>
        /// Set after a scan in which any error was logged, so later scans, one per second, write no
        /// more error lines.
        /// </summary>
        private bool exceptionLogged = false;
        /// <summary>
        /// Lets Load stop right after ReadSettings, since ReadSettings has already written the
        /// result and called Close for a missing settings file.
        /// </summary>
        private bool settingsFileMissing = false;
        private readonly Color DARK_MODE_BACKGROUND_COLOR = Color.FromArgb(42, 40, 39);
        private readonly Color DARK_MODE_FOREGROUND_COLOR = Color.Silver;
        /// <summary>
        /// Used only in log messages; RegistryCleanup gets its own label here even though the
        /// localized strings treat it as Install.
        /// </summary>
        private string InstallationModeShortName
        {
            get
            {
                switch (InstallationMode)
                {
                    case Enums.EngineMode.Install:
                        return "Install";
                    case Enums.EngineMode.Uninstall:
                        return "Uninstall";
                    case Enums.EngineMode.RegistryCleanup:
                        return "Registry Cleanup";
                    case Enums.EngineMode.Update:
                        return "Update";
                    default:
                        return "Unknown";
                }
            }
        }

        /// <summary>
        /// True only through the internal constructor; it skips the ProgramData lookups, the Focus
        /// Assist check and the auto-close when blocking processes disappear.
        /// </summary>
        private bool IsForTesting { get; set; }

        /// <summary>
        /// Decides whether the user may still defer. Example: Accept with Count policy and
        /// DeferCount 0 gives true, DeferCount 2 gives false. Accept with Date policy is true once
        /// DeferUntil is at or before now. Any policy other than Accept is always true.
        /// </summary>
        private bool IsLastNotification
        {
            get
            {
                //If we have no defer count
                if (NotificationPolicy.Policy == Enums.NotificationPolicy.Accept)
                {
                    //Last session has a deferral count of 0
                    if (NotificationPolicy.DeferPolicy.Policy == Enums.DeferPolicy.Count && NotificationPolicy.DeferPolicy.DeferCount <= 0)
                    {
                        return true;
                    }
                    //Last session with defer until date before now
                    if (NotificationPolicy.DeferPolicy.Policy == Enums.DeferPolicy.Date && DeferUntil <= DateTime.Now)
                    {
                        return true;
                    }
                    return false;
                }
                return true;
            }
        }
        /// <summary>
        /// Assigned at the start of Load, before ReadSettings can call WriteResult with it.
        /// </summary>
        private DirectoryInfo NotificationResultFolder { get; set; }
        /// <summary>
        /// Whole elapsed seconds, truncated and capped at int.MaxValue; 59.9 seconds gives 59, and
        /// it stays 0 until Shown starts the stopwatch.
        /// </summary>
        private int RunningFor => (int)Math.Min(int.MaxValue, _runningTime.Elapsed.TotalSeconds);
        /// <summary>
        /// The Windows session to serve; processes of other sessions are ignored, and the result
        /// file is named by this number.
        /// </summary>
        private int SessionId { get; set; }

        /// <summary>
        /// Test entry: the intent match is case-sensitive, so any text other than "Install" or
        /// "Uninstall", including null, means Update; SessionId remains 0.
        /// </summary>
        internal FrmUINotification(string expliciteLanguage, string expliciteIntent)
        {
            InitializeComponent();
            IsForTesting = true;
            Language = expliciteLanguage;
            switch (expliciteIntent)
            {
                case "Install":
                    ExpliciteIntent = Enums.EngineMode.Install;
                    break;
                case "Uninstall":
                    ExpliciteIntent = Enums.EngineMode.Uninstall;
                    break;
                default:
                    ExpliciteIntent = Enums.EngineMode.Update;
                    break;
            }
        }

        /// <summary>
        /// Production entry; every setting comes later from the settings file during Load.
        /// </summary>
        public FrmUINotification(int sessionId)
        {
            InitializeComponent();
            SessionId = sessionId;
        }

        /// <summary>
        /// Looks up the localization XML and falls back to an empty collection when the file is
        /// missing or fails to parse. It then asks for the current Language. A null result falls
        /// back to English defaults through Translator.ResetToDefault. An item for another culture
        /// is accepted and only logged. It runs after ReadSettings, so a non-blank OrganizationName
        /// in this file overrides the settings value.
        /// </summary>
        private void LoadLocalizedStrings()
        {
            //Load Localized
            LocalizedNotificationSettingsCollection collection;
            try
            {
                var notificationLocalizationPath = GetLocalizedStringPath();
                if (notificationLocalizationPath == null)
                {
                    UILogger.Write("Localization file not found. Falling back to default strings.", UILogger.Severity.Information);
                    collection = new LocalizedNotificationSettingsCollection();
                }
                else
                {
                    UILogger.Write("Loading localization file from: " + notificationLocalizationPath, UILogger.Severity.Information);
                    collection = new LocalizedNotificationSettingsCollection(notificationLocalizationPath);
                    if (!string.IsNullOrWhiteSpace(collection.OrganizationName))
                    {
                        OrganizationName = collection.OrganizationName;
                    }
                }
            }
            catch (Exception e)
            {
                collection = new LocalizedNotificationSettingsCollection();
                UILogger.Write("Error while loading localized strings. " + e.Message, UILogger.Severity.Errors);
            }

            // Must run before Load switches on InstallationMode to pick the intent strings,
            // otherwise a test would show the mode from the settings file.
            if (IsForTesting)
            {
                InstallationMode = ExpliciteIntent;
            }

            UILogger.Write("Current culture language: " + Language, UILogger.Severity.Information);
            // The returned item may carry a different culture than the one requested, which the
            // check below detects by comparing two-letter codes.
            var localizedStrings = collection.GetItem(Language);
            if (localizedStrings == null)
            {
                UILogger.Write("[" + Language + "] language was not found in the localization file and there is no default language defined. Falling back to English…", UILogger.Severity.Information);
                // The false argument and the reset below are what fill an English item with the
                // built-in default texts when nothing usable came from the file.
                localizedStrings = new LocalizedNotificationSettings(new CultureInfo("en"), false) ;
                Translator.ResetToDefault(localizedStrings);
            }
            else
            {
                if (localizedStrings.Culture.TwoLetterISOLanguageName != Language)
                {
                    UILogger.Write("Falling back to: " + localizedStrings.Culture.TwoLetterISOLanguageName, UILogger.Severity.Information);
                }
            }

            _localizedStrings = localizedStrings;
        }

        /// <summary>
        /// Get the process name without its extension.
        /// </summary>
        /// <returns>List of process name without its extension</returns>
        private async Task<List<string>> GetAllConflictingProcessName()
        {
            // Runs on the thread pool over the current AllProcesses snapshot. It keeps processes
            // of this session whose resolved file name is in BlockingProcesses. Each is shown by
            // its product name, else its process name, else AppName, with duplicates dropped. The
            // outer catch covers a null snapshot, and the result is never empty.
            return await Task.Run(() =>
                {
                    var processNames = new List<string>();
                    string name = string.Empty, productName = string.Empty;
                    try
                    {
                        foreach (var process in AllProcesses)
                        {
                            try
                            {
                                // Matching uses the same lowercased file-name rule as
                                // SendCloseMainWindow, so the list shows the same processes that
                                // would be closed.
                                if (process.SessionId == SessionId && BlockingProcesses.Contains(ResolveProcessName(process)))
                                {
                                    name = string.Empty;
                                    productName = string.Empty;
                                    // Reading these properties can throw once a process exits or
                                    // when access is denied, so each read is wrapped alone and a
                                    // failure leaves that name empty.
                                    try { name = process.ProcessName; } catch (Exception) { }
                                    try { productName = process.MainModule.FileVersionInfo.ProductName; } catch (Exception) { }
                                    // Example: a process "winword" whose file version info has
                                    // product name "Word Suite" is listed as "Word Suite"; with no
                                    // product name it is listed as "winword".
                                    string nameToAdd = !string.IsNullOrWhiteSpace(productName) ? productName : !string.IsNullOrWhiteSpace(name) ? name : AppName;
                                    if (!processNames.Contains(nameToAdd))
                                    {
                                        processNames.Add(nameToAdd);
                                    }
                                }
                            }
                            catch (Exception) { }
                        }
                    }
                    catch (Exception) { }
                    // Adds AppName when nothing matched, so the combo box always has an item to
                    // select.
                    if (processNames.Count == 0)
                    {
                        processNames.Add(AppName);
                    }
                    return processNames;
                });
        }

        /// <summary>
        /// Returns the lowercased main module file name, for example "winword.exe". When MainModule
        /// cannot be read, it builds the name from ProcessName plus ".exe". Both forms match
        /// entries from ParseProcessList.
        /// </summary>
        private static string ResolveProcessName(Process process)
        {
            string fileName;

            try
            {
                fileName = process.MainModule.ModuleName;
            }
            catch
            {
                // Access denied (1655) (exit code: 5)
                fileName = process.ProcessName + ".exe";
            }

            return fileName.ToLower(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Moves the process enumeration off the UI thread so the timer tick does not freeze the
        /// form.
        /// </summary>
        private async Task<Process[]> GetAllRunningProcess()
        {
            return await Task.Run<Process[]>(() => {
                return Process.GetProcesses();
            });
        }
        
        /// <summary>
        /// Only builds the path; nothing here creates the folder, and WriteResult writes nothing
        /// when it does not exist.
        /// </summary>
        internal static DirectoryInfo GetUINotificationResultFolder()
        {
            return new DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RallaTix", "UINotification"));
        }

        /// <summary>
        /// Scans every process in this session without stopping at the first match and reports
        /// whether any is on the blocking list. A Win32Exception on MainModule falls back to
        /// ProcessName plus ".exe". Any other error skips that process. A null snapshot ends in the
        /// outer catch with false.
        /// </summary>
        private async Task<bool> IsBlockedByProcess()
        {
            return await Task.Run(() =>
                {
                    bool exceptionsThrown = false, blocked = false;
                    try
                    {
                        UILogger.Write(string.Format("Searching for blocking processes among {0} running processes", AllProcesses.Length), UILogger.Severity.Information);
                        foreach (var process in AllProcesses)
                        {
                            try
                            {
                                if (process.SessionId == SessionId)
                                {
                                    try
                                    {
                                        // Unlike ResolveProcessName this reads MainModule
                                        // directly, so the exception type decides whether the name
                                        // fallback below is tried.
                                        if (BlockingProcesses.Contains(process.MainModule.ModuleName.ToLower(CultureInfo.InvariantCulture)))
                                        {
                                            blocked = true;
                                        }
                                    }
                                    catch (Win32Exception e)
                                    {
                                        if (!exceptionLogged)
                                        {
                                            UILogger.Write(string.Format("An error occurred while checking MainModule.ModuleName for [Process: {0}]. Falling back to process name [Error: {1}] [ExceptionType: {2}]", 
                                                process.ProcessName, e.GetBaseException().Message, e.GetType()),
                                                UILogger.Severity.Errors);
                                            exceptionsThrown = true;
                                        }
                                        if (BlockingProcesses.Contains(process.ProcessName.ToLower(CultureInfo.InvariantCulture) + ".exe"))
                                        {
                                            blocked = true;
                                        }
                                    }
                                    catch (Exception e)
                                    {
                                        if (!exceptionLogged)
                                        {
                                            UILogger.Write(string.Format("An unhandled exception occurred while checking MainModule.ModuleName. [Error: {0}] [ExceptionType: {1}] [BaseExceptionType: {2}]",
                                                e.GetBaseException().Message, e.GetType(), e.GetBaseException().GetType()),
                                                UILogger.Severity.Errors);
                                            exceptionsThrown = true;
                                        }
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                if (!exceptionLogged)
                                {
                                    UILogger.Write("An error occurred while checking for blocked processes. [Error: " + e.GetBaseException().Message + "]", UILogger.Severity.Errors);
                                    exceptionsThrown = true;
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        if (!exceptionLogged)
                        {
                            UILogger.Write("An error occurred while checking for blocked processes. [Error: " + e.GetBaseException().Message + "]", UILogger.Severity.Errors);
                            exceptionsThrown = true;
                        }
                    }
                    // Setting the flag only after the whole pass means every error of the first
                    // failing pass is logged, and none after it.
                    if (exceptionsThrown)
                    {
                        exceptionLogged = true;
                    }
                    UILogger.Write(string.Format("Is blocked by process: {0}", blocked), UILogger.Severity.Information);
                    return blocked;
                });
        }

        /// <summary>
        /// Checks to see if presentation mode or quiet hours (alarms only or priority only)
        /// mode is enabled
        /// </summary>
        private static bool IsFocusAssistEnabled()
        {
            //Check if quiet hours (alert only or priority only) is enabled for the current user
            UILogger.Write("Getting Focus Assist state…", UILogger.Severity.Information);
            // Priority-only and alarms-only count as Do Not Disturb; any other state falls through
            // to the presentation-mode check.
            var focusAssistState = FocusAssistHelper.GetFocusAssistState();
            if (focusAssistState == FocusAssistHelper.FocusAssistState.PRIORITY_ONLY || focusAssistState == FocusAssistHelper.FocusAssistState.ALARMS_ONLY)
            {
                UILogger.Write("The user is in Do Not Disturb mode.", UILogger.Severity.Information);
                return true;
            }
            //Check if presentation mode is enabled for the current user
            if (FocusAssistHelper.IsPresentationModeEnabled())
            {
                UILogger.Write("The active window is fullscreen (Presentation mode enabled).", UILogger.Severity.Information);
                return true;
            }
            UILogger.Write("Focus Assist in not enabled.", UILogger.Severity.Information);
            return false;
        }

        /// <summary>
        /// Loads the settings XML and maps each child of the root by local name onto the fields and
        /// NotificationPolicy. Unknown elements are ignored. Enum.Parse, int.Parse and
        /// DateTime.Parse throw on bad values, and Load turns that into ErrorReadingSettings. The
        /// logo lookup below still runs when the settings file is missing.
        /// </summary>
        private void ReadSettings()
        {
            var settingsFile = new FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RallaTix", "UISettings", SETTINGS_FILENAME));
            if (settingsFile.Exists)
            {
                XDocument settings;
                // DTDs are ignored and the resolver is null, so a DOCTYPE in the file is skipped
                // and no external resource is fetched while loading.
                using (var reader = XmlReader.Create(settingsFile.FullName, new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null }))
                {
                    settings = XDocument.Load(reader);
                }
                foreach (var ele in settings.Root.Elements())
                {
                    switch (ele.Name.LocalName)
                    {
                        case "AppName":
                            AppName = ele.Value;
                            break;
                        case "InstallationMode":
                            // Enum.Parse is case-sensitive here and also accepts a numeric string,
                            // so "Install" or its underlying number both parse while "install"
                            // throws.
                            InstallationMode = (Enums.EngineMode)Enum.Parse(typeof(Enums.EngineMode), ele.Value);
                            break;
                        case "OrganizationName":
                            OrganizationName = ele.Value;
                            break;
                        case "BlockingProcesses":
                            // AddRange appends, so several BlockingProcesses elements add up into
                            // one list.
                            BlockingProcesses.AddRange(ParseProcessList(ele.Value));
                            break;
                        case "Timeout":
                            // Seconds, compared with RunningFor; for example 300 means the prompt
                            // acts after five minutes on screen.
                            NotificationPolicy.TimeOut = int.Parse(ele.Value);
                            break;
                        case "NotificationPolicy":
                            NotificationPolicy.Policy = (Enums.NotificationPolicy)Enum.Parse(typeof(Enums.NotificationPolicy), ele.Value);
                            break;
                        case "FocusAssistPolicy":
                            NotificationPolicy.FocusAssistPolicy = (Enums.FocusAssistPolicy)Enum.Parse(typeof(Enums.FocusAssistPolicy), ele.Value);
                            break;
                        case "DeferPolicy":
                            NotificationPolicy.DeferPolicy.Policy = (Enums.DeferPolicy)Enum.Parse(typeof(Enums.DeferPolicy), ele.Value);
                            break;
                        case "DeferPolicyDefaultAction":
                            NotificationPolicy.DeferPolicy.DefaultAction = (Enums.DeferPolicyDefaultAction)Enum.Parse(typeof(Enums.DeferPolicyDefaultAction), ele.Value);
                            break;
                        case "DeferCount":
                            NotificationPolicy.DeferPolicy.DeferCount = int.Parse(ele.Value);
                            break;
                        case "DeferUntil":
                            // Parsed with the invariant culture, so the file's date format does
                            // not depend on the machine's regional settings.
                            DeferUntil = DateTime.Parse(ele.Value, CultureInfo.InvariantCulture);
                            break;
                    }
                }
            }
            else
            {
                UILogger.Write("Unable to find the Settings file.", UILogger.Severity.Errors);
                settingsFileMissing = true;
                // The result goes out before Close so the waiting side sees SettingsFileMissing
                // rather than no result.
                WriteResult(NotificationResultFolder, SessionId, ErrorCode.SettingsFileMissing, "");
                Close();
            }
            try
            {
                var filepath = GetCompanyLogoPath();
                if (filepath != null)
                {
                    // Any failure here, including an unreadable or non-image file, is logged and
                    // leaves the default banner in place.
                    CompanyLogo = Image.FromFile(filepath);
                }
            }
            catch (Exception err)
            {
                UILogger.Write("Cannot load Company Logo: " + err.Message, UILogger.Severity.Errors);
            }
        }

        /// <summary>
        /// Search the company logo first in ProgramData folder. If not found search in the current working directory.
        /// </summary>
        /// <returns>Full file path or NULL if not found.</returns>
        public string GetCompanyLogoPath()
        {
            // Tests skip ProgramData so a machine-wide logo does not change the test run.
            if (!IsForTesting)
            {
                try
                {
                    FileInfo logoFile = new FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RallaTix", "Notification", COMPANY_LOGO_FILENAME));
                    if (logoFile.Exists)
                    {
                        return logoFile.FullName;
                    }
                }
                catch (Exception e)
                {
                    UILogger.Write("An error occurred while searching for the company logo in %ProgramData%: " + e.Message, UILogger.Severity.Errors);
                }
            }

            try
            {
                // The fallback folder is the one holding the executing assembly, not the process
                // working directory.
                FileInfo logoFile = new FileInfo(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), COMPANY_LOGO_FILENAME));
                if (logoFile.Exists)
                {
                    return logoFile.FullName;
                }
            }
            catch (Exception e)
            {
                UILogger.Write("An error occurred while searching for the company logo in the local folder: " + e.Message, UILogger.Severity.Errors);
            }

            return null;
        }

        /// <summary>
        /// Search the NotificationLocalization.xml file first in ProgramData folder. If not found search in the current working directory.
        /// </summary>
        /// <returns>Full file path or NULL if not found.</returns>
        public string GetLocalizedStringPath()
        {
            //Consider the ProgramData file only if in production, not for test
            if (!IsForTesting)
            {
                try
                {
                    FileInfo localizationFile = new FileInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RallaTix", "Notification", "NotificationLocalization.xml"));
                    if (localizationFile.Exists)
                    {
                        return localizationFile.FullName;
                    }
                }
                catch (Exception e)
                {
                    UILogger.Write("An error occurred while searching for the localization file in %ProgramData%: " + e.Message, UILogger.Severity.Errors);
                }
            }

            try
            {
                FileInfo localizationFile = new FileInfo(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), (IsForTesting ? "Test_" : "") + "NotificationLocalization.xml"));
                if (localizationFile.Exists)
                {
                    return localizationFile.FullName;
                }
            }
            catch (Exception e)
            {
                UILogger.Write("An error occurred while searching for the localization file in the current folder: " + e.Message, UILogger.Severity.Errors);
            }

            return null;
        }

        /// <summary>
        /// Splits on commas, drops empty entries and lowercases each entry. Spaces are not trimmed,
        /// so "a.exe,b.exe" gives two usable names while "a.exe, b.exe" keeps a leading space in
        /// the second.
        /// </summary>
        private List<string> ParseProcessList(string argument)
        {
            string[] phrases = argument.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            List<string> processNames = new List<string>();
            foreach (string phrase in phrases)
            {
                processNames.Add(phrase.ToLower(CultureInfo.InvariantCulture));
            }
            return processNames;
        }

        /// <summary>
        /// Fills AllProcesses synchronously so the first conflicting-apps list has data before any
        /// tick. It hides the snooze button when no deferral remains, applies the dark theme, sizes
        /// and sets the button texts, and fills the header and policy texts. Its deferral test uses
        /// "&lt;" for the date, while IsLastNotification uses "&lt;=".
        /// </summary>
        private async Task SetupForm()
        {
            AllProcesses = Process.GetProcesses();

            //Hide Defer if no defer
            if (NotificationPolicy.Policy != Enums.NotificationPolicy.Accept
                || (NotificationPolicy.DeferPolicy.Policy == Enums.DeferPolicy.Count && NotificationPolicy.DeferPolicy.DeferCount < 1)
                || (NotificationPolicy.DeferPolicy.Policy == Enums.DeferPolicy.Date && DeferUntil < DateTime.Now))
            {
                // Disabled as well as removed, so the button cannot raise a snooze by any path
                // once deferral is exhausted.
                BtnIgnore.Enabled = false;
                tableLayoutPanel1.Controls.Remove(BtnIgnore);
                tableLayoutPanel1.SetColumnSpan(BtnCloseAndUpdate, 2);
            }

            try
            {
                // Wrapped because the logo image came from an external file.
                PctBxLogo.Image = CompanyLogo;
            }
            catch (Exception) { }


            // Only colors and the two button icons change; the white icon variants keep the
            // buttons readable on the dark background.
            if (UseDarkTheme())
            {
                BackColor = DARK_MODE_BACKGROUND_COLOR;

                tableLayoutPanel1.BackColor = DARK_MODE_BACKGROUND_COLOR;
                tableLayoutPanel1.ForeColor = DARK_MODE_FOREGROUND_COLOR;

                PctBxLogo.BackColor = DARK_MODE_BACKGROUND_COLOR;

                TxtBxHeader.BackColor = DARK_MODE_BACKGROUND_COLOR;
                TxtBxHeader.ForeColor = Color.White;

                TxtBxPolicy.BackColor = DARK_MODE_BACKGROUND_COLOR;
                TxtBxPolicy.ForeColor = DARK_MODE_FOREGROUND_COLOR;

                TxtBxPolicyDeferCount.BackColor = DARK_MODE_BACKGROUND_COLOR;
                TxtBxPolicyDeferCount.ForeColor = DARK_MODE_FOREGROUND_COLOR;

                BtnCloseAndUpdate.BackColor = DARK_MODE_BACKGROUND_COLOR;
                BtnCloseAndUpdate.ForeColor = DARK_MODE_FOREGROUND_COLOR;
                BtnCloseAndUpdate.Image = Resources.update_white;

                BtnIgnore.BackColor = DARK_MODE_BACKGROUND_COLOR;
                BtnIgnore.ForeColor = DARK_MODE_FOREGROUND_COLOR;
                BtnIgnore.Image = Resources.snooze_white;
            }

            LblConflictingApps.Text = Translator.Translate(Language, Enums.LocalizableString.AllConflictingApps);

            var closeAndUpdateText = Translator.Translate(Language, GetCloseAndUpdateLocalizableString(InstallationMode));
            //Resize button text based on availabale space. If two lines needed, decrease size. Once fixed apply to button.
            var g = BtnCloseAndUpdate.CreateGraphics();
            Font textFont = BtnCloseAndUpdate.Font;
            int linesFilled, charactersFitted;
            g.MeasureString(closeAndUpdateText, textFont, new SizeF(BtnCloseAndUpdate.Width - 14, BtnCloseAndUpdate.Height / 2), null, out charactersFitted, out linesFilled);
            // Shrinks the font by 0.1 pt per pass until the text measures as one line; each pass
            // creates a new Font.
            while (linesFilled > 1)
            {
                textFont = new Font(textFont.FontFamily, textFont.SizeInPoints - 0.1F);
                g.MeasureString(closeAndUpdateText, textFont, new SizeF(BtnCloseAndUpdate.Width - 14, BtnCloseAndUpdate.Height / 2), null, out charactersFitted, out linesFilled);
            }
            BtnCloseAndUpdate.Font = textFont;
            BtnCloseAndUpdate.Text = closeAndUpdateText;

            BtnIgnore.Text = Translator.Translate(Language, GetSnoozeAndUpdateLocalizableString(InstallationMode));

            //Display the header
            TxtBxHeader.Text = ReplaceToken(_intentStrings.Header);

            // The await resumes on the UI thread, so the selection and focus changes below still
            // touch controls from that thread.
            await DisplayPolicyMessage();

            // Clears the selection and moves focus to the picture so the read-only header does not
            // open with its text highlighted.
            TxtBxHeader.SelectionStart = 0;
            TxtBxHeader.SelectionLength = 0;
            PctBxLogo.Focus();
        }

        /// <summary>
        /// RegistryCleanup and any unlisted mode reuse the Install wording.
        /// </summary>
        private Enums.LocalizableString GetCloseAndUpdateLocalizableString(Enums.EngineMode installationMode)
        {
            switch (installationMode)
            {
                case Enums.EngineMode.Install:
                    return Enums.LocalizableString.CloseAndInstall;
                case Enums.EngineMode.Uninstall:
                    return Enums.LocalizableString.CloseAndUninstall;
                case Enums.EngineMode.RegistryCleanup:
                    return Enums.LocalizableString.CloseAndInstall;
                case Enums.EngineMode.Update:
                    return Enums.LocalizableString.CloseAndUpdate;
            }

            return Enums.LocalizableString.CloseAndInstall;
        }

        /// <summary>
        /// Same mapping for the snooze button: RegistryCleanup and unlisted modes use the Install
        /// wording.
        /// </summary>
        private Enums.LocalizableString GetSnoozeAndUpdateLocalizableString(Enums.EngineMode installationMode)
        {
            switch (installationMode)
            {
                case Enums.EngineMode.Install:
                    return Enums.LocalizableString.SnoozeAndInstall;
                case Enums.EngineMode.Uninstall:
                    return Enums.LocalizableString.SnoozeAndUninstall;
                case Enums.EngineMode.RegistryCleanup:
                    return Enums.LocalizableString.SnoozeAndInstall;
                case Enums.EngineMode.Update:
                    return Enums.LocalizableString.SnoozeAndUpdate;
            }

            return Enums.LocalizableString.SnoozeAndInstall;
        }

        /// <summary>
        /// Called once from SetupForm and then on each tick. It refreshes the conflicting-apps
        /// combo, then rebuilds the policy text. The deferral text is a deferral sentence, a
        /// default-action sentence and the remaining time. Example: Timeout 300 with RunningFor 75
        /// leaves 225 seconds, shown as 3 minutes and 45 seconds.
        /// </summary>
        private async Task DisplayPolicyMessage()
        {
            //Get new running processes
            var allConflictingProcessNames = await GetAllConflictingProcessName();

            //Update processes list only if combo is not opend
            //Note: as a side effect, the two lists of running and conflicting processes will not match when the combo is open
            if (!CmbBxConflictingApps.DroppedDown && CmbBxConflictingApps.Items.Count != allConflictingProcessNames.Count)
            {
                CmbBxConflictingApps.Items.Clear();
                CmbBxConflictingApps.Items.AddRange(allConflictingProcessNames.ToArray());
                if (CmbBxConflictingApps.Items.Count > 0)
                {
                    CmbBxConflictingApps.SelectedIndex = 0;
                }
            }

            TxtBxPolicy.Text = ReplaceToken(_intentStrings.MainText);

            //Add Defer
            if (NotificationPolicy.Policy == Enums.NotificationPolicy.Accept)
            {
                // A deferral sentence appears only while deferrals remain: a positive count, or a
                // DeferUntil still in the future; the trailing space separates it from the
                // sentence appended below.
                if (NotificationPolicy.DeferPolicy.Policy == Enums.DeferPolicy.Count && NotificationPolicy.DeferPolicy.DeferCount > 0)
                {
                    TxtBxPolicyDeferCount.Text = ReplaceToken(_intentStrings.DeferralPolicyCount);
                    if (!TxtBxPolicyDeferCount.Text.EndsWith(" ")) TxtBxPolicyDeferCount.Text += " ";
                }
                else if (NotificationPolicy.DeferPolicy.Policy == Enums.DeferPolicy.Date && DeferUntil > DateTime.Now)
                {
                    TxtBxPolicyDeferCount.Text = ReplaceToken(_intentStrings.DeferralPolicyDate);
                    if (!TxtBxPolicyDeferCount.Text.EndsWith(" ")) TxtBxPolicyDeferCount.Text += " ";
                }
                else
                {
                    TxtBxPolicyDeferCount.Text = "";
                }
            }
            else
            {
                TxtBxPolicyDeferCount.Text = "";
            }

            // Clamped at zero, so after the timeout the text shows zero instead of a negative
            // span.
            var remainingTimeSpan = new TimeSpan(0, 0, Math.Max(0, NotificationPolicy.TimeOut - RunningFor));

            var remainingTime = ToReadableString(remainingTimeSpan);

            //Add timeout sentence
            if ( (NotificationPolicy.DeferPolicy.DefaultAction == Enums.DeferPolicyDefaultAction.Defer) && (!IsLastNotification))
            {
                TxtBxPolicyDeferCount.Text += ReplaceToken(_intentStrings.DefaultActionDefer);
            }
            else
            {
                TxtBxPolicyDeferCount.Text += ReplaceToken(_intentStrings.DefaultActionProceed);
            }

            // Two line breaks put the countdown in its own paragraph below the policy sentences.
            TxtBxPolicyDeferCount.Text += Environment.NewLine;
            TxtBxPolicyDeferCount.Text += Environment.NewLine;
            TxtBxPolicyDeferCount.Text += remainingTime;

        }

        /// <summary>
        /// Joins days, hours, minutes and seconds with translated unit names, singular for 1, and
        /// drops zero parts and the trailing separator. Example: 3725 seconds gives "1 hour, 2
        /// minutes, 5 seconds" in English. An empty result becomes the fixed English text "0
        /// seconds". On a formatting error it returns span.ToString().
        /// </summary>
        private string ToReadableString(TimeSpan span)
        {
            //See https://stackoverflow.com/questions/3996827/create-a-timespan-string-of-the-format-x-years-y-months-z-weeks-d-days-h-hours
            try
            {
                var str = string.Format("{0}{1}{2}{3}",
                                                    span.Duration().Days > 0
                                                        ? string.Format("{0:0} {1}, ", span.Days, Translator.Translate(Language, span.Days == 1 ? Enums.LocalizableString.Day : Enums.LocalizableString.Days))
                                                        : string.Empty,
                                                    span.Duration().Hours > 0
                                                        ? string.Format("{0:0} {1}, ", span.Hours, Translator.Translate(Language, span.Hours == 1 ? Enums.LocalizableString.Hour : Enums.LocalizableString.Hours))
                                                        : string.Empty,
                                                    span.Duration().Minutes > 0
                                                        ? string.Format("{0:0} {1}, ", span.Minutes, Translator.Translate(Language, span.Minutes == 1 ? Enums.LocalizableString.Minute : Enums.LocalizableString.Minutes))
                                                        : string.Empty,
                                                    span.Duration().Seconds > 0
                                                        ? string.Format("{0:0} {1}", span.Seconds, Translator.Translate(Language, span.Seconds == 1 ? Enums.LocalizableString.Second : Enums.LocalizableString.Seconds))
                                                        : string.Empty);

                if (str.EndsWith(", ")) str = str.Substring(0, str.Length - 2);

                if (string.IsNullOrEmpty(str)) str = "0 seconds";
                return str;
            }
            catch (Exception e)
            {
                UILogger.Write("An error occurred while formatting a TimeSpan: " + e.Message, UILogger.Severity.Errors);
            }

            return span.ToString();
        }

        /// <summary>
        /// Replaces the four tokens in turn. The date uses the current culture's short date format.
        /// If message is null, the exception is logged and null is returned.
        /// </summary>
        private string ReplaceToken(string message)
        {
            try
            {
                message = message.Replace("%OrganizationName%", OrganizationName);
                message = message.Replace("%ProductName%", AppName);
                message = message.Replace("%DeferralCount%", NotificationPolicy.DeferPolicy.DeferCount.ToString());
                message = message.Replace("%DeferralDate%", DeferUntil.ToShortDateString());
            }
            catch (Exception e)
            {
                UILogger.Write("An error occurred while replacing a token: " + e.Message, UILogger.Severity.Errors);
            }
            return message;
        }

        /// <summary>
        /// Reads AppsUseLightTheme for the current user, defaulting to 1 when the value is absent;
        /// 0 means dark. A missing key, or a value that is not a 32-bit integer and so fails the
        /// cast, also leads to the final return of true, the dark theme.
        /// </summary>
        private bool UseDarkTheme()
        {
            try
            {
                // The value for the key AppsUseLightTheme is either 0 or 1. 0 meaning the user wants dark mode.
                // So if the user has Light Mode activated we don't want to use the dark theme.
                using (RegistryKey key = Registry.CurrentUser)
                {
                    using (RegistryKey registeryKey = key.OpenSubKey("SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Themes\\Personalize", false))
                    {
                        if (registeryKey != null)
                        {
                            object o = registeryKey.GetValue("AppsUseLightTheme", 1);
                            int i = (int)o;
                            return (i == 0);
                        }
                    }
                }
            }
            catch (Exception) { }
            return true;
        }

        /// <summary>
        /// Writes one file named by the session id into the result folder, overwriting any earlier
        /// file. The first line is the integer code, followed by an optional message. Nothing is
        /// written when the folder does not exist, and write errors are only logged.
        /// </summary>
        internal static void WriteResult(DirectoryInfo notificationResultFolder, int sessionId, ErrorCode result, string errMsg = "")
        {
            if (notificationResultFolder.Exists)
            {
                try
                {
                    using (var sw = new StreamWriter(Path.Combine(notificationResultFolder.FullName, sessionId.ToString()), false)) //Overwrite result if exists
                    {
                        sw.WriteLine((int)result);
                        if (!string.IsNullOrEmpty(errMsg))
                        {
                            sw.Write(errMsg);
                        }
                    }
                }
                catch (Exception e)
                {
                    UILogger.Write("Unable to write notification result: " + e.Message, UILogger.Severity.Errors);
                }
            }
        }

        /// <summary>
        /// Reports CloseAndUpdate, then closes; used for the button, for the auto-close when
        /// blockers are gone, and for timeout outcomes.
        /// </summary>
        private void CloseAndUpdate()
        {
            UILogger.Write("Closing to " + InstallationModeShortName, UILogger.Severity.Information);
            WriteResult(NotificationResultFolder, SessionId, ErrorCode.CloseAndUpdate);
            Close();
        }

        /// <summary>
        /// Reports Ignore, then closes; only the snooze button and a timeout with the Defer default
        /// action lead here.
        /// </summary>
        private void SnoozeUpdate()
        {
            UILogger.Write("Closing to snooze " + InstallationModeShortName + ".", UILogger.Severity.Information);
            WriteResult(NotificationResultFolder, SessionId, ErrorCode.Ignore);
            Close();
        }
        
        /// <summary>
        /// Send the CloseMainWindow command to all selected processes
        /// </summary>
        /// <remarks>
        /// Args[1]: session id
        /// Args[2]..X: list of processes to close, one process name per argument, but the process name can contain spaces.
        /// </remarks>
        /// <param name="args"></param>
        public static void SendCloseMainWindow(string[] args)
        {
            try
            {
                var tasks = new List<Task>();
                var allproc = Process.GetProcesses().Where(p => p.SessionId == int.Parse(args[1]));
                for (int i = 2; i < args.Length; i++)
                {
                    using (IEnumerator<Process> en = allproc.GetEnumerator())
                    {
                        while (en.MoveNext())
                        {
                            // Declared inside the loop, so each started task captures its own
                            // process rather than the last one enumerated.
                            var process = en.Current;
                            try
                            {
                                // CompareTo is culture-sensitive and case-sensitive, so arguments
                                // must be given as lowercased file names with extension, for
                                // example "winword.exe".
                                if (args[i].CompareTo(ResolveProcessName(process)) == 0)
                                {
                                    UILogger.Write("Sending CloseMainWindow to process: " + args[i], UILogger.Severity.Information);
                                    tasks.Add(Task.Factory.StartNew(() =>
                                        {
                                            CloseProcess(process);
                                        }));
                                }
                            }
                            catch (Exception) { }
                        }
                    }
                }
                try
                {
                    Task.WaitAll(tasks.ToArray());
                }
                catch (AggregateException ae)
                {
                    // One log line per inner exception, each carrying the aggregate exception's
                    // message and its index.
                    for (int j = 0; j < ae.InnerExceptions.Count; j++)
                    {
                        UILogger.Write(string.Format("Aggregate exception #{0}: {1}", j, ae.Message), UILogger.Severity.Errors);
                    }
                }
                catch (Exception e)
                {
                    UILogger.Write(e.Message, UILogger.Severity.Errors);
                }
            }
            catch (Exception e)
            {
                UILogger.Write("An error occurred while sending CloseMainWindow command: " + e.Message, UILogger.Severity.Errors);
            }
        }

        /// <summary>
        /// Sends the CloseMainWindow to the specified process, wait 20 sec and then send a kill command.
        /// </summary>
        /// <param name="process"></param>
        private static void CloseProcess(Process process)
        {
            try
            {
                if (process.CloseMainWindow())
                {
                    UILogger.Write("Successfully sent.", UILogger.Severity.Information);
                    if (!process.WaitForExit(20000))
                    {
                        UILogger.Write("The user didn't close the application in the alloted time. Sending a kill command…", UILogger.Severity.Warning);
                        KillProcess(process);
                    }
                }
                else
                {
                    UILogger.Write("Command rejected.", UILogger.Severity.Information);
                    UILogger.Write("Killing process", UILogger.Severity.Information);
                    KillProcess(process);
                }
            }
            catch (Exception e)
            {
                UILogger.Write("An error occurred while sending CloseMainWindow to a process: " + process.ProcessName + ". " + e.Message, UILogger.Severity.Errors);
            }
        }

        /// <summary>
        /// Kill failures, such as a process that already exited or access being denied, are logged
        /// and not rethrown.
        /// </summary>
        private static void KillProcess(Process process)
        {
            try
            {
                process.Kill();
            }
            catch (Exception e)
            {
                UILogger.Write("Error while killing the process: " + e.Message, UILogger.Severity.Errors);
            }
        }

        /// <summary>
        /// Puts the window in the bottom-right corner of the working area of the screen that holds
        /// the form. This works only because the designer sets StartPosition to Manual. It is
        /// called again after every height change.
        /// </summary>
        private void SetWindowLocation()
        {
            Rectangle area = Screen.FromControl(this).WorkingArea;
            Location = new Point(area.Right - Size.Width, area.Bottom - Size.Height);
        }

        /// <summary>
        /// Runs as async void. In order, it resolves the result folder, reads settings, applies the
        /// Focus Assist policy, loads strings, picks the intent strings and awaits SetupForm. It
        /// then wires the timer and checks that AppName and the blocking list are present. Each
        /// failure writes its own result code before calling Close.
        /// </summary>
        private async void FrmUINotification_Load(object sender, EventArgs e)
        {
            UILogger.Write("Loading instance", UILogger.Severity.Information);
            NotificationResultFolder = GetUINotificationResultFolder();

            try
            {
                // Any exception from ReadSettings, for example a bad enum or number value, lands
                // in the catch below as ErrorReadingSettings with the exception message.
                ReadSettings(); ;
                if (settingsFileMissing)
                {
                    return;
                }
                UILogger.Write("Settings read", UILogger.Severity.Information);
            }
            catch (Exception ex)
            {
                UILogger.Write("Error in settings: " + ex.Message, UILogger.Severity.Information);
                WriteResult(NotificationResultFolder, SessionId, ErrorCode.ErrorReadingSettings, ex.Message);
                Close();
                return;
            }

            // Focus Assist matters only outside tests and when the policy is not Bypass. The
            // Postpone policy still shows the prompt on the last notification. Every other case
            // reports DoNotDisturb.
            if (IsFocusAssistEnabled() && !IsForTesting && NotificationPolicy.FocusAssistPolicy != Enums.FocusAssistPolicy.Bypass)
            {
                if (NotificationPolicy.FocusAssistPolicy == Enums.FocusAssistPolicy.Postpone && IsLastNotification)
                {
                    //do not close and continue anyway
                }
                else
                {
                    // Passes a freshly built result folder rather than NotificationResultFolder;
                    // both come from GetUINotificationResultFolder and give the same path.
                    WriteResult(GetUINotificationResultFolder(), SessionId, ErrorCode.DoNotDisturb);
                    UILogger.Write("Notification cancelled due to Focus Assist policy.", UILogger.Severity.Information);
                    Close();
                }
            }

            LoadLocalizedStrings();
            // Aligns Language with the strings actually loaded. For example, a request for an
            // unknown language that fell back to English makes later Translator.Translate calls
            // use English as well.
            Language = _localizedStrings.Culture.TwoLetterISOLanguageName;
            // RegistryCleanup and any other mode fall to the Install texts, matching the
            // button-text mappings.
            switch (InstallationMode)
            {
                case Enums.EngineMode.Install:
                    _intentStrings = _localizedStrings.InstallStrings;
                    break;
                case Enums.EngineMode.Uninstall:
                    _intentStrings = _localizedStrings.UninstallStrings;
                    break;
                case Enums.EngineMode.Update:
                    _intentStrings = _localizedStrings.UpdateStrings;
                    break;
                default:
                    _intentStrings = _localizedStrings.InstallStrings;
                    break;
            }

            await SetupForm();
            UILogger.Write("Setup done", UILogger.Severity.Information);
            // The handler is attached only after setup, and the timer is started by Shown, so no
            // tick can run before _intentStrings and the controls are ready.
            _timer.Tick += Timer_Tick;
            _timer.Interval = 1000;

            if (string.IsNullOrWhiteSpace(AppName))
            {
                UILogger.Write("Default AppName was not provided. Closing", UILogger.Severity.Errors);
                WriteResult(NotificationResultFolder, SessionId, ErrorCode.AppNameMissing);
                Close();
            }

            if (BlockingProcesses.Count == 0)
            {
                UILogger.Write("No blocking process. Closing.", UILogger.Severity.Information);
                WriteResult(NotificationResultFolder, SessionId, ErrorCode.BlockingProcessListEmpty);
                Close();
            }
        }

        /// <summary>
        /// Starting the timer and stopwatch here makes the timeout count only the time the prompt
        /// is on screen.
        /// </summary>
        private void FrmUINotification_Shown(object sender, EventArgs e)
        {
            UILogger.Write("Showing notification", UILogger.Severity.Information);
            _timer.Start();
            _runningTime.Start();
            SetWindowLocation();
        }

        /// <summary>
        /// The button's DialogResult is Cancel in the designer, but the result file written by
        /// CloseAndUpdate is what reports the choice.
        /// </summary>
        private void BtnCloseAndUpdate_Click(object sender, EventArgs e)
        {
            UILogger.Write(string.Format("User in session: {0} has clicked on Close And {1}", SessionId, InstallationModeShortName), UILogger.Severity.Information);
            CloseAndUpdate();
        }

        private void BtnIgnore_Click(object sender, EventArgs e)
        {
            UILogger.Write(string.Format("User in session: {0} has clicked on Snooze {1}", SessionId, InstallationModeShortName), UILogger.Severity.Information);
            SnoozeUpdate();
        }

        /// <summary>
        /// Stops the timer first because the awaits below hand control back to the message loop. It
        /// refreshes AllProcesses. Outside tests, if no blocking process remains it reports
        /// CloseAndUpdate and does not restart the timer. Otherwise, once the timeout has passed it
        /// decides the outcome, then redraws the message and restarts the timer.
        /// </summary>
        private async void Timer_Tick(object sender, EventArgs e)
        {
            _timer.Stop();
            AllProcesses = await GetAllRunningProcess();
            //Exit of no more process found
            if (!IsForTesting && !(await IsBlockedByProcess()))
            {
                UILogger.Write("There are no more opened conflicting processes.", UILogger.Severity.Information);
                CloseAndUpdate();
            }
            else
            {
                if (RunningFor >= NotificationPolicy.TimeOut)
                {
                    UILogger.Write("The notification has timed out.", UILogger.Severity.Information);
                    //Tiemout of close if default action is close and update or if last attempt
                    if (NotificationPolicy.Policy == Enums.NotificationPolicy.Require || (NotificationPolicy.DeferPolicy.Policy == Enums.DeferPolicy.Count && NotificationPolicy.DeferPolicy.DeferCount <= 0)
                    || (NotificationPolicy.DeferPolicy.Policy == Enums.DeferPolicy.Date && DeferUntil < DateTime.Now))
                    {
                        CloseAndUpdate();
                    }
                    else
                    {
                        if (NotificationPolicy.DeferPolicy.DefaultAction == Enums.DeferPolicyDefaultAction.Defer)
                        {
                            SnoozeUpdate();
                        }
                        else
                        {
                            CloseAndUpdate();
                        }
                    }
                }
                await DisplayPolicyMessage();
                _timer.Start();
            }
        }

        /// <summary>
        /// Shared by all three read-only text boxes. It counts lines from the index of the last
        /// character plus one and sizes the box to that many font lines plus 10 px plus the border.
        /// Example: font height 16, 5 lines, no border gives 90, which exceeds the 64 minimum, so
        /// the box grows. Smaller results leave the height unchanged.
        /// </summary>
        private void TxtBxPolicy_TextChanged(object sender, EventArgs e)
        {
            //https://stackoverflow.com/a/7522363/2881712
            TextBox textBox = (TextBox)sender;
            int line = textBox.GetLineFromCharIndex(textBox.TextLength) + 1;
            var delta = (textBox.Height - textBox.ClientSize.Height);
            int h = (textBox.Font.Height * line) + 10 + delta;
            if (h > textBox.MinimumSize.Height)
            {
                textBox.Height = h;
            }

            // The auto-sized form may have grown taller, up to its 1000 px maximum, so the window
            // is re-anchored to keep its bottom edge on the working area.
            SetWindowLocation();
        }
    }
}
