namespace AlroRex.ConfigApi.DTOs
{
    /// <summary>
    /// One field that changed on a settings save — name + old/new
    /// pair, plus whether the field holds a secret.
    /// </summary>
    public class SettingsFieldChange
    {
        /// <summary>
        /// When IsSecret is true, OldValue and NewValue hold secret material and need care before
        /// they are shown or logged.
        /// </summary>
        public string Name { get; set; }
        public string OldValue { get; set; }
        public string NewValue { get; set; }
        public bool IsSecret { get; set; }
    }
}
