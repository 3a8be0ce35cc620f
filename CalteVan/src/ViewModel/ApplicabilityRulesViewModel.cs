/*
 * Backs a dialog that shows a package's title and its installable and installed rule texts, copied
 * once from the DTO in the constructor. Property values are stored through SetProperty. The close
 * command sets DialogResult to true, and two commands step FontSize by one point within 8 to 20.
 */
using TordeNia.Dtos;
using CalteVan.UIResources;
using System;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    public class ApplicabilityRulesViewModel : ViewModelBase
    {
        public override string FeatureUsageKey => "ApplicabilityRules";
        
        private string _updateTitle;
        private string _isInstalledRule;
        private string _isInstallableRule;

        /// <summary>
        /// A null packageDto throws ArgumentNullException before any property is read.
        /// </summary>
        public ApplicabilityRulesViewModel(PackageDto packageDto) : base(null)
        {
            if (packageDto == null)
            {
                throw new ArgumentNullException(nameof(packageDto));
            }

            UpdateTitle = packageDto.Title;
            IsInstallableRule = packageDto.ApplicabilityRules.IsInstallableRule;
            IsInstalledRule = packageDto.ApplicabilityRules.IsInstalledRule;

            CloseCommand = new DelegateCommand(() =>
            {
                DialogResult = true;
            });

            IncreaseFontSizeCommand = new DelegateCommand(IncreaseFontSize);
            DecreaseFontSizeCommand = new DelegateCommand(DecreaseFontSize);
        }

        public ICommand CloseCommand { get; }
        public ICommand IncreaseFontSizeCommand { get; }
        public ICommand DecreaseFontSizeCommand { get; }
        public string UpdateTitle
        {
            get => _updateTitle;
            set => SetProperty(ref _updateTitle, value);
        }

        public string IsInstalledRule
        {
            get => _isInstalledRule;
            set => SetProperty(ref _isInstalledRule, value);
        }

        public string IsInstallableRule
        {
            get => _isInstallableRule;
            set => SetProperty(ref _isInstallableRule, value);
        }
        /// <summary>
        /// Starts at 11. The commands keep it between 8 and 20, but the setter itself does not
        /// clamp.
        /// </summary>
        private double _fontSize = 11;
        public double FontSize
        {
            get => _fontSize;
            set => SetProperty(ref _fontSize, value);
        }
        
        /// <summary>
        /// Adds one point, capped at 20: for example, 19.5 becomes 20, and at 20 nothing changes.
        /// </summary>
        private void IncreaseFontSize()
        {
            if (this.FontSize < 20)
            {
                this.FontSize = Math.Min(this.FontSize + 1, 20);
            }
        }

        /// <summary>
        /// Subtracts one point, floored at 8: for example, 8.5 becomes 8, and at 8 nothing changes.
        /// </summary>
        private void DecreaseFontSize()
        {
            if (this.FontSize > 8)
            {
                this.FontSize = Math.Max(this.FontSize - 1, 8);
            }
        }
    }
}
