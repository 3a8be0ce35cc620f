/*
 * Three admin enums. MessageDialogImage sets explicit numbers, keeping NeutralInformation at 65
 * apart from Information at 64.
 */
namespace CalteVan.ViewModel
{
    public enum ScriptManagementMode
    {
        All,
        CustomScriptsOnly,
        CatalogScriptsOnly
    }

    public enum MessageDialogImage
    {
        None = 0,
        Error = 16,
        Question = 32,
        Warning = 48,
        Information = 64,
        NeutralInformation = 65,
    }

    public enum LocalContentConflictResolution
    {
        Skip,
        Overwrite,
        KeepBoth
    }
}
