using System.Text;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;

namespace AlroRex.Helpers;

public class UIHelper
{

    /// <summary>
    /// Displays a message dialog with a list of misconfigured items to the user. The user can choose to cancel or continue despite the warnings.
    /// </summary>
    public static MessageDialogResult DisplayWarningMessage(MisconfiguredItemCollection misconfiguredItems,
                                                            IMessageDialogService messageDialogService,
                                                            string messagePreFix)
    {
        var messageText = new StringBuilder(messagePreFix);

        foreach (var mi in misconfiguredItems)
        {
            // Each item gets its own paragraph. Underscores in the tab name are shown as spaces,
            // so a value named A_B reads "A B".
            messageText.Append($"\r\n\r\n• {mi.Text} [{mi.Tab.ToString().Replace("_", " ")}]");
        }

        var dialogResult = messageDialogService.Show(
            messageText.ToString(),
            "Please, review your settings…",
            MessageDialogButton.OKCancel
        );
        // An empty collection still shows a dialog containing only the prefix.
        return dialogResult;
    }
}
