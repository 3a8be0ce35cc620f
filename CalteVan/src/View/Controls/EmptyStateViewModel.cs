using System.Windows.Input;
using TordeNia.Configuration;
using CalteVan.Wrapper;

namespace CalteVan.View.Controls
{
    /// <summary>
    /// View model for the empty state control that displays configuration-related messages
    /// when the service connection is not available.
    /// </summary>
    public class EmptyStateViewModel : NotifyDataErrorInfoBase
    {
        /// <summary>
        /// The secondary action fields have no initial value, so both stay null until a caller
        /// assigns them.
        /// </summary>
        private ICommand _command;
        private ICommand _secondaryCommand;
        private string _secondaryActionLabel;
        private ConfigurationTarget _configurationTarget;

        /// <summary>
        /// Title shown by the empty state.
        /// Defaults to "Service Not Connected".
        /// </summary>
        private string _title = "Service Not Connected";
        public string Title
        {
            get { return _title; }
            set
            {
                // Strings compare by value, so assigning identical text raises no change
                // notification.
                if (_title != value)
                {
                    _title = value;
                    RaisePropertyChanged(nameof(Title));
                }
            }
        }

        /// <summary>
        /// Message shown by the empty state.
        /// Defaults to "Configuration is required to enable product publishing."
        /// </summary>
        private string _message = "Configuration is required to enable product publishing.";
        public string Message
        {
            get { return _message; }
            set
            {
                if (_message != value)
                {
                    _message = value;
                    RaisePropertyChanged(nameof(Message));
                }
            }
        }

        /// <summary>
        /// Action button label.
        /// Defaults to "Configure Connection".
        /// </summary>
        private string _actionLabel = "Configure Connection";
        public string ActionLabel
        {
            get { return _actionLabel; }
            set
            {
                if (_actionLabel != value)
                {
                    _actionLabel = value;
                    RaisePropertyChanged(nameof(ActionLabel));
                }
            }
        }

        /// <summary>
        /// Command to execute when action button is clicked.
        /// </summary>
        public ICommand Command
        {
            get { return _command; }
            set
            {
                // Commands compare by reference, so only a different instance raises a
                // notification.
                if (_command != value)
                {
                    _command = value;
                    RaisePropertyChanged(nameof(Command));
                }
            }
        }

        /// <summary>
        /// Command to execute for a secondary (recovery) action button, if provided.
        /// </summary>
        public ICommand SecondaryCommand
        {
            get { return _secondaryCommand; }
            set
            {
                if (_secondaryCommand != value)
                {
                    _secondaryCommand = value;
                    RaisePropertyChanged(nameof(SecondaryCommand));
                }
            }
        }

        /// <summary>
        /// Label for the secondary (recovery) action button.
        /// </summary>
        public string SecondaryActionLabel
        {
            get { return _secondaryActionLabel; }
            set
            {
                if (_secondaryActionLabel != value)
                {
                    _secondaryActionLabel = value;
                    RaisePropertyChanged(nameof(SecondaryActionLabel));
                }
            }
        }

        /// <summary>
        /// Configuration target that the action button should navigate to.
        /// Used to determine navigation when the command is executed.
        /// </summary>
        public ConfigurationTarget ConfigurationTarget
        {
            get { return _configurationTarget; }
            set
            {
                if (_configurationTarget != value)
                {
                    _configurationTarget = value;
                    RaisePropertyChanged(nameof(ConfigurationTarget));
                }
            }
        }

        /// <summary>
        /// Apply configuration to the view model.
        /// </summary>
        /// <param name="result">Configuration result containing status and user-facing guidance.</param>
        /// <param name="configureCommand">Command to execute when user clicks configure action.</param>
        public void ApplyConfiguration(ConfigurationResult result, ICommand configureCommand)
        {
            // A null result changes nothing, including any secondary action set earlier.
            if (result == null)
            {
                return;
            }

            // Reset secondary action by default.
            SecondaryCommand = null;
            SecondaryActionLabel = null;

            // Set title based on configuration status.
            switch (result.Status)
            {
                case ConfigurationStatus.LicenseRestricted:
                    Title = "License Upgrade Required";
                    break;
                case ConfigurationStatus.ServiceNotConfigured:
                    Title = "Service Not Connected";
                    break;
                case ConfigurationStatus.Error:
                    Title = "Configuration Error";
                    break;
                // Any other status, including values added to the enum later, gets the same title
                // as ServiceNotConfigured.
                default:
                    Title = "Service Not Connected";
                    break;
            }

            // Only null falls back to the defaults; an empty string is kept and shown as empty.
            Message = result.Message ?? "Configuration is required to enable product publishing.";
            ActionLabel = result.ActionLabel ?? "Configure Connection";
            ConfigurationTarget = result.Target;
            // configureCommand is stored as given, including null.
            Command = configureCommand;
        }

        /// <summary>
        /// Reset the view model to default values.
        /// </summary>
        public void Reset()
        {
            // These literals must match the field initializers and the fallbacks in
            // ApplyConfiguration. SecondaryCommand and SecondaryActionLabel are left as they are.
            Title = "Service Not Connected";
            Message = "Configuration is required to enable product publishing.";
            ActionLabel = "Configure Connection";
            Command = null;
            ConfigurationTarget = ConfigurationTarget.None;
        }

        /// <summary>
        /// Copy final values from another EmptyStateViewModel.
        /// </summary>
        /// <param name="source">Source view model to copy from.</param>
        public void CopyFrom(EmptyStateViewModel source)
        {
            if (source == null)
            {
                return;
            }

            // Each setter notifies only on an actual difference, so copying equal values raises
            // nothing.
            Title = source.Title;
            Message = source.Message;
            ActionLabel = source.ActionLabel;
            ConfigurationTarget = source.ConfigurationTarget;
            // Command instances are shared with the source, not duplicated.
            Command = source.Command;
            SecondaryCommand = source.SecondaryCommand;
            SecondaryActionLabel = source.SecondaryActionLabel;
        }
    }
}
