using static PelbeFen.Enums;

namespace AlroRex.UI.Services
{
    /// <summary>
    /// What <see cref="IMessageDialogService.ShowQuestionWithSuppression"/> returns: the button the
    /// user chose and whether "Do not show this message again." was ticked.
    /// </summary>
    public class SuppressibleDialogResult
    {
        public MessageDialogResult Result { get; set; }

        public bool DoNotShowAgain { get; set; }
    }
}
