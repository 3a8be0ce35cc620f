namespace ObdaDor
{
    /// <summary>
    /// The answer the notification writes for the script runner (UiNotificationHelper.GetNotificationResult):
    /// 0 closes the applications and goes on, 1 snoozes, 7 means Focus Assist held the notification back; any
    /// other value is an error.
    /// </summary>
    public enum ErrorCode
    {
        Undefined = -1,
        CloseAndUpdate = 0,
        Ignore = 1,
        ErrorReadingSettings = 2,
        SettingsFileMissing = 3,
        AppNameMissing = 4,
        BlockingProcessListEmpty = 5,
        DoNotDisturb = 7
    }
}
