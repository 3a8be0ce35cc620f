/*
 * Shows WPF message boxes behind the dialog-service interface. It converts between that
 * interface's button and result enums and the MessageBox ones by plain numeric casts. The error
 * and question variants differ only in the icon passed to MessageBox.
 */
using static PelbeFen.Enums;
using System.Windows;

namespace VelbeMex.View.Services
{
  public class MessageDialogService : IMessageDialogService
  {
    #region Conversion Methods
    /// <summary>
    /// These casts rely on the RallaTix enums sharing numeric values with MessageBoxButton and
    /// MessageBoxResult.
    /// </summary>
    private MessageBoxButton DialogToMessageDialogButton( MessageDialogButton dialogButton ) => (MessageBoxButton)dialogButton;
    /// <summary>
    /// A C# enum cast does no range check, so a result with no matching member becomes an unnamed
    /// enum value rather than failing.
    /// </summary>
    private MessageDialogResult MessageBoxToDialogResult( MessageBoxResult messageBoxResult ) => (MessageDialogResult)messageBoxResult;
    #endregion

    /// <summary>
    /// This overload discards what MessageBox returns and always reports OK.
    /// </summary>
    public MessageDialogResult Show( string messageText )
    {
      MessageBox.Show( messageText );
      return MessageDialogResult.OK;
    }
    public MessageDialogResult Show( string messageText, string caption, MessageDialogButton button )
      => MessageBoxToDialogResult( MessageBox.Show( messageText, caption, DialogToMessageDialogButton( button ) ) );

    /// <summary>
    /// MessageBoxImage.Hand is the stop or error icon.
    /// </summary>
    public MessageDialogResult ShowError( string messageText, string caption, MessageDialogButton button )
      => MessageBoxToDialogResult( MessageBox.Show( messageText, caption, DialogToMessageDialogButton( button ), MessageBoxImage.Hand ) );

    public MessageDialogResult ShowQuestion( string messageText, string caption, MessageDialogButton button )
      => MessageBoxToDialogResult( MessageBox.Show( messageText, caption, DialogToMessageDialogButton( button ), MessageBoxImage.Question ) );
  }
}
