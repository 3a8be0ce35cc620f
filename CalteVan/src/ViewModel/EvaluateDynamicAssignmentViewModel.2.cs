/*
 * Evaluates one Intune dynamic assignment rule for one tenant against the package repository and
 * shows the matching packages in a dialog. LoadAsync waits for the repository to be ready, asks it
 * to evaluate the rule, then copies the results into PreviewList and sets FoundUpdateCount.
 * IsLoading is set for the whole call, and CloseCommand closes the dialog by setting DialogResult
 * to true.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using TordeNia.Dtos;
using TordeNia.Intune;
using CalteVan.UIResources;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel
{
    public class EvaluateDynamicAssignmentViewModel : ViewModelBase
    {
        private readonly IPackageRepository _packageRepository;
        /// <summary>
        /// The rule and tenant are fixed at construction and sent together in each evaluation
        /// request.
        /// </summary>
        private readonly IntuneDynamicAssignmentRule _rule;
        private readonly Guid _tenantId;
        private int _foundUpdateCount;
        private List<PackageDto> _evaluatedPackages;

        public override string FeatureUsageKey => "IntuneEvaluateDynamicAssignment";

        /// <summary>
        /// Packages shown to the user, added one by one so the ObservableCollection raises an Add
        /// notification for each.
        /// </summary>
        public ObservableCollection<PackageDto> PreviewList { get; set; } = new();

        public EvaluateDynamicAssignmentViewModel(
            Guid tenantId,
            IntuneDynamicAssignmentRule rule,
            IPackageRepository packageRepository,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _tenantId = tenantId;
            _rule = rule;
            _packageRepository = packageRepository;
        }

        public ICommand CloseCommand => new DelegateCommand(() => DialogResult = true);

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
                // The rule is evaluated only after the repository reports its packages ready;
                // passing CancellationToken.None means this wait cannot be cancelled.
                await _packageRepository.WaitForPackagesToBeReady(CancellationToken.None);
                var packages = await _packageRepository.EvaluateAdr(
                    new EvaluateAdrDto
                    {
                        Rule = _rule,
                        TenantId = _tenantId
                    }
                );

                EvaluatedPackages = packages;

                // A null result and an empty result both set the count to zero and leave
                // PreviewList untouched.
                if (EvaluatedPackages != null
                    && EvaluatedPackages.Count > 0)
                {
                    foreach (var package in EvaluatedPackages)
                    {
                        PreviewList.Add(package);
                    }

                    FoundUpdateCount = PreviewList.Count;
                    // The plural suffix gives "application" for a count of 1 and "applications"
                    // for any larger count.
                    _uiLogger?.LogDebug($"Intune deployment rule: {_rule.Id} found {PreviewList.Count} applicable application{((PreviewList.Count != 1) ? "s" : "")}");
                }
                else
                {
                    FoundUpdateCount = 0;
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while loading evaluated packages for rule " + _rule?.Name, ex);
                _uiLogger?.LogDebug("No Intune updates were found - no evaluations were completed..");
            }
            finally
            {
                // Cleared in finally so the loading state ends on success and on failure alike.
                IsLoading = false;
            }
        }
    }
}
