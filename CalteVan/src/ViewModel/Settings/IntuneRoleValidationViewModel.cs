using CalteVan.UIResources;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Input;
using AlroRex.Factories;
using velveren.Logger.Extensions;
using TordeNia.Intune;

namespace CalteVan.ViewModel.Settings
{
    #region ViewModels

    /// <summary>
    /// Represents a single Intune role required for the application integration.
    /// </summary>
    public class IntuneRoleViewModel : ViewModelBase
    {
        /// <summary>
        /// Gets or sets the name of the Intune role (e.g., API permission identifier).
        /// </summary>
        public string RoleName { get; set; }

        /// <summary>
        /// Gets or sets a human-readable description of the role and its purpose.
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets the resource path of the icon image representing the role's state.
        /// </summary>
        public string IconImage { get; set; }

        /// <summary>
        /// Gets or sets the text label associated with the current role state (e.g., Granted, Missing, Warning).
        /// </summary>
        public string IconStatus { get; set; }

        /// <summary>
        /// Passes no logger factory to the base, so role items have no logger of their own.
        /// </summary>
        public IntuneRoleViewModel()
            : base(null)
        {
        }
    }

    #endregion

    /// <summary>
    /// ViewModel for the Intune role validation screen.
    /// Displays role states returned by the connection test and exposes the URL of the app registration.
    /// </summary>
    public class IntuneRoleValidationViewModel : ViewModelBase
    {
        /// <summary>
        /// Key under which usage of this dialog is recorded.
        /// </summary>
        public override string? FeatureUsageKey => "IntuneRoleValidation";

        #region Private Stuff

        /// <summary>
        /// The application id is appended directly to this base, so it must end with the trailing
        /// slash.
        /// </summary>
        private string _appRegistrationBaseUrl = "https://entra.microsoft.com/#view/Microsoft_AAD_RegisteredApps/ApplicationMenuBlade/~/Overview/appId/";

        #endregion Private Stuff

        public IntuneRoleValidationViewModel(List<IntuneRoleState> roleStates, string applicationId, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            // Must be created before PopulateRoles runs, which clears and fills it.
            Roles = [];
            PopulateRoles(roleStates);

            OkCommand = new DelegateCommand(() =>
            {
                DialogResult = true;
            });

            // The id is concatenated without encoding; a null id yields the bare base URL.
            _appRegistrationUrl = _appRegistrationBaseUrl + applicationId;
        }

        #region Bindings

        /// <summary>
        /// URL to the Intune app registration for this integration.
        /// </summary>
        public string _appRegistrationUrl { get; }

        /// <summary>
        /// Collection of required Intune roles and their current state, populated for UI display.
        /// </summary>
        public ObservableCollection<IntuneRoleViewModel> Roles { get; }

        /// <summary>
        /// Closes the dialog and returns a positive result.
        /// </summary>
        public ICommand OkCommand { get; }

        /// <summary>
        /// Never assigned in the constructor, so this stays null.
        /// </summary>
        public ICommand OpenLinkCommand { get; }

        public ICommand OpenAppRegistrationCommand { get; }

        #endregion


        #region Methods

        /// <summary>
        /// Populates the role list used by the view, including state and optional guidance messages for over-privileged or unneeded permissions.
        /// </summary>
        /// <param name="roleStates">Role states returned from connectivity check.</param>
        private void PopulateRoles(List<IntuneRoleState> roleStates)
        {
            try
            {
                // The collection is always empty when called from the constructor; the clear only
                // matters if this method is called again.
                Roles.Clear();

                foreach (var role in roleStates)
                {
                    // Unneeded roles share one generic text, chosen by whether they are also
                    // over-privileged; all other roles look up a resource keyed by their own role
                    // name.
                    var description = Properties.Resources.ResourceManager.GetString(
                        role.IsUnneeded ? (role.IsOverPrivileged ? "OverPrivileged_Permission" : "Unneeded_Permission")
                                        : role.RoleName);

                    // Covers a missing resource key, so every role gets a visible description.
                    if (string.IsNullOrEmpty(description))
                    {
                        description = "Permission: " + role.RoleName;
                    }

                    // If the role is over-privileged and we have a recommended replacement present, add guidance inline.
                    if (role.IsOverPrivileged && roleStates.Exists(r => r.IsPresent && r.RoleName == role.RecommendedRole))
                    {
                        // The generic over-privileged text is expected to end so that this
                        // recommendation completes the sentence.
                        description += " " + role.RecommendedRole + " instead. Once you validate " + role.RecommendedRole + " is in place you can remove " + role.RoleName + ".";
                    }

                    string iconImagePath;
                    string iconStatus;

                    if (role.IsPresent)
                    {
                        // A present role that is surplus gets a warning rather than a check; a
                        // missing role shows red whatever its flags.
                        if (role.IsOverPrivileged || role.IsUnneeded)
                        {
                            iconImagePath = "/RallaTix-UI;component/UIResources/Yellow_Warning.png";
                            iconStatus = "Warning";
                        }
                        else
                        {
                            iconImagePath = "/RallaTix-UI;component/UIResources/Green_Check.png";
                            iconStatus = "Granted";
                        }
                    }
                    else
                    {
                        // Role not present
                        iconImagePath = "/RallaTix-UI;component/UIResources/Red_Cross.png";
                        iconStatus = "Missing";
                    }

                    //create instance of a view class
                    IntuneRoleViewModel intuneRoleViewModel = new IntuneRoleViewModel
                    {
                        RoleName = role.RoleName,
                        Description = description,
                        IconImage = iconImagePath,
                        IconStatus = iconStatus
                    };

                    // add each item to the observable collection
                    Roles.Add(intuneRoleViewModel);
                }
            }
            catch (Exception ex)
            {
                // Any failure stops the loop, so roles already added stay listed and the rest are
                // dropped. A null role list also lands here.
                _uiLogger?.LogError("An error occurred while gathering Intune connection state: " + ex.Message);
                MessageDialogService.ShowError(ex.Message, "Error");
            }
        }
        #endregion
    }
}
