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

        // The pictures are stored as their PNG bytes, which the framework's own resource reader reads, so that the
        // notification needs no other library beside it in a package folder.
        private static System.Drawing.Bitmap GetBitmap(string name) =>
            new System.Drawing.Bitmap(new System.IO.MemoryStream((byte[])ResourceManager.GetObject(name, resourceCulture)));

        internal static System.Drawing.Bitmap UI_Notification_Banner => GetBitmap("UI_Notification_Banner");

        internal static System.Drawing.Bitmap snooze_black => GetBitmap("snooze_black");

        internal static System.Drawing.Bitmap snooze_white => GetBitmap("snooze_white");

        internal static System.Drawing.Bitmap update_black => GetBitmap("update_black");

        internal static System.Drawing.Bitmap update_white => GetBitmap("update_white");
    }
}
