using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using TordeNia;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Pauses a product's updates until a date (two weeks, one or two months, or a custom date up to
    /// six months ahead); OK stores the product's pause flag.
    /// </summary>
    public class ProductPauseViewModel : ViewModelBase
    {
        private readonly Product _product;
        private readonly ProductType _productType;
        private readonly PackageSource _packageSource;
        private readonly Guid? _tenantId;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly Func<DateTime> _today;
        private bool _isPauseEnabled;
        private ResumeRanges _selectedResumeRange = ResumeRanges.Disabled;
        private DateTime _customDate;

        public ProductPauseViewModel(
            Product product,
            PauseFlag pauseFlag,
            ProductType productType,
            PackageSource packageSource,
            Guid? tenantId,
            ICoreSettingsService coreSettingsService,
            IMessageDialogService messageDialogService = null,
            ILoggerFactory loggerFactory = null,
            Func<DateTime> today = null)
            : base(loggerFactory)
        {
            _product = product ?? throw new ArgumentNullException(nameof(product));
            _productType = productType;
            _packageSource = packageSource;
            _tenantId = tenantId;
            _coreSettingsService = coreSettingsService;
            _today = today ?? (() => DateTime.Today);
            MessageDialogService = messageDialogService;
            Title = "Pause Product Updates: " + product.Name;

            DateTime? pausedUntil = pauseFlag?.PauseTimestamp;
            _customDate = pausedUntil ?? _today();
            _isPauseEnabled = pausedUntil.HasValue;
            _selectedResumeRange = pausedUntil.HasValue ? ResumeRanges.Custom : ResumeRanges.Disabled;

            OkCommand = new DelegateCommand(OnOk);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        public IReadOnlyList<ResumeRanges> ResumeRangeOptions { get; } = Enum.GetValues(typeof(ResumeRanges)).Cast<ResumeRanges>().ToList();

        public DateTime MinDate => _today();

        /// <summary>A pause ends at most six months from today.</summary>
        public DateTime MaxDate => _today().AddMonths(6);

        /// <summary>Switching the pause off clears the range; switching it on pauses until the custom date.</summary>
        public bool IsPauseEnabled
        {
            get => _isPauseEnabled;
            set
            {
                if (!SetProperty(ref _isPauseEnabled, value))
                {
                    return;
                }

                SelectedResumeRange = value ? ResumeRanges.Custom : ResumeRanges.Disabled;
                RaisePropertyChanged(nameof(PauseUntil));
            }
        }

        /// <summary>A range sets the custom date to its end; Disabled switches the pause off.</summary>
        public ResumeRanges SelectedResumeRange
        {
            get => _selectedResumeRange;
            set
            {
                if (!SetProperty(ref _selectedResumeRange, value))
                {
                    return;
                }

                switch (value)
                {
                    case ResumeRanges.Disabled:
                        IsPauseEnabled = false;
                        break;
                    case ResumeRanges.TwoWeeks:
                        SetCustomDate(_today().AddDays(14));
                        break;
                    case ResumeRanges.OneMonth:
                        SetCustomDate(_today().AddMonths(1));
                        break;
                    case ResumeRanges.TwoMonths:
                        SetCustomDate(_today().AddMonths(2));
                        break;
                }

                if (value != ResumeRanges.Disabled)
                {
                    IsPauseEnabled = true;
                }

                RaisePropertyChanged(nameof(PauseUntil));
            }
        }

        /// <summary>A date of one's own; a past date is raised to today, a later one than six months lowered.</summary>
        public DateTime CustomDate
        {
            get => _customDate;
            set
            {
                if (SetCustomDate(value))
                {
                    SelectedResumeRange = ResumeRanges.Custom;
                }
            }
        }

        /// <summary>The end of the pause, or null when the product is not paused.</summary>
        public DateTime? PauseUntil => IsPauseEnabled ? CustomDate : (DateTime?)null;

        public ICommand OkCommand { get; }
        public ICommand CancelCommand { get; }

        /// <summary>Stores the pause (or its end) as the product's pause flag.</summary>
        public bool Save()
        {
            var flag = new PauseFlag(_product.ProductId, _productType, _packageSource, PauseUntil, _tenantId);
            bool saved = _coreSettingsService?.UpdatePauseFlag(flag) ?? false;
            _uiLogger?.LogInformation($"Pause of {_product.Name} set to {(PauseUntil.HasValue ? PauseUntil.Value.ToShortDateString() : "none")}: {(saved ? "saved" : "not saved")}.");
            return saved;
        }

        private bool SetCustomDate(DateTime value)
        {
            DateTime date = value.Date < MinDate ? MinDate : value.Date > MaxDate ? MaxDate : value.Date;
            bool changed = SetProperty(ref _customDate, date, nameof(CustomDate));
            RaisePropertyChanged(nameof(PauseUntil));
            return changed;
        }

        private void OnOk()
        {
            if (Save())
            {
                DialogResult = true;
            }
            else
            {
                MessageDialogService?.ShowError("The pause could not be saved.", Title, MessageDialogButton.OK);
            }
        }
    }
}
