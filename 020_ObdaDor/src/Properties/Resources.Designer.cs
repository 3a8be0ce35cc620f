namespace ObdaDor.Properties
{
    /// <summary>
    /// The notification's pictures (Resources.resx).
    /// </summary>
    internal class Resources
    {
        private static System.Resources.ResourceManager resourceMan;

        private static System.Globalization.CultureInfo resourceCulture;

        internal static System.Resources.ResourceManager ResourceManager =>
            resourceMan ??= new System.Resources.ResourceManager("ObdaDor.Properties.Resources", typeof(Resources).Assembly);

        internal static System.Globalization.CultureInfo Culture
        {
            get => resourceCulture;
            set => resourceCulture = value;
        }

        internal static System.Drawing.Bitmap UI_Notification_Banner => (System.Drawing.Bitmap)ResourceManager.GetObject("UI_Notification_Banner", resourceCulture);

        internal static System.Drawing.Bitmap snooze_black => (System.Drawing.Bitmap)ResourceManager.GetObject("snooze_black", resourceCulture);

        internal static System.Drawing.Bitmap snooze_white => (System.Drawing.Bitmap)ResourceManager.GetObject("snooze_white", resourceCulture);

        internal static System.Drawing.Bitmap update_black => (System.Drawing.Bitmap)ResourceManager.GetObject("update_black", resourceCulture);

        internal static System.Drawing.Bitmap update_white => (System.Drawing.Bitmap)ResourceManager.GetObject("update_white", resourceCulture);
    }
}
