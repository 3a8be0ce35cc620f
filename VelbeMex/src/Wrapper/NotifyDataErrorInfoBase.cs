using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using VelbeMex.ViewModel;

namespace VelbeMex.Wrapper
{
  /// <summary>
  /// Keeps the validation messages of each property for the wrappers and tells the view when they
  /// change.
  /// </summary>
  public class NotifyDataErrorInfoBase : ViewModelBase, INotifyDataErrorInfo
  {
    private readonly Dictionary<string, List<string>> _errorsByPropertyName = new Dictionary<string, List<string>>();

    public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;

    public bool HasErrors => _errorsByPropertyName.Any();

    public IEnumerable GetErrors( string propertyName )
    {
      return propertyName != null && _errorsByPropertyName.ContainsKey( propertyName ) ? _errorsByPropertyName[propertyName] : null;
    }

    protected void AddError( string propertyName, string error )
    {
      if( !_errorsByPropertyName.ContainsKey( propertyName ) )
        _errorsByPropertyName[propertyName] = new List<string>();
      if( !_errorsByPropertyName[propertyName].Contains( error ) )
      {
        _errorsByPropertyName[propertyName].Add( error );
        OnErrorsChanged( propertyName );
      }
    }

    protected void ClearErrors( string propertyName )
    {
      if( _errorsByPropertyName.Remove( propertyName ) )
        OnErrorsChanged( propertyName );
    }

    protected virtual void OnErrorsChanged( string propertyName )
    {
      ErrorsChanged?.Invoke( this, new DataErrorsChangedEventArgs( propertyName ) );
      OnPropertyChanged( nameof( HasErrors ) );
    }
  }
}
