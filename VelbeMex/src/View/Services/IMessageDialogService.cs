using static PelbeFen.Enums;

namespace VelbeMex.View.Services
{
  /// <summary>
  /// Message boxes as the view models of this part ask for them; MessageDialogService shows them.
  /// </summary>
  public interface IMessageDialogService
  {
    MessageDialogResult Show( string messageText );
    MessageDialogResult Show( string messageText, string caption, MessageDialogButton button );
    MessageDialogResult ShowError( string messageText, string caption, MessageDialogButton button = MessageDialogButton.OK );
    MessageDialogResult ShowQuestion( string messageText, string caption, MessageDialogButton button );
  }
}
