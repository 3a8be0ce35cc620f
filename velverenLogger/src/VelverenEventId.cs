namespace velveren.Logger
{
    /// <summary>
    /// This enum is used to specify EventIds when logging log messages with the Microsoft.Extensions.Logger
    /// </summary>
    public enum VelverenEventId
    {
        //info
        StartOfSync = 1000,

        //dialog
        SuccessfullyChangedUpdate = 2000,

        //errors
        UnsuccessfullyChangedUpdate = 3000,
        /// <summary>
        /// Numbers are explicit because log consumers filter on them, so changing or reusing a
        /// value breaks existing filters; the 3000 block holds errors.
        /// </summary>
        SyncFailed = 3001,
        LicenseProblem = 3002,
        CatalogNotTrusted = 3003,

        UnsuccessfullyChangedApplication = 3004,
        SccmConsoleMissing = 3005,
        UnsuccessfullyChangedIntuneApp = 3006,
        UnsuccessfullyChangedIntuneUpdate = 3007,
        //warnings

        
        CatalogSignDateInvalid=3008,
        //dialog
        SuccessfullyChangedApplication= 4000,
        /// <summary>
        /// Intune app and update successes get their own thousands rather than following 4000.
        /// </summary>
        SuccessfullyChangedIntuneApp=5000,
        SuccessfullyChangedIntuneUpdate=6000,

        //info
        EndOfSync= 9000,

        //generic error
        GenericFailure = 9001
    }
}
