/*
 * Exposes an EspBulkEditSetup to the picker grid, passing each data property through to the model
 * by name, while row selection stays in a wrapper-only field.
 */
using CalteVan.Wrapper;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.ViewModel.Intune;

public class EspBulkEditSetupWrapper : ModelWrapper<EspBulkEditSetup>, ISelectable, System.ComponentModel.INotifyPropertyChanged
{
	private bool _isSelected;

	public string AppId
	{
		get
		{
			return GetValue<string>("AppId");
		}
		set
		{
			SetValue(value, "AppId");
		}
	}

	public string AppName
	{
		get
		{
			return GetValue<string>("AppName");
		}
		set
		{
			SetValue(value, "AppName");
		}
	}

	/// <summary>
	/// EspToAdd and EspToRemove are counts for display only; the actual ESP id lists are kept in
	/// the view model's dictionaries and looked up by app id.
	/// </summary>
	public int EspToAdd
	{
		get
		{
			return GetValue<int>("EspToAdd");
		}
		set
		{
			SetValue(value, "EspToAdd");
		}
	}

	public int EspToRemove
	{
		get
		{
			return GetValue<int>("EspToRemove");
		}
		set
		{
			SetValue(value, "EspToRemove");
		}
	}

	public string Id
	{
		get
		{
			return GetValue<string>("Id");
		}
		set
		{
			SetValue(value, "Id");
		}
	}

	public bool IsSelected
	{
		get
		{
			return _isSelected;
		}
		set
		{
			SetProperty(ref _isSelected, value, "IsSelected");
		}
	}

	public EspBulkEditSetupWrapper(EspBulkEditSetup model)
		: base(model)
	{
	}
}
