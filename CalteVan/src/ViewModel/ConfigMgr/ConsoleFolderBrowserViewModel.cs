/*
 * View model for a dialog that lets the user pick, or create, a console folder under a fixed
 * "Applications" root. LoadAsync fetches the folder structure from the config service, rebuilds a
 * ConsoleFolderNode tree recursively, and reselects the earlier path or InitialFolder, falling
 * back to the root. Changes to IsLoading, SelectedNode and NewFolderName re-evaluate the three
 * commands' enabled state. Creating a folder calls the service, reloads the tree, then selects the
 * new folder and expands its ancestors, while OK and Cancel only set DialogResult.
 */
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using CalteVan.UIResources;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel.ConfigMgr
{
    public class ConsoleFolderBrowserViewModel : ViewModelBase
    {
        private readonly IConfigMgrService _configMgrService;

        private bool _isLoading;
        private string _selectedFolderPath;

        private ConsoleFolderNode _rootNode;
        private ConsoleFolderNode _selectedNode;

        private string _newFolderName;

        public override string FeatureUsageKey => "ConfigMgrConsoleFolderBrowser"; 


        public ConsoleFolderBrowserViewModel(IConfigMgrService configMgrService, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _configMgrService = configMgrService;

            // Matches RootFolderPath, so before any load the path already names the root.
            _selectedFolderPath = "Applications";

            InitializeCommands();
        }

        public string RootFolderPath => "Applications";

        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                // Commands are refreshed only on a real change; all three are disabled while
                // loading.
                if (SetProperty(ref _isLoading, value))
                {
                    RaiseCommandsCanExecuteChanged();
                }
            }
        }

        public string SelectedFolderPath
        {
            get => _selectedFolderPath;
            set => SetProperty(ref _selectedFolderPath, value);
        }

        public ConsoleFolderNode RootNode
        {
            get => _rootNode;
            set => SetProperty(ref _rootNode, value);
        }

        public ConsoleFolderNode SelectedNode
        {
            get => _selectedNode;
            set
            {
                if (SetProperty(ref _selectedNode, value))
                {
                    // Clearing the selection leaves SelectedFolderPath at its last value.
                    if (value != null)
                    {
                        SelectedFolderPath = value.FullPath;
                    }

                    RaiseCommandsCanExecuteChanged();
                }
            }
        }

        public string NewFolderName
        {
            get => _newFolderName;
            set
            {
                if (SetProperty(ref _newFolderName, value))
                {
                    RaiseCommandsCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Read by LoadAsync only while SelectedNode is null; once a node is selected, reloads
        /// prefer that node's path.
        /// </summary>
        public string InitialFolder { get; set; }

        public ICommand OkCommand { get; private set; }

        public ICommand CancelCommand { get; private set; }

        public ICommand CreateFolderCommand { get; private set; }


        private void InitializeCommands()
        {
            OkCommand = new DelegateCommand(OkExecute, () => !IsLoading && SelectedNode != null);
            CancelCommand = new DelegateCommand(CancelExecute, () => !IsLoading);
            // Errors are caught inside CreateFolderExecuteAsync, so the async lambda never throws
            // out of the command.
            CreateFolderCommand = new DelegateCommand(async () => await CreateFolderExecuteAsync(),
                () => !IsLoading && SelectedNode != null && !string.IsNullOrWhiteSpace(NewFolderName));
        }

        public override async Task LoadAsync()
        {
            IsLoading = true;

            try
            {
                // The path is captured before the rebuild because every node is replaced, and
                // reselection matches by path string rather than by node reference.
                var folderToSelect = SelectedNode?.FullPath ?? InitialFolder;

                var folders = await _configMgrService.GetConsoleFolderStructureAsync(0);

                // The root's name starts every FullPath, so a top-level folder "Tools" becomes
                // "Applications\Tools".
                var rootNode = new ConsoleFolderNode("Applications", null);
                PopulateTreeNode(folders, rootNode);

                RootNode = rootNode;
                rootNode.IsExpanded = true;

                // Runs after RootNode is assigned so the new tree is shown before the selection is
                // applied.
                SelectFolder(folderToSelect, rootNode);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error loading console folders", ex, "");
                ShowErrorDialog($"Failed to load console folders: {ex.Message}", "Load Error");

                // On failure the tree holds only the root, which is selected so OK stays usable.
                var rootNode = new ConsoleFolderNode("Applications", null);
                RootNode = rootNode;
                SelectedNode = rootNode;
            }
            finally
            {
                IsLoading = false;
            }
        }

        private void PopulateTreeNode(List<SmsConsoleFolder> folders, ConsoleFolderNode parentNode)
        {
            if (folders == null || !folders.Any())
            {
                return;
            }

            // Reorders the returned list in place, using the default comparer of SmsConsoleFolder.
            folders.Sort();

            foreach (var folder in folders)
            {
                var childNode = new ConsoleFolderNode(folder.Name, parentNode);

                parentNode.Children.Add(childNode);

                // Recursion depth equals the folder nesting depth.
                PopulateTreeNode(folder.ChildFolders, childNode);
            }
        }

        private void SelectFolder(string folderPath, ConsoleFolderNode root)
        {
            // An unknown or null path selects the root.
            var nodeToSelect = FindFolder(folderPath, root) ?? root;

            if (SelectedNode != null)
            {
                // The old node may belong to the previous tree; its flag is cleared anyway.
                SelectedNode.IsSelected = false;
            }

            nodeToSelect.IsSelected = true;
            SelectedNode = nodeToSelect;
        }

        private ConsoleFolderNode FindFolder(string folderPath, ConsoleFolderNode searchNode)
        {
            // Exact, case-sensitive ordinal comparison; the search is depth-first and the first
            // match in child order wins.
            if (searchNode.FullPath == folderPath)
            {
                return searchNode;
            }

            return searchNode.Children.Select(child => FindFolder(folderPath, child)).FirstOrDefault(match => match != null);
        }

        private async Task CreateFolderExecuteAsync()
        {
            try
            {
                if (SelectedNode == null || string.IsNullOrWhiteSpace(NewFolderName))
                {
                    return;
                }

                IsLoading = true;

                // For selected "Applications\Tools" and name "Web" this gives
                // "Applications\Tools\Web"; the name is not trimmed.
                var newFolderPath = $@"{SelectedNode.FullPath}\{NewFolderName}";
                await _configMgrService.CreateNewFolder(newFolderPath);

                // LoadAsync handles its own errors, so if the reload fails the tree is root-only
                // and the next line falls back to the root.
                await LoadAsync();
                SelectFolder(newFolderPath, RootNode);

                // Expands the new node and every ancestor up to the root so the new folder is
                // visible.
                var currentNode = SelectedNode;
                while (currentNode != null)
                {
                    currentNode.IsExpanded = true;
                    currentNode = currentNode.Parent;
                }

                // An empty name disables CreateFolderCommand until another name is typed.
                NewFolderName = string.Empty;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error creating new folder", ex, "");
                MessageDialogService.ShowError($"Failed to create folder: {ex.Message}", "Create Folder Error",
                    MessageDialogButton.OK);
            }
            finally
            {
                // LoadAsync already reset this flag; resetting here also covers the early-return
                // and error paths.
                IsLoading = false;
            }
        }

        private void OkExecute()
        {
            DialogResult = true;
        }

        private void CancelExecute()
        {
            DialogResult = false;
        }

        private void RaiseCommandsCanExecuteChanged()
        {
            ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)CancelCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)CreateFolderCommand).RaiseCanExecuteChanged();
        }
    }

    /// <summary>
    /// One tree node; a null parent marks the root.
    /// </summary>
    public class ConsoleFolderNode : ViewModelBase
    {
        private bool _isExpanded;
        private bool _isSelected;


        public ConsoleFolderNode(string name, ConsoleFolderNode parent)
            : base(null)
        {
            Name = name;
            Parent = parent;
            Children = new ObservableCollection<ConsoleFolderNode>();
        }

        public string Name { get; }

        public ConsoleFolderNode Parent { get; }

        public ObservableCollection<ConsoleFolderNode> Children { get; }

        /// <summary>
        /// Rebuilt from the parent chain on each read, for example root "Applications" with child
        /// "Tools" gives "Applications\Tools".
        /// </summary>
        public string FullPath => Parent == null ? Name : $@"{Parent.FullPath}\{Name}";

        public bool IsExpanded
        {
            get => _isExpanded;
            set => SetProperty(ref _isExpanded, value);
        }

        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }
    }
}
