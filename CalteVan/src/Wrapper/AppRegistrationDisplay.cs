namespace CalteVan.Wrapper
{
    /// <summary>
    /// One existing app registration offered for the e-mail report's OAuth sign-in
    /// (SmtpSettingsModelWrapper.ExistingAppRegistrations).
    /// </summary>
    public class AppRegistrationDisplay
    {
    }
}
