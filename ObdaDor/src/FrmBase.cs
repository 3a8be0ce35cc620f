/*
 * Shared base window with helpers that derived forms call: finding and loading a company logo,
 * detecting Focus Assist or a fullscreen app, reading the current user's app theme, and placing
 * the window in the screen's bottom-right corner. The logo lookup checks a shared data folder
 * before the folder of the running assembly. SetupCompanyLogo replaces the embedded default image
 * only when a file is found and loads. All helpers log or swallow errors instead of throwing.
 */
using evlaDex.Shared.Models;
using Microsoft.Win32;
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Reflection;

namespace ObdaDor
{
    public class FrmBase : Form
    {
        /// <summary>
        /// The name has no extension, so only a file with exactly this name is found.
        /// </summary>
        public const string COMPANY_LOGO_FILENAME = "CompanyLogo";

        protected readonly Stopwatch _runningTime = new Stopwatch();
        protected readonly Timer _timer = new Timer();
        /// <summary>
        /// Colors for the dark theme that derived forms can apply when UseDarkTheme returns true.
        /// </summary>
        protected readonly Color DARK_MODE_BACKGROUND_COLOR = Color.FromArgb(42, 40, 39);
        protected readonly Color DARK_MODE_FOREGROUND_COLOR = Color.Silver;
        protected LocalizedNotificationStrings _intentStrings;
        protected LocalizedNotificationSettings _localizedStrings;
        protected bool exceptionLogged = false;
        /// <summary>
        /// Embedded default image. It stays in place when no logo file is found or loading it
        /// fails.
        /// </summary>
        protected Image CompanyLogo { get; set; } = Properties.Resources.UI_Notification_Banner;
        protected bool IsForTesting { get; set; } = false;

        /// <summary>
        /// Looks first under ProgramData\RallaTix\Notification (skipped when IsForTesting), then
        /// beside the executing assembly. Returns the first existing file's full path, or null when
        /// neither exists. Errors are logged rather than thrown, so a failure in one place still
        /// lets the other be searched.
        /// </summary>
        public string GetCompanyLogoPath()
        {
            // In testing mode only the assembly folder is searched, so tests don't pick up a
            // machine-wide logo.
            if (!IsForTesting)
            {
                try
                {
                    var logoFile = new FileInfo(Path.Combine(
                        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                        "RallaTix", "Notification", COMPANY_LOGO_FILENAME
                    ));

                    if (logoFile.Exists)
                    {
                        return logoFile.FullName;
                    }
                }
                catch (Exception ex)
                {
                    UILogger.Write($"An error occurred while searching for the company logo in %ProgramData%: {ex.Message}", UILogger.Severity.Errors);
                }
            }

            try
            {
                // Uses the folder of the assembly that contains this class as the fallback
                // location.
                var exePath = Assembly.GetExecutingAssembly().Location;
                var logoFile = new FileInfo(Path.Combine(Path.GetDirectoryName(exePath), COMPANY_LOGO_FILENAME));

                if (logoFile.Exists)
                {
                    return logoFile.FullName;
                }
            }
            catch (Exception ex)
            {
                UILogger.Write($"An error occurred while searching for the company logo in the local folder: {ex.Message}", UILogger.Severity.Errors);
            }

            return null;
        }

        /// <summary>
        /// Returns true when notifications should be held back. The Focus Assist state is checked
        /// first and presentation mode second. Any other Focus Assist state counts as not enabled.
        /// </summary>
        protected static bool IsFocusAssistEnabled()
        {
            UILogger.Write("Getting Focus Assist state…", UILogger.Severity.Information);
            var focusAssistState = FocusAssistHelper.GetFocusAssistState();

            if (focusAssistState == FocusAssistHelper.FocusAssistState.PRIORITY_ONLY ||
                focusAssistState == FocusAssistHelper.FocusAssistState.ALARMS_ONLY)
            {
                UILogger.Write("The user is in Do Not Disturb mode.", UILogger.Severity.Information);
                return true;
            }

            if (FocusAssistHelper.IsPresentationModeEnabled())
            {
                UILogger.Write("The active window is fullscreen (Presentation mode enabled).", UILogger.Severity.Information);
                return true;
            }

            UILogger.Write("Focus Assist in not enabled.", UILogger.Severity.Information);
            return false;
        }

        /// <summary>
        /// Reads AppsUseLightTheme from the current user's hive. A value of 0 gives true and 1
        /// gives false. A missing value defaults to 1, so the result is false. A missing key, a
        /// non-integer value (the cast throws) or any other error returns true.
        /// </summary>
        protected static bool UseDarkTheme()
        {
            try
            {
                using (var hklm = Registry.CurrentUser)
                {
                    using (var subKey = hklm.OpenSubKey(
                        @"SOFTWARE\Microsoft\Windows\CurrentVersion\Themes\Personalize",
                        writable: false))
                    {
                        if (subKey != null)
                        {
                            return (int)subKey.GetValue("AppsUseLightTheme", 1) == 0;
                        }
                    }
                }
            }
            catch
            {
            }

            return true;
        }

        protected void SetupCompanyLogo()
        {
            try
            {
                string companyLogoPath = GetCompanyLogoPath();

                if (companyLogoPath != null)
                {
                    // The loaded image replaces the embedded default for the rest of this form's
                    // life.
                    CompanyLogo = Image.FromFile(companyLogoPath);
                }
            }
            catch (Exception exception)
            {
                // On failure the embedded default logo is kept.
                UILogger.Write("Cannot load Company Logo: " + exception.Message, UILogger.Severity.Errors);
            }
        }

        /// <summary>
        /// Call this after the final Size is set, because it uses the current Size. Example: a
        /// working area of 1920x1040 and a size of 400x150 give a location of (1520, 890).
        /// </summary>
        protected void SetWindowLocation()
        {
            // WorkingArea leaves out the taskbar, so the window sits just above it on the screen
            // that shows this form.
            var screenBounds = Screen.FromControl(this).WorkingArea;
            Location = new Point(screenBounds.Right - Size.Width, screenBounds.Bottom - Size.Height);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(800, 450);
            Text = "FrmBase";
        }
        #endregion
    }
}
