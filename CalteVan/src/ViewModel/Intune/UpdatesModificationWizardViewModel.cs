/*
 * A six-step wizard view model gathers a set of Win32 LoB apps, then choices about their
 * assignments, categories and deadlines, and ends on a summary. Nearly every setter and both
 * selection collections feed UpdateNavigationState, which re-validates the current step and
 * refreshes CanGoBack, CanGoNext and CanFinish along with the matching commands. Moving between
 * steps goes through the CurrentStep setter, which also refreshes the title and description and
 * builds the summary on the last step. GoNext and GoBack skip the steps whose Modify flag is off.
 * The caller fills the lists through the Load methods, and the dialog is closed through Finish or
 * Cancel.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;
using TordeNia.Intune;
using CyraTia;
using CalteVan.UIResources;

namespace CalteVan.ViewModel.Intune
{
    /// <summary>
    /// ViewModel for the Updates Modification Wizard
    /// Handles bulk updates of Intune update deployments
    /// </summary>
    public class UpdatesModificationWizardViewModel : ViewModelBase
    {
        /// <summary>
        /// One entry of the step list built in InitializeSteps; the index of an entry in that list
        /// is the value CurrentStep takes.
        /// </summary>
        private class WizardStep
        {
            public string Title { get; }
            public string Description { get; }
            public bool IsRequired { get; }

            public WizardStep(string title, string description, bool isRequired = false)
            {
                Title = title;
                Description = description;
                IsRequired = isRequired;
            }
        }

        #region Private Fields

        /// <summary>
        /// Zero-based index into _steps, from 0 for Select Updates to 5 for Summary;
        /// ValidateCurrentStep and ShouldSkipStep switch on these same numbers.
        /// </summary>
        private int _currentStep;
        private bool _canGoBack;
        /// <summary>
        /// Starts true before the constructor's first UpdateNavigationState recomputes it; on step
        /// 0 with nothing selected it becomes false.
        /// </summary>
        private bool _canGoNext = true;
        private bool _canFinish;
        private string _wizardTitle = "Updates Modification Wizard";
        private string _currentStepTitle = "Welcome";
        private string _currentStepDescription = "This wizard will help you modify update settings.";

        // Updates Selection
        private ObservableCollection<Win32LoBApp> _availableUpdates;
        private ObservableCollection<Win32LoBApp> _selectedUpdates;
        private string _updateFilter = string.Empty;

        // Modification Options
        private bool _modifyAssignments = true;
        private bool _modifyCategories;
        private bool _modifySettings;
        private bool _modifyDeadlines;

        // Assignment Settings
        private ObservableCollection<MobileAppAssignment> _assignmentTemplates;
        private MobileAppAssignment _selectedAssignmentTemplate;
        private bool _replaceExistingAssignments;
        private bool _addToExistingAssignments = true;

        // Category Settings
        private ObservableCollection<MobileAppCategory> _availableCategories;
        private ObservableCollection<MobileAppCategory> _selectedCategories;

        // Deadline Settings  
        private DateTime _deadlineDate = DateTime.Now.AddDays(7);
        /// <summary>
        /// Time of day added to the chosen date in EffectiveDeadline, whether the date is absolute
        /// or relative.
        /// </summary>
        private TimeSpan _deadlineTime = new TimeSpan(18, 0, 0); // 6:00 PM
        private bool _useRelativeDeadline;
        private int _relativeDays = 7;

        // Summary
        private string _modificationSummary = string.Empty;

        private List<WizardStep> _steps;

        #endregion

        #region Constructor

        /// <summary>
        /// The order matters: UpdateNavigationState reads _steps.Count without a null check, so
        /// InitializeSteps must run first, and the commands must exist before their
        /// CanExecuteChanged can be raised.
        /// </summary>
        public UpdatesModificationWizardViewModel()
        {
            InitializeCollections();
            InitializeSteps();
            InitializeCommands();
            UpdateCurrentStep();
            UpdateNavigationState();
        }

        // Constructor for when updates are pre-selected
        public UpdatesModificationWizardViewModel(List<Win32LoBApp> preselectedUpdates) : this()
        {
            // A null or empty list leaves the wizard as the default constructor built it, with
            // Next disabled on step 0.
            if (preselectedUpdates != null && preselectedUpdates.Any())
            {
                foreach (var update in preselectedUpdates)
                {
                    // Each Add also fires the CollectionChanged handler from
                    // InitializeCollections, so navigation is re-evaluated as items arrive.
                    SelectedUpdates.Add(update);
                }
                
                UpdateNavigationState();
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Only GoBack and GoNext change this; each step they take through the setter refreshes the
        /// step texts and the navigation flags, including steps that are then skipped.
        /// </summary>
        public int CurrentStep
        {
            get => _currentStep;
            private set
            {
                // SetProperty returns true only on a real change, so setting the same step again
                // does no refresh.
                if (SetProperty(ref _currentStep, value))
                {
                    UpdateCurrentStep();
                    UpdateNavigationState();
                }
            }
        }

        public bool CanGoBack
        {
            get => _canGoBack;
            private set => SetProperty(ref _canGoBack, value);
        }

        public bool CanGoNext
        {
            get => _canGoNext;
            private set => SetProperty(ref _canGoNext, value);
        }

        public bool CanFinish
        {
            get => _canFinish;
            private set => SetProperty(ref _canFinish, value);
        }

        public string WizardTitle
        {
            get => _wizardTitle;
            set => SetProperty(ref _wizardTitle, value);
        }

        public string CurrentStepTitle
        {
            get => _currentStepTitle;
            private set => SetProperty(ref _currentStepTitle, value);
        }

        public string CurrentStepDescription
        {
            get => _currentStepDescription;
            private set => SetProperty(ref _currentStepDescription, value);
        }

        public int TotalSteps => _steps?.Count ?? 0;
        /// <summary>
        /// CurrentStep is zero-based, so step 0 of six shows as "Step 1 of 6".
        /// </summary>
        public string StepProgress => $"Step {CurrentStep + 1} of {TotalSteps}";

        // Updates Selection
        public ObservableCollection<Win32LoBApp> AvailableUpdates
        {
            get => _availableUpdates;
            set => SetProperty(ref _availableUpdates, value);
        }

        public ObservableCollection<Win32LoBApp> SelectedUpdates
        {
            get => _selectedUpdates;
            set => SetProperty(ref _selectedUpdates, value);
        }

        /// <summary>
        /// Each real change of the filter text calls ApplyUpdateFilter.
        /// </summary>
        public string UpdateFilter
        {
            get => _updateFilter;
            set
            {
                if (SetProperty(ref _updateFilter, value))
                {
                    ApplyUpdateFilter();
                }
            }
        }

        // Modification Options
        public bool ModifyAssignments
        {
            // Each Modify flag decides whether its settings step is shown and validated, and step
            // 1 needs at least one of the four to be true.
            get => _modifyAssignments;
            set
            {
                if (SetProperty(ref _modifyAssignments, value))
                {
                    UpdateNavigationState();
                }
            }
        }

        public bool ModifyCategories
        {
            get => _modifyCategories;
            set
            {
                if (SetProperty(ref _modifyCategories, value))
                {
                    UpdateNavigationState();
                }
            }
        }

        public bool ModifySettings
        {
            get => _modifySettings;
            set
            {
                if (SetProperty(ref _modifySettings, value))
                {
                    UpdateNavigationState();
                }
            }
        }

        public bool ModifyDeadlines
        {
            get => _modifyDeadlines;
            set
            {
                if (SetProperty(ref _modifyDeadlines, value))
                {
                    UpdateNavigationState();
                }
            }
        }

        // Assignment Settings
        public ObservableCollection<MobileAppAssignment> AssignmentTemplates
        {
            get => _assignmentTemplates;
            set => SetProperty(ref _assignmentTemplates, value);
        }

        public MobileAppAssignment SelectedAssignmentTemplate
        {
            get => _selectedAssignmentTemplate;
            set
            {
                // Picking or clearing a template can enable or disable Next on the Assignment
                // Settings step.
                if (SetProperty(ref _selectedAssignmentTemplate, value))
                {
                    UpdateNavigationState();
                }
            }
        }

        public bool ReplaceExistingAssignments
        {
            // Only this flag is read by GenerateSummary: false gives "Add to existing" and true
            // gives "Replace existing".
            get => _replaceExistingAssignments;
            set => SetProperty(ref _replaceExistingAssignments, value);
        }

        public bool AddToExistingAssignments
        {
            get => _addToExistingAssignments;
            set => SetProperty(ref _addToExistingAssignments, value);
        }

        // Category Settings
        public ObservableCollection<MobileAppCategory> AvailableCategories
        {
            get => _availableCategories;
            set => SetProperty(ref _availableCategories, value);
        }

        public ObservableCollection<MobileAppCategory> SelectedCategories
        {
            get => _selectedCategories;
            set => SetProperty(ref _selectedCategories, value);
        }

        // Deadline Settings
        public DateTime DeadlineDate
        {
            get => _deadlineDate;
            set
            {
                if (SetProperty(ref _deadlineDate, value))
                {
                    UpdateNavigationState();
                }
            }
        }

        public TimeSpan DeadlineTime
        {
            get => _deadlineTime;
            set
            {
                if (SetProperty(ref _deadlineTime, value))
                {
                    UpdateNavigationState();
                }
            }
        }

        public bool UseRelativeDeadline
        {
            get => _useRelativeDeadline;
            set
            {
                if (SetProperty(ref _useRelativeDeadline, value))
                {
                    UpdateNavigationState();
                }
            }
        }

        public int RelativeDays
        {
            get => _relativeDays;
            set
            {
                if (SetProperty(ref _relativeDays, value))
                {
                    UpdateNavigationState();
                }
            }
        }

        /// <summary>
        /// Combines a date with DeadlineTime. With UseRelativeDeadline, the current date plus
        /// RelativeDays is taken; for example, RelativeDays 7 and DeadlineTime 18:00 give 18:00 on
        /// the date a week from today, whatever the time is now. Otherwise the date part of
        /// DeadlineDate is used. The relative value moves each time it is read.
        /// </summary>
        public DateTime EffectiveDeadline
        {
            get
            {
                if (UseRelativeDeadline)
                {
                    return DateTime.Now.AddDays(RelativeDays).Date.Add(DeadlineTime);
                }
                return DeadlineDate.Date.Add(DeadlineTime);
            }
        }

        // Summary
        public string ModificationSummary
        {
            get => _modificationSummary;
            private set => SetProperty(ref _modificationSummary, value);
        }

        #endregion

        #region Commands

        public ICommand BackCommand { get; private set; }
        public ICommand NextCommand { get; private set; }
        public ICommand FinishCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }
        public ICommand AddUpdateCommand { get; private set; }
        public ICommand RemoveUpdateCommand { get; private set; }
        public ICommand SelectAllUpdatesCommand { get; private set; }
        public ICommand ClearUpdatesCommand { get; private set; }
        public ICommand AddCategoryCommand { get; private set; }
        public ICommand RemoveCategoryCommand { get; private set; }

        #endregion

        #region Private Methods

        /// <summary>
        /// All five collections are created once here. The change handlers below are attached to
        /// these instances, so a collection assigned later through a public setter has no handler
        /// and its changes will not update navigation.
        /// </summary>
        private void InitializeCollections()
        {
            AvailableUpdates = new ObservableCollection<Win32LoBApp>();
            SelectedUpdates = new ObservableCollection<Win32LoBApp>();
            AssignmentTemplates = new ObservableCollection<MobileAppAssignment>();
            AvailableCategories = new ObservableCollection<MobileAppCategory>();
            SelectedCategories = new ObservableCollection<MobileAppCategory>();

            // Subscribe to collection changes
            SelectedUpdates.CollectionChanged += (s, e) => UpdateNavigationState();
            SelectedCategories.CollectionChanged += (s, e) => UpdateNavigationState();
        }

        private void InitializeSteps()
        {
            // The order of this list fixes the step numbers used by ValidateCurrentStep,
            // ShouldSkipStep and the last-step checks, so adding, removing or reordering steps
            // means changing those switches too.
            _steps = new List<WizardStep>
            {
                new WizardStep("Select Updates", "Choose the updates you want to modify.", isRequired: true),
                new WizardStep("Modification Options", "Select what you want to modify."),
                new WizardStep("Assignment Settings", "Configure assignment settings."),
                new WizardStep("Category Settings", "Configure category assignments."),
                new WizardStep("Deadline Settings", "Configure installation deadlines."),
                new WizardStep("Summary", "Review and confirm your changes.")
            };
        }

        private void InitializeCommands()
        {
            // The predicates read the cached Can flags and do not re-validate, so the flags only
            // change when UpdateNavigationState runs.
            BackCommand = new DelegateCommand(GoBack, () => CanGoBack);
            NextCommand = new DelegateCommand(GoNext, () => CanGoNext);
            FinishCommand = new DelegateCommand(Finish, () => CanFinish);
            CancelCommand = new DelegateCommand(Cancel);

            AddUpdateCommand = new DelegateCommand<Win32LoBApp>(AddUpdate);
            RemoveUpdateCommand = new DelegateCommand<Win32LoBApp>(RemoveUpdate);
            SelectAllUpdatesCommand = new DelegateCommand(SelectAllUpdates);
            ClearUpdatesCommand = new DelegateCommand(ClearUpdates);

            AddCategoryCommand = new DelegateCommand<MobileAppCategory>(AddCategory);
            RemoveCategoryCommand = new DelegateCommand<MobileAppCategory>(RemoveCategory);
        }

        private void UpdateCurrentStep()
        {
            // The range check guards against an index outside the list; GoNext's loop stops at the
            // last step, so it does not reach _steps.Count.
            if (_steps != null && CurrentStep >= 0 && CurrentStep < _steps.Count)
            {
                var step = _steps[CurrentStep];
                CurrentStepTitle = step.Title;
                CurrentStepDescription = step.Description;

                // Generate summary when reaching the final step
                if (CurrentStep == _steps.Count - 1)
                {
                    GenerateSummary();
                }
            }
        }

        private void UpdateNavigationState()
        {
            // Next and Finish never hold together: Next needs a step before the last and Finish
            // needs the last step, and both need the current step to be valid.
            CanGoBack = CurrentStep > 0;
            CanGoNext = CurrentStep < _steps.Count - 1 && ValidateCurrentStep();
            CanFinish = CurrentStep == _steps.Count - 1 && ValidateCurrentStep();

            // Raise CanExecuteChanged for commands
            (BackCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (NextCommand as DelegateCommand)?.RaiseCanExecuteChanged();
            (FinishCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Steps 2 to 4 pass when their Modify flag is off, so a flag turned off never blocks
        /// navigation. Step 4 with a fixed date passes only if EffectiveDeadline is later than now,
        /// so a past DeadlineDate, or today's date with an earlier DeadlineTime, keeps Next
        /// disabled. Summary always passes, so on the last step CanFinish is true.
        /// </summary>
        private bool ValidateCurrentStep()
        {
            switch (CurrentStep)
            {
                case 0: // Select Updates
                    return SelectedUpdates?.Any() == true;
                    
                case 1: // Modification Options
                    return ModifyAssignments || ModifyCategories || ModifySettings || ModifyDeadlines;
                    
                case 2: // Assignment Settings
                    return !ModifyAssignments || SelectedAssignmentTemplate != null;
                    
                case 3: // Category Settings
                    return !ModifyCategories || SelectedCategories?.Any() == true;
                    
                case 4: // Deadline Settings
                    return !ModifyDeadlines || (UseRelativeDeadline ? RelativeDays > 0 : EffectiveDeadline > DateTime.Now);
                    
                case 5: // Summary
                    return true;

                default:
                    return true;
            }
        }

        /// <summary>
        /// Steps back at least once, then goes on through skipped steps. For example, from Summary
        /// with only ModifyCategories set, step 4 is skipped and the wizard stops at step 3. It
        /// always stops at step 0 at the latest.
        /// </summary>
        private void GoBack()
        {
            if (CanGoBack)
            {
                do
                {
                    CurrentStep--;
                } while (CurrentStep > 0 && ShouldSkipStep(CurrentStep));
            }
        }

        /// <summary>
        /// Steps forward at least once, then goes on past skipped steps. For example, from step 1
        /// with only ModifyDeadlines set, steps 2 and 3 are skipped and the wizard stops at step 4.
        /// Summary is never skipped, so the loop ends on it at the latest.
        /// </summary>
        private void GoNext()
        {
            if (CanGoNext)
            {
                do
                {
                    CurrentStep++;
                } while (CurrentStep < _steps.Count && ShouldSkipStep(CurrentStep));
            }
        }

        /// <summary>
        /// Steps 0, 1 and 5 are never skipped; steps 2 to 4 are skipped when their Modify flag is
        /// false.
        /// </summary>
        private bool ShouldSkipStep(int stepIndex)
        {
            switch (stepIndex)
            {
                case 2: // Assignment Settings
                    return !ModifyAssignments;
                case 3: // Category Settings
                    return !ModifyCategories;
                case 4: // Deadline Settings
                    return !ModifyDeadlines;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Only takes effect on the last step with CanFinish set: it sets DialogResult to true and
        /// passes true to PublishSettingsChanged.
        /// </summary>
        private void Finish()
        {
            if (CanFinish)
            {
                DialogResult = true;
                PublishSettingsChanged(true);
            }
        }

        /// <summary>
        /// Not tied to any flag, so it can be used on every step; it sets DialogResult to false and
        /// passes false to PublishSettingsChanged.
        /// </summary>
        private void Cancel()
        {
            DialogResult = false;
            PublishSettingsChanged(false);
        }

        private void AddUpdate(Win32LoBApp update)
        {
            // Null and items already in the list are ignored, so each update appears only once in
            // SelectedUpdates.
            if (update != null && !SelectedUpdates.Contains(update))
            {
                SelectedUpdates.Add(update);
                UpdateNavigationState();
            }
        }

        private void RemoveUpdate(Win32LoBApp update)
        {
            if (update != null && SelectedUpdates.Contains(update))
            {
                SelectedUpdates.Remove(update);
                UpdateNavigationState();
            }
        }

        /// <summary>
        /// Adds every available update that is missing from the selection; any selected items not
        /// in AvailableUpdates stay selected.
        /// </summary>
        private void SelectAllUpdates()
        {
            foreach (var update in AvailableUpdates)
            {
                if (!SelectedUpdates.Contains(update))
                {
                    SelectedUpdates.Add(update);
                }
            }
            UpdateNavigationState();
        }

        private void ClearUpdates()
        {
            // Emptying the selection makes step 0 invalid, so Next is disabled there.
            SelectedUpdates.Clear();
            UpdateNavigationState();
        }

        private void AddCategory(MobileAppCategory category)
        {
            if (category != null && !SelectedCategories.Contains(category))
            {
                SelectedCategories.Add(category);
                UpdateNavigationState();
            }
        }

        private void RemoveCategory(MobileAppCategory category)
        {
            if (category != null && SelectedCategories.Contains(category))
            {
                SelectedCategories.Remove(category);
                UpdateNavigationState();
            }
        }

        private void ApplyUpdateFilter()
        {
            PublishSettingsChanged(false);
        }

        /// <summary>
        /// Produces one line per part, joined with newlines. For example, three updates,
        /// ModifyAssignments on without replacing, and ModifyDeadlines on give "Selected Updates:
        /// 3", then "Assignments: Add to existing", then "Deadline:" with the deadline in
        /// yyyy-MM-dd HH:mm form. ModifySettings adds no line.
        /// </summary>
        private void GenerateSummary()
        {
            var summary = new List<string>();
            
            summary.Add($"Selected Updates: {SelectedUpdates.Count}");
            
            if (ModifyAssignments)
            {
                summary.Add($"Assignments: " + (ReplaceExistingAssignments ? "Replace" : "Add to") + " existing");
            }
            
            if (ModifyCategories)
            {
                summary.Add($"Categories: {SelectedCategories.Count} selected");
            }
            
            if (ModifyDeadlines)
            {
                summary.Add($"Deadline: {EffectiveDeadline:yyyy-MM-dd HH:mm}");
            }
            
            ModificationSummary = string.Join(Environment.NewLine, summary);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Refills the existing collection instead of replacing it, so bindings to AvailableUpdates
        /// stay intact; passing null just empties it. The current selection is left as it is.
        /// </summary>
        public void LoadAvailableUpdates(IEnumerable<Win32LoBApp> updates)
        {
            AvailableUpdates.Clear();
            if (updates != null)
            {
                foreach (var update in updates)
                {
                    AvailableUpdates.Add(update);
                }
            }
        }

        /// <summary>
        /// Like LoadAvailableUpdates, this clears and refills the same instance; passing null
        /// leaves no categories, and SelectedCategories is left as it is.
        /// </summary>
        public void LoadAvailableCategories(IEnumerable<MobileAppCategory> categories)
        {
            AvailableCategories.Clear();
            if (categories != null)
            {
                foreach (var category in categories)
                {
                    AvailableCategories.Add(category);
                }
            }
        }

        /// <summary>
        /// Clears and refills the template list; passing null leaves it empty.
        /// SelectedAssignmentTemplate is not reset, so an earlier choice stays selected after a
        /// reload.
        /// </summary>
        public void LoadAssignmentTemplates(IEnumerable<MobileAppAssignment> templates)
        {
            AssignmentTemplates.Clear();
            if (templates != null)
            {
                foreach (var template in templates)
                {
                    AssignmentTemplates.Add(template);
                }
            }
        }

        #endregion
    }
}
