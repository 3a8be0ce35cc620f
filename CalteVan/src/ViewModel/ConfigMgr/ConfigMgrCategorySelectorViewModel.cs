using AlroRex.Services.Interfaces;
using CalteVan.UIResources;
using CalteVan.Wrapper.Interfaces;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel.ConfigMgr
{
    /// <summary>
    /// Picks the ConfigMgr administrative and user categories of an application (new ones can be
    /// created); OK keeps the picked category ids in <see cref="SelectedAdminCategoryIds"/> and
    /// <see cref="SelectedUserCategoryIds"/>.
    /// </summary>
    public class ConfigMgrCategorySelectorViewModel : ViewModelBase
    {
        private readonly IConfigMgrService _configMgrService;
        private readonly List<string> _initialAdmin;
        private readonly List<string> _initialUser;

        public ConfigMgrCategorySelectorViewModel(string target, IConfigMgrService configMgrService, List<string> selectedAdminCategories, List<string> selectedUserCategories)
            : base(null)
        {
            _configMgrService = configMgrService ?? throw new ArgumentNullException(nameof(configMgrService));
            Target = target;
            Title = "Categories for " + target;
            _initialAdmin = selectedAdminCategories ?? new List<string>();
            _initialUser = selectedUserCategories ?? new List<string>();
            SelectedAdminCategoryIds = new List<string>(_initialAdmin);
            SelectedUserCategoryIds = new List<string>(_initialUser);

            AddAdminCategoryCommand = new DelegateCommand(() => AddCategory(true), () => !IsLoading);
            AddUserCategoryCommand = new DelegateCommand(() => AddCategory(false), () => !IsLoading);
            OkCommand = new DelegateCommand(OnOk, () => !IsLoading);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        /// <summary>A category as a check box of the selector.</summary>
        public sealed class CategoryItem : BindableBase, ISelectable
        {
            private bool _isSelected;

            public CategoryItem(SmsCategory category, bool isSelected)
            {
                Id = category.UniqueID;
                Name = category.Name;
                _isSelected = isSelected;
            }

            public string Id { get; }
            public string Name { get; }

            public bool IsSelected
            {
                get => _isSelected;
                set => SetProperty(ref _isSelected, value);
            }
        }

        public string Target { get; }

        public ObservableCollection<CategoryItem> AdminCategories { get; } = new ObservableCollection<CategoryItem>();

        public ObservableCollection<CategoryItem> UserCategories { get; } = new ObservableCollection<CategoryItem>();

        public List<string> SelectedAdminCategoryIds { get; private set; }

        public List<string> SelectedUserCategoryIds { get; private set; }

        public string NewAdminCategoryName { get; set; }

        public string NewUserCategoryName { get; set; }

        public ICommand AddAdminCategoryCommand { get; }
        public ICommand AddUserCategoryCommand { get; }
        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        /// <summary>Reads the site's administrative and user categories; the given ones start checked.</summary>
        public override async Task LoadAsync()
        {
            IsLoading = true;
            try
            {
                List<SmsCategory> admin = await ExecuteConfigApiCallAsync(() => _configMgrService.GetAdminCategoriesAsync(),
                    "loading the administrative categories", "Load Failed").ConfigureAwait(true);
                List<SmsCategory> user = await ExecuteConfigApiCallAsync(() => _configMgrService.GetUserCategoriesAsync(),
                    "loading the user categories", "Load Failed").ConfigureAwait(true);
                Fill(AdminCategories, admin, _initialAdmin);
                Fill(UserCategories, user, _initialUser);
            }
            finally
            {
                IsLoading = false;
                UpdateCommandStates(OkCommand, AddAdminCategoryCommand, AddUserCategoryCommand);
            }
        }

        private static void Fill(ObservableCollection<CategoryItem> target, List<SmsCategory> categories, List<string> selectedIds)
        {
            target.Clear();
            foreach (SmsCategory category in (categories ?? new List<SmsCategory>()).OrderBy(c => c.Name, StringComparer.OrdinalIgnoreCase))
            {
                target.Add(new CategoryItem(category, selectedIds.Contains(category.UniqueID, StringComparer.OrdinalIgnoreCase)));
            }
        }

        /// <summary>Creates a category with the name typed for it, checked.</summary>
        private void AddCategory(bool administrative)
        {
            string name = (administrative ? NewAdminCategoryName : NewUserCategoryName)?.Trim();
            if (string.IsNullOrEmpty(name))
            {
                return;
            }

            ObservableCollection<CategoryItem> list = administrative ? AdminCategories : UserCategories;
            CategoryItem existing = list.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
            if (existing != null)
            {
                existing.IsSelected = true;
                return;
            }

            try
            {
                SmsCategory created = administrative ? _configMgrService.CreateAdminCategory(name) : _configMgrService.CreateUserCategory(name);
                list.Add(new CategoryItem(created, true));
            }
            catch (Exception ex)
            {
                MessageDialogService?.ShowError("The category could not be created: " + ex.Message, Title);
            }
        }

        private void OnOk()
        {
            SelectedAdminCategoryIds = AdminCategories.Where(c => c.IsSelected).Select(c => c.Id).ToList();
            SelectedUserCategoryIds = UserCategories.Where(c => c.IsSelected).Select(c => c.Id).ToList();
            DialogResult = true;
        }
    }
}
