/*
 * View model for a dialog that lists device collections read from a database, using a helper built
 * from the given scan settings. The constructor wires OK and Cancel commands that only set
 * DialogResult, then starts the load without awaiting it. As a result, DeviceCollections fills
 * asynchronously after construction, and DialogResult raises change notification for the view to
 * act on.
 */
using AlroRex.ConfigMgr;
using TordeNia.ConfigMgr;
using VelbeMex.View.Services;
using VelbeMex.Wrapper;
using static PelbeFen.Enums;
using VellaRix;
using Prism.Commands;
using System;
using System.Collections.ObjectModel;
using System.Data;
using System.Threading.Tasks;

namespace VelbeMex.ViewModel
{
  public class ConfigMgrCollectionViewModel : ViewModelBase
  {
    #region Private Properties

    private bool? _dialogResult;
    private ConfigMgrDbHelper _configMgrDbHelper;
    private readonly DbScanSettingWrapper _settings;

    #endregion Private Properties

    #region Public Properties

    public ObservableCollection<ConfigMgrCollectionWrapper> DeviceCollections { get; set; } = new ObservableCollection<ConfigMgrCollectionWrapper>();
    public ConfigMgrCollectionWrapper SelectedDeviceCollection { get; set; }
    #endregion

    #region Services
    protected readonly IMessageDialogService MessageDialogService;
    #endregion

    public ConfigMgrCollectionViewModel( DbScanSettingWrapper settings )
    {
      // The dialog service is created here rather than passed in, so it always shows real WPF
      // message boxes.
      MessageDialogService = new MessageDialogService();
      _settings = settings;
      OkCommand = new DelegateCommand(OnOkExecute );
      CancelCommand = new DelegateCommand( OnCancelExecute );
      // The returned task is not awaited, so the constructor returns before any collection has
      // been read.
      LoadAsync();
    }

    private void OnCancelExecute()
    {
      DialogResult = false;
    }
    private void OnOkExecute()
    {
      DialogResult = true;
    }
    private async Task LoadAsync()
    {
      _configMgrDbHelper = new ConfigMgrDbHelper( _settings.Model );
      if(_configMgrDbHelper.ConnectionState != ConnectionState.Open )
      {
        MessageDialogService.ShowError( "Connection to the SQL Database failed. Please check your configuration and review the RallaTix.log", "SQL Connection Error", MessageDialogButton.OK );
        // On a failed connection an error box is shown and the dialog result becomes false.
        OnCancelExecute();
      }
        
      // The helper is disposed once the collections are read; LoadAsync creates a new helper each
      // time it runs.
      using (_configMgrDbHelper)
      {
        var deviceCollections = await _configMgrDbHelper.GetCollectionsAsync();
        foreach(ConfigMgrCollection collection in deviceCollections )
        {
          // Each model collection is wrapped before it is added, so bindings work against the
          // wrapper type.
          DeviceCollections.Add( new ConfigMgrCollectionWrapper( collection ) );
        }
      }
    }

    public bool? DialogResult
    {
      get { return _dialogResult; }
      set
      {
        // Returning early on an equal value, including a repeated null, avoids a redundant
        // PropertyChanged notification.
        if( value == _dialogResult )
          return;
        _dialogResult = value;
        OnPropertyChanged();
      }
    }
    public System.Windows.Input.ICommand OkCommand { get; }
    public System.Windows.Input.ICommand CancelCommand { get; }
  }
}
