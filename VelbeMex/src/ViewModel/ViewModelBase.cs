using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace VelbeMex.ViewModel
{
  /// <summary>
  /// Change notification for the view models and wrappers of this part.
  /// </summary>
  public class ViewModelBase : INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;

    protected virtual void OnPropertyChanged( [CallerMemberName] string propertyName = null )
    {
      PropertyChanged?.Invoke( this, new PropertyChangedEventArgs( propertyName ) );
    }
  }
}
