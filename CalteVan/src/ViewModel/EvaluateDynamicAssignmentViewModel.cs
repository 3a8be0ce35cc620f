/*
 * Loads a preview of the packages that one dynamic assignment rule matches for one tenant, for
 * display in a dialog. LoadAsync waits until the package repository is ready, asks it to evaluate
 * the rule for the tenant, copies the results into PreviewList and sets FoundUpdateCount from
 * them. IsLoading is raised for the whole call and cleared in every outcome. Failures are logged
 * rather than rethrown, so the dialog still opens with whatever count was set before the error.
 */
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using TordeNia.Dtos;
using TordeNia.Intune;
using CalteVan.UIResources;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    public class EvaluateDynamicAssignmentViewModel : ViewModelBase
    {
        public override string FeatureUsageKey => "IntuneEvaluateDynamicAssignment";

        private int _foundUpdateCount;
        private List<PackageDto> _evaluatedPackages;

        private readonly IPackageRepository _packageRepository;
        private readonly IntuneDynamicAssignmentRule _rule;
        private readonly Guid _tenantId;

        public ObservableCollection<PackageDto> PreviewList { get; set; } = new ObservableCollection<PackageDto>();

        public EvaluateDynamicAssignmentViewModel(Guid tenantId, IntuneDynamicAssignmentRule rule, IPackageRepository packageRepository, ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            _tenantId = tenantId;
            _rule = rule;
            _packageRepository = packageRepository;
        }

        /// <summary>
        /// A new command object is built on every read of this property, and running it always
        /// closes the dialog with a true result.
        /// </summary>
        public ICommand CloseCommand => new DelegateCommand(() =>
        {
            DialogResult = true;
        });

        public int FoundUpdateCount
        {
            get => _foundUpdateCount;
            set => SetProperty(ref _foundUpdateCount, value);
        }

        public List<PackageDto> EvaluatedPackages
        {
            get => _evaluatedPackages;
            set => SetProperty(ref _evaluatedPackages, value);
        }

        public override async Task LoadAsync()
        {
            IsLoading = true;
            try
            {
                // Evaluation starts only after this wait finishes; passing CancellationToken.None
                // means nothing here can cut the wait short.
                await _packageRepository.WaitForPackagesToBeReady(CancellationToken.None);

                var evaluatedPackages = await _packageRepository.EvaluateAdr(new EvaluateAdrDto
                {
                    Rule = _rule,
                    TenantId = _tenantId
                });

                // The raw result is kept in EvaluatedPackages even when it is null or empty, and
                // only a non-empty result reaches PreviewList.
                EvaluatedPackages = evaluatedPackages;

                if (EvaluatedPackages != null && EvaluatedPackages.Count > 0)
                {
                    foreach (var package in EvaluatedPackages)
                    {
                        // Packages are appended one at a time, so a bound view gets a change
                        // notification for each package.
                        PreviewList.Add(package);
                    }

                    FoundUpdateCount = PreviewList.Count;
                    // The plural is chosen from the count: 1 gives "found 1 applicable
                    // application", while 0 or 3 give "applications".
                    string logMessage = $"Intune deployment rule: {_rule.Id} found {PreviewList.Count} applicable application{(PreviewList.Count != 1 ? "s" : "")}";
                    _uiLogger?.LogDebug(logMessage);
                }
                else
                {
                    // A null or empty result sets the count to zero and leaves PreviewList
                    // untouched.
                    FoundUpdateCount = 0;
                }
            }
            catch (Exception e)
            {
                _uiLogger?.LogException("while loading evaluated packages for rule " + _rule?.Name, e);
                _uiLogger?.LogDebug("No Intune updates were found - no evaluations were completed..");
            }
            finally
            {
                IsLoading = false;
            }
        }
    }
}
