/*
 * Confirms a change of the Additional Content folder before settings are saved, and opens two
 * viewer dialogs that fill themselves from service clients. The confirmation first compares the
 * saved and edited folders, with empty values replaced by the default folder. When they differ, it
 * asks the content client for its inventory, and if files exist it asks whether to migrate them,
 * leave them or cancel. Its bool result tells the caller whether saving may continue. Each viewer
 * is shown modally, and its data is fetched once its content first renders; a load failure closes
 * the viewer and shows an error.
 */
using AlroRex.ConfigApi;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Settings;
using static PelbeFen.Enums;
using CalteVan.View;
using velveren.Logger.Extensions;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;

namespace CalteVan.ViewModel
{
    public partial class AdvancedTabViewModel : ViewModelBase
    {
        /// <summary>
        /// Returns true to let the save go ahead and false to block it. Empty or null folders fall
        /// back to the trimmed default, so the check is on effective folders. For example, a saved
        /// "" with default "D:\Content" and a new "d:\content" compare equal when case is ignored,
        /// so it returns true without any service call.
        /// </summary>
        private async Task<bool> ConfirmAdditionalContentFolderChangeAsync(CoreSettings settings)
        {
            string currentFolder;
            string newFolder;

            currentFolder = settings?.AdditionalContentRepository ?? string.Empty;
            currentFolder = currentFolder.Trim();
            newFolder = (AdvancedOptions?.AdditionalContentRepository ?? string.Empty).Trim();
            string defaultFolder = (AdvancedOptions?.DefaultAdditionalContentRepository ?? string.Empty).Trim();
            string currentEffective = string.IsNullOrEmpty(currentFolder) ? defaultFolder : currentFolder;
            string newEffective = string.IsNullOrEmpty(newFolder) ? defaultFolder : newFolder;

            if (string.Equals(currentEffective, newEffective, StringComparison.OrdinalIgnoreCase))
                return true;

            // Without the client nothing can be checked, so the save goes ahead and only a warning
            // is logged.
            if (_additionalContentClient == null)
            {
                _uiLogger?.LogWarning("The Additional Content folder changed but the service client is unavailable; existing content was not " + "migrated and references were left unchanged.");
                return true;
            }

            AlroRex.ConfigApi.DTOs.AdditionalContentInventoryResponse inventory;
            try
            {
                inventory = await _additionalContentClient.GetInventoryAsync(_cancellationToken).ConfigureAwait(true);
            }
            catch (Exception exception)
            {
                _uiLogger?.LogException("while checking existing additional content before a folder change", exception);
                // If the inventory can't be read, the user decides: Yes saves without migrating,
                // and any other answer blocks the save.
                MessageDialogResult decision = MessageDialogService.ShowWarning("The Additional Content folder is changing, but the existing content could not be checked.\n\n" + exception.Message + "\n\n" + "Save the new folder anyway without copying existing content?", "Additional Content", MessageDialogButton.YesNo);
                return decision == MessageDialogResult.Yes;
            }

            // Adds up the files across all product groups, counting a null inventory, product list
            // or file list as zero. For example, groups with 3 files and with null files give 3.
            int existingFileCount = inventory?.Products?.Sum((AdditionalContentProductGroup p) => p.Files?.Count ?? 0) ?? 0;

            if (existingFileCount == 0)
                return true;

            string path;
            // The path shown is the one the service reports, or the saved folder text if the
            // service gives none.
            path = (string.IsNullOrWhiteSpace(inventory?.RepositoryPath) ? currentFolder : inventory.RepositoryPath);

            MessageDialogResult answer = MessageDialogService.ShowQuestion("You changed the Additional Content folder.\n\n" + $"There are {existingFileCount} existing file(s) in:\n{path}\n\n" + "Yes - copy them to the new folder and update all product references\n" + "No - leave the existing content where it is (only new content uses the new folder)\n" + "Cancel - do not save", "Additional Content", MessageDialogButton.YesNoCancel);

            // None, such as a dialog closed without a choice, is treated like Cancel, so nothing
            // is saved.
            if (answer == MessageDialogResult.Cancel || answer == MessageDialogResult.None)
                return false;

            if (answer == MessageDialogResult.No)
                return true;

            try
            {
                // IsLoading stays true for the migration call, and the finally block resets it on
                // every exit path.
                IsLoading = true;

                // Passes the trimmed new folder as typed, not the effective one. When the folder
                // was cleared back to the default, an empty string is sent.
                AlroRex.ConfigApi.DTOs.AdditionalContentMigrateResponse migrate = await _additionalContentClient.MigrateAsync(newFolder, _cancellationToken).ConfigureAwait(true);

                if (migrate == null || !migrate.Success)
                {
                    string failureMessage = migrate?.Message ?? "The service did not return a result.";
                    MessageDialogResult saveAnyway = MessageDialogService.ShowError("The existing Additional Content could not be copied to the new folder.\n\n" + failureMessage + "\n\n" + "Save the new folder anyway without updating references?", "Additional Content", MessageDialogButton.YesNo);
                    return saveAnyway == MessageDialogResult.Yes;
                }

                _uiLogger?.LogInformation($"Migrated {migrate.FileCount} additional content file(s) to '{migrate.NewRoot}'.");
                return true;
            }
            catch (ConfigApiException exception) when (exception.StatusCode == 400)
            {
                // A 400 status is treated as the service rejecting the new folder. The save is
                // blocked outright and the user is told to choose another folder, rather than
                // being offered to save anyway.
                _uiLogger?.LogException("while validating the new Additional Content folder", exception);
                MessageDialogService.ShowError("The existing Additional Content could not be copied to the new folder.\n\n" + exception.Message + "\n\n" + "Choose a different empty local folder and try again.", "Additional Content", MessageDialogButton.OK);
                return false;
            }
            catch (Exception exception)
            {
                _uiLogger?.LogException("while migrating additional content to the new folder", exception);
                // Any other failure leaves the choice to the user, just as an unsuccessful migrate
                // response does.
                MessageDialogResult saveWithoutMigration = MessageDialogService.ShowError("The existing Additional Content could not be copied to the new folder.\n\n" + exception.Message + "\n\n" + "Save the new folder anyway without updating references?", "Additional Content", MessageDialogButton.YesNo);
                return saveWithoutMigration == MessageDialogResult.Yes;
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>
        /// There is no await in the body, so the method runs synchronously and returns only after
        /// the modal dialog has closed.
        /// </summary>
        public async void OpenLocalContentListDialogAsync()
        {

            LocalContentListDialogViewModel viewModel = new LocalContentListDialogViewModel(this.LoggerFactory);

            InformationDialogView dialog = new InformationDialogView();
            dialog.DataContext = viewModel;
            if (Owner != null)
                dialog.Owner = Owner;

            // The handler unsubscribes itself, so the load starts only on the first render. The
            // returned task is discarded because LoadLocalContentAsync handles its own exceptions.
            void OnContentRendered(object sender, EventArgs e)
            {
                dialog.ContentRendered -= OnContentRendered;
                _ = LoadLocalContentAsync(dialog, viewModel);
            }

            dialog.ContentRendered += OnContentRendered;

            // Listeners are told a dialog is open before ShowDialog blocks, and told it closed
            // after ShowDialog returns.
            IsDialogOpenEvent(true);
            dialog.ShowDialog();
            IsDialogOpenEvent(false);
        }

        /// <summary>
        /// Fetches the staged file list and passes it to the view model on the UI thread. On any
        /// failure, including cancellation through _cancellationToken, the dialog is closed first
        /// and the error is shown afterwards. A failure to close is only logged, so the error
        /// message still appears.
        /// </summary>
        private async Task LoadLocalContentAsync(InformationDialogView dialog, LocalContentListDialogViewModel viewModel)
        {
            try
            {
                AlroRex.ConfigApi.DTOs.LocalContentListResponse response = await _localContentClient.GetFilesAsync(_cancellationToken).ConfigureAwait(true);
                InvokeOnUIThread(() => viewModel?.LoadResponse(response));
            }
            catch (Exception ex)
            {
                InvokeOnUIThread(() =>
                {
                    try { dialog.Close(); }
                    catch (Exception closeEx)
                    {
                        _uiLogger?.LogException("while closing the staged content viewer after a load failure", closeEx);
                    }

                    MessageDialogService?.ShowError($"Unable to retrieve the Staged Content Repository file list.\n\n{ex.Message}", "Staged Content", MessageDialogButton.OK);
                });
            }
        }

        /// <summary>
        /// Follows the same open-then-load-on-first-render pattern as
        /// OpenLocalContentListDialogAsync, for the inventory window. This view model also receives
        /// the cancellation token.
        /// </summary>
        public async void OpenAdditionalContentInventoryDialogAsync()
        {

            CalteVan.ViewModel.Settings.Advanced.AdditionalContentInventoryViewModel viewModel = new CalteVan.ViewModel.Settings.Advanced.AdditionalContentInventoryViewModel(this.LoggerFactory, this._cancellationToken);

            CalteVan.View.Settings.Advanced.AdditionalContentInventoryWindow dialog = new CalteVan.View.Settings.Advanced.AdditionalContentInventoryWindow();
            dialog.DataContext = viewModel;
            if (Owner != null)
                dialog.Owner = Owner;

            void OnContentRendered(object sender, EventArgs e)
            {
                dialog.ContentRendered -= OnContentRendered;
                _ = LoadAdditionalContentInventoryAsync(dialog, viewModel);
            }

            dialog.ContentRendered += OnContentRendered;

            IsDialogOpenEvent(true);
            dialog.ShowDialog();
            IsDialogOpenEvent(false);
        }

        /// <summary>
        /// Mirrors LoadLocalContentAsync but uses the inventory call and hands the result to
        /// LoadInventory.
        /// </summary>
        private async Task LoadAdditionalContentInventoryAsync(CalteVan.View.Settings.Advanced.AdditionalContentInventoryWindow dialog, CalteVan.ViewModel.Settings.Advanced.AdditionalContentInventoryViewModel viewModel)
        {
            try
            {
                AlroRex.ConfigApi.DTOs.AdditionalContentInventoryResponse inventory = await _additionalContentClient.GetInventoryAsync(_cancellationToken).ConfigureAwait(true);
                InvokeOnUIThread(() => viewModel?.LoadInventory(inventory));
            }
            catch (Exception ex)
            {
                InvokeOnUIThread(() =>
                {
                    try { dialog.Close(); }
                    catch (Exception closeEx)
                    {
                        _uiLogger?.LogException("while closing the additional content viewer after a load failure", closeEx);
                    }

                    MessageDialogService?.ShowError($"Unable to retrieve the Additional Content Repository inventory.\n\n{ex.Message}", "Additional Content", MessageDialogButton.OK);
                });
            }
        }
    }
}
