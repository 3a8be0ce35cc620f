/*
 * Code-behind for a WPF window whose only work is loading its XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace VelbeMex.View
{
  public partial class ConfigMgrCollectionView : Window
  {
    public ConfigMgrCollectionView()
    {
      InitializeComponent();
    }
  }
}
