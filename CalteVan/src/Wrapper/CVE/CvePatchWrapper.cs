/*
 * Exposes a CVE patch to bindable UI code. Selection lives only in the wrapper. The vendor,
 * product, package and title properties write through to the model and notify, while the CVE ID,
 * status and source are read-only views of the model.
 */
using static PelbeFen.Enums;
using TordeNia.CVE;
using System;

namespace CalteVan.Wrapper.CVE;

public class CvePatchWrapper : ModelWrapper<CvePatch>
{
    private bool _isSelected;

    public CvePatchWrapper(CvePatch model) : base(model)
    {
    }

    public bool IsSelected
    {
        get => _isSelected;
        set => SetProperty(ref _isSelected, value);
    }

    public string VendorName
    {
        get => Model.VendorName;
        // Writes the model, then notifies without an equality check, so reassigning the same value
        // still notifies; the other writable model properties here do the same.
        set
        {
            Model.VendorName = value;
            RaisePropertyChanged(nameof(VendorName));
        }
    }

    public string ProductName
    {
        get => Model.ProductName;
        set
        {
            Model.ProductName = value;
            RaisePropertyChanged(nameof(ProductName));
        }
    }
    public Guid PackageId
    {
        get => Model.PackageId;
        set
        {
            Model.PackageId = value;
            RaisePropertyChanged(nameof(PackageId));
        }
    }

    public string Title
    {
        get => Model.Title;
        set
        {
            Model.Title = value;
            RaisePropertyChanged(nameof(Title));
        }
    }

    /// <summary>
    /// No setter and no notification here; the value changes only through the model.
    /// </summary>
    public string CveID => Model.CveID;

    public CvePatchStatus Status => Model.Status;

    public CvePatchSource Source => Model.Source;

    public Guid ProductId
    {
        get => Model.ProductId;
        set
        {
            Model.ProductId = value;
            RaisePropertyChanged(nameof(ProductId));
        }
    }

    public Guid VendorId
    {
        get => Model.VendorId;
        set
        {
            Model.VendorId = value;
            RaisePropertyChanged(nameof(VendorId));
        }
    }
}
