/*
 * Backs an editable list of process names that is stored as a single '|'-separated string. The
 * constructor fills Items from the customized string, the default string or nothing. Adds come
 * from a comma-separated input dialog and are checked by ValidateProcessInput. Reset reloads the
 * default list. CustomizedProcessList turns Items back into the stored form, and gives an empty
 * string when the list matches the default set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using CalteVan.UIResources;

namespace CalteVan.ViewModel.ProcessList
{
    public class ManageProcessListViewModel : PickerDialogViewModelBase<ProcessItemWrapper>
    {
        private readonly string _defaultProcessList;

        public override string FeatureUsageKey => "ConflictingProcessManageList";

        public ManageProcessListViewModel(
            string customizedProcessList,
            string defaultProcessList,
            IValidationService validationService = null,
            IMessageDialogService messageDialogService = null,
            bool startEmpty = false) : base(null)
        {
            _defaultProcessList = defaultProcessList;
            ValidationService = validationService;
            MessageDialogService = messageDialogService;

            WindowWidth = 500;
            WindowHeight = 450;
            WindowTitle = "Manage Processes";
            ItemType = "processes";
            Target = "blocking process management";
            ShowCheckboxes = false;

            CanSelectNone = true;
            CanAdd = true;
            CanRemove = true;
            CanReset = true;

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Process Name",
                DataField = "Name",
                CellType = CellType.TextColumn,
                StartingWidth = 450,
                WrapText = true
            });

            // If startEmpty is set, the list starts empty. Otherwise a null or empty customized
            // list falls back to the default. This matches the empty string that
            // CustomizedProcessList returns for a default list.
            LoadProcessList(startEmpty ? string.Empty : string.IsNullOrEmpty(customizedProcessList) ? defaultProcessList : customizedProcessList);
        }

        public string CustomizedProcessList
        {
            get
            {
                // Order is ignored when comparing with the default. For example, with default
                // "a|b", items [b, a] pass IsDefault and give "" rather than "b|a".
                var currentList = Items.Select(item => item.Name).ToList();
                if (IsDefault(currentList))
                    return string.Empty;
                return string.Join("|", currentList);
            }
        }

        protected override bool ItemFilterCheck(ProcessItemWrapper item)
        {
            if (string.IsNullOrWhiteSpace(Filter)) return true;
            // The filter matches substrings without regard to case, so "note" matches "Notepad".
            return item.Name.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        public override Task LoadAsync()
        {
            return Task.CompletedTask;
        }

        protected override void OnAddExecute()
        {
            try
            {
                // ValidateProcessInput is passed as the dialog's validator, so the input has
                // already been checked before it returns here.
                var input = MessageDialogService.ShowInput(
                    "Add Processes",
                    "Enter a comma separated list of processes to add:",
                    "",
                    ValidateProcessInput
                );

                if (!string.IsNullOrEmpty(input))
                {
                    var newProcesses = SplitProcessString(input, ',');
                    foreach (var process in newProcesses)
                    {
                        // Validation does not catch repeats inside one input. For "x,x", the first
                        // "x" is added and the second is skipped here, because it now exists in
                        // Items.
                        if (!ProcessExists(process))
                        {
                            var newItem = new ProcessItemWrapper(process);
                            Items.Add(newItem);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageDialogService.ShowError(ex.Message);
            }
        }

        protected override void OnResetToDefaultExecute()
        {
            try
            {
                LoadProcessList(_defaultProcessList);
            }
            catch (Exception ex)
            {
                MessageDialogService.ShowError(ex.Message);
            }
        }

        private string ValidateProcessInput(string input)
        {
            if (string.IsNullOrWhiteSpace(input))
                return "Please enter at least one process name.";

            // A name is rejected if it contains any character that is not allowed in a file name.
            // A name that already exists (ignoring case) rejects the whole input.
            var processes = SplitProcessString(input, ',');
            if (!processes.Any())
                return "Please enter at least one valid process name.";

            foreach (var process in processes)
            {
                if (!string.IsNullOrWhiteSpace(process))
                {
                    var invalidChars = System.IO.Path.GetInvalidFileNameChars();
                    if (process.Any(c => invalidChars.Contains(c)))
                        return $"Process name '{process}' contains invalid characters.";

                    if (ProcessExists(process))
                        return $"Process '{process}' already exists in the list.";
                }
            }

            return null;
        }

        private void LoadProcessList(string processList)
        {
            // Items is cleared first, so loading replaces the list instead of adding to it.
            Items.Clear();
            var processes = SplitProcessString(processList, '|');
            foreach (var process in processes)
            {
                var item = new ProcessItemWrapper(process);
                Items.Add(item);
            }
        }

        private List<string> SplitProcessString(string list, char separator)
        {
            var result = new List<string>();
            if (string.IsNullOrEmpty(list))
                return result;

            // Entries that are empty or only whitespace are dropped, and the rest are trimmed. For
            // example, " a | |b " gives [a, b].
            var parts = list.Split(new[] { separator }, StringSplitOptions.RemoveEmptyEntries);
            foreach (var part in parts)
            {
                if (!string.IsNullOrWhiteSpace(part))
                    result.Add(part.Trim());
            }
            return result;
        }

        private bool ProcessExists(string item)
        {
            return Items.OfType<ProcessItemWrapper>()
                .Any(p => string.Compare(p.Name, item, StringComparison.OrdinalIgnoreCase) == 0);
        }

        private bool IsDefault(List<string> processList)
        {
            // Count plus membership decides equality. List.Contains compares with case, so "Foo"
            // does not match a default "foo".
            var defaultProcessList = SplitProcessString(_defaultProcessList, '|');
            if (processList.Count != defaultProcessList.Count)
                return false;

            foreach (var item in processList)
            {
                if (!defaultProcessList.Contains(item))
                    return false;
            }
            return true;
        }
    }
}
