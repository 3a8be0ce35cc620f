using CalteVan.UIResources;
using System;
using System.Globalization;
using System.Text;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// The state of a progress window or overlay: title, message, bar, details and the Cancel
    /// button, which raises <see cref="Canceled"/> once.
    /// </summary>
    public class ProgressViewModel : BindableBase
    {
        private readonly StringBuilder _details = new StringBuilder();
        private string _title;
        private string _message;
        private bool _isIndeterminate = true;
        private double _maximum = 100;
        private double _progressValue;
        private bool _isCancelable;
        private bool _isDetailsVisible;
        private bool _isCanceled;

        public ProgressViewModel()
        {
            CancelCommand = new DelegateCommand(Cancel, () => IsCancelable && !_isCanceled);
        }

        /// <summary>Raised when the user cancels.</summary>
        public event EventHandler Canceled;

        public string Title { get => _title; set => SetProperty(ref _title, value); }

        public string Message { get => _message; set => SetProperty(ref _message, value); }

        public bool IsIndeterminate { get => _isIndeterminate; set => SetProperty(ref _isIndeterminate, value); }

        public double Maximum { get => _maximum; set => SetProperty(ref _maximum, value); }

        public double ProgressValue { get => _progressValue; set => SetProperty(ref _progressValue, value); }

        public bool IsDetailsVisible { get => _isDetailsVisible; set => SetProperty(ref _isDetailsVisible, value); }

        public bool IsCancelable
        {
            get => _isCancelable;
            set
            {
                if (SetProperty(ref _isCancelable, value))
                {
                    ((DelegateCommand)CancelCommand).RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>The detail lines added so far, one a line.</summary>
        public string Details => _details.ToString();

        public ICommand CancelCommand { get; }

        /// <summary>Adds a line to the details, with the local time in front unless told otherwise.</summary>
        public void AppendDetail(string message, bool timestamp = true)
        {
            if (_details.Length > 0)
            {
                _details.AppendLine();
            }

            if (timestamp)
            {
                _details.Append(DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture)).Append("  ");
            }

            _details.Append(message);
            RaisePropertyChanged(nameof(Details));
        }

        private void Cancel()
        {
            _isCanceled = true;
            ((DelegateCommand)CancelCommand).RaiseCanExecuteChanged();
            Canceled?.Invoke(this, EventArgs.Empty);
        }
    }
}
