/*
 * Code-behind for a WPF window that loads its XAML and, when keyboard focus arrives by the Tab
 * key, selects all text in the text box or password box that received it.
 */
using VelbeMex.ViewModel;
using System.Windows.Controls;
using System.Windows.Input;

namespace VelbeMex.View
{
  public partial class ConfigMgrManagedAppDisplayer : System.Windows.Window
  {
    public ConfigMgrManagedAppDisplayer()
    {
      this.InitializeComponent();
    }

    void TextBox_KeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
      // Focus gained any other way, such as a mouse click, leaves the caret and selection as they
      // were.
      if (!e.KeyboardDevice.IsKeyDown(Key.Tab))
        return;
      var textBox = sender as TextBox;
      if (textBox != null)
        textBox.SelectAll();
      else
        (sender as PasswordBox)?.SelectAll();
    }
  }
}
