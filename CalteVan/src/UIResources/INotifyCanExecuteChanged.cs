/*
 * An ICommand whose callers can raise CanExecuteChanged on demand, so bound controls re-query it.
 */
using System.Windows.Input;

namespace CalteVan.UIResources
{
    public interface INotifyCanExecuteChanged : ICommand
    {
        void RaiseCanExecuteChanged();
    }
}
