/*
 * A view model for a one-value text entry dialog with an optional validator. Every edit of
 * InputText reruns the validator, stores any non-empty message it returns as the error, and makes
 * the OK command re-query CanOk, so OK is disabled while an error stands. OK validates once more
 * before setting DialogResult to true, and Cancel sets it to false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using AlroRex.UI.Services;
using CalteVan.UIResources;

namespace CalteVan.ViewModel
{
    public class InputDialogViewModel : ViewModelBase
    {
        private string _prompt;
        private string _inputText;
        private string _errorMessage;
        private bool _showHelpText;
        private List<string> _helpItems;
        private readonly Func<string, string> _validationFunc;
        /// <summary>
        /// Keyed by property name. Only the InputText key is used, and it never holds more than one
        /// message because ValidateInput removes the key before adding.
        /// </summary>
        private readonly Dictionary<string, List<string>> _errors = new();

        public string Prompt
        {
            get => _prompt;
            private set => SetProperty(ref _prompt, value);
        }

        public string InputText
        {
            get => _inputText;
            // Validation runs on every assignment, even when the value is unchanged. It must come
            // before RaiseCanExecuteChanged so that CanOk reads the new error state.
            set
            {
                SetProperty(ref _inputText, value);
                ValidateInput();
                ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
            }
        }

        public string ErrorMessage
        {
            get => _errorMessage;
            private set => SetProperty(ref _errorMessage, value);
        }

        public bool HasError => _errors.Any();

        public bool ShowHelpText
        {
            get => _showHelpText;
            private set => SetProperty(ref _showHelpText, value);
        }

        public List<string> HelpItems
        {
            get => _helpItems;
            private set => SetProperty(ref _helpItems, value);
        }

        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        public InputDialogViewModel(string title, string prompt, string defaultValue = "", Func<string, string>? validationFunc = null, IValidationService? validationService = null, IMessageDialogService? messageDialogService = null) : this(title, prompt, defaultValue, validationFunc, null, validationService, messageDialogService)
        {
        }

        /// <summary>
        /// A null title, prompt or default falls back to fixed text. Fields are written directly,
        /// so no change events fire during construction.
        /// </summary>
        public InputDialogViewModel(string title, string prompt, string defaultValue = "", Func<string, string>? validationFunc = null, List<string>? helpItems = null, IValidationService? validationService = null, IMessageDialogService? messageDialogService = null) : base(null)
        {
            Title = title ?? "Input";
            _prompt = prompt ?? "Enter value:";
            _inputText = defaultValue ?? string.Empty;
            _validationFunc = validationFunc;
            ValidationService = validationService;
            MessageDialogService = messageDialogService;
            _helpItems = helpItems ?? new List<string>();
            _showHelpText = _helpItems.Any();

            OkCommand = new DelegateCommand(OnOk, CanOk);
            CancelCommand = new DelegateCommand(OnCancel);

            // Initialize validation
            if (!string.IsNullOrEmpty(_inputText) && _validationFunc != null)
            {
                // Only a non-empty default is checked here, so an empty field starts with no error
                // and OK enabled. OnOk still rejects an empty value that the validator refuses.
                ValidateInput();
            }
        }

        /// <summary>
        /// Rebuilds the error from scratch: it drops the old entry and message, then records the
        /// validator's message if it returned one. HasError is raised by hand because it is
        /// computed from _errors.
        /// </summary>
        private void ValidateInput()
        {
            _errors.Remove(nameof(InputText));
            ErrorMessage = string.Empty;

            if (_validationFunc != null)
            {
                var validationError = _validationFunc(InputText);
                if (!string.IsNullOrEmpty(validationError))
                {
                    if (!_errors.ContainsKey(nameof(InputText)))
                    {
                        _errors[nameof(InputText)] = new List<string>();
                    }
                    _errors[nameof(InputText)].Add(validationError);
                    ErrorMessage = validationError;
                }
            }

            RaisePropertyChanged(nameof(HasError));
        }

        private bool CanOk()
        {
            return !HasError;
        }

        private void OnOk()
        {
            // Revalidates instead of trusting the last state, so an invalid value keeps the dialog
            // open with ErrorMessage shown.
            ValidateInput();
            if (!HasError)
            {
                DialogResult = true;
            }
        }

        private void OnCancel()
        {
            DialogResult = false;
        }
    }
}
