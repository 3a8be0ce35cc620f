/*
 * Exposes a DOSetup to the picker grid. Each data property passes through to the wrapped model via
 * GetValue and SetValue, keyed by a string equal to the property name. Selection is stored only on
 * the wrapper, so the model carries nothing about which rows are ticked.
 */
using CalteVan.Wrapper;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.ViewModel.Intune;

public class DOSetupWrapper : ModelWrapper<DOSetup>, ISelectable, System.ComponentModel.INotifyPropertyChanged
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

	public string ConfiguredPriority
	{
		get
		{
			return GetValue<string>("ConfiguredPriority");
		}
		set
		{
			SetValue(value, "ConfiguredPriority");
		}
	}

	public string DesiredPriority
	{
		get
		{
			return GetValue<string>("DesiredPriority");
		}
		set
		{
			SetValue(value, "DesiredPriority");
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

	/// <summary>
	/// Backed by the local _isSelected field rather than the model and set through SetProperty, so
	/// ticking a row never changes the DOSetup data.
	/// </summary>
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

	public string Target
	{
		get
		{
			return GetValue<string>("Target");
		}
		set
		{
			SetValue(value, "Target");
		}
	}

	public DOSetupWrapper(DOSetup model)
		: base(model)
	{
	}
}
