using System;
using System.Threading.Tasks;

namespace CalteVan.UIResources
{
    /// <summary>
    /// A command that runs an asynchronous delegate to its end before it can run again, and hands
    /// an exception of the delegate to the error callback instead of losing it in an async void.
    /// </summary>
    public class AccessibleAsyncRelayCommand : INotifyCanExecuteChanged
    {
        private readonly Func<Task> _execute;
        private readonly Action<Exception> _onError;
        private readonly Func<bool> _canExecute;
        private bool _isExecuting;

        public AccessibleAsyncRelayCommand(Func<Task> execute, Action<Exception> onError = null, Func<bool> canExecute = null)
        {
            _execute = execute ?? throw new ArgumentNullException(nameof(execute));
            _onError = onError;
            _canExecute = canExecute;
        }

        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter) => !_isExecuting && (_canExecute == null || _canExecute());

        public async void Execute(object parameter)
        {
            if (!CanExecute(parameter))
            {
                return;
            }

            _isExecuting = true;
            RaiseCanExecuteChanged();
            try
            {
                await _execute();
            }
            catch (Exception ex) when (_onError != null)
            {
                _onError(ex);
            }
            finally
            {
                _isExecuting = false;
                RaiseCanExecuteChanged();
            }
        }

        public void RaiseCanExecuteChanged() => CanExecuteChanged?.Invoke(this, EventArgs.Empty);
    }
}
