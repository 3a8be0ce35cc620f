using CalteVan.UIResources;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    /// <summary>A script shown read-only in a dialog, which Close dismisses and Copy puts on the clipboard.</summary>
    public class ScriptViewerDialogViewModel : ViewModelBase
    {
        public ScriptViewerDialogViewModel(string scriptContent, string title) : base(null)
        {
            ScriptContent = scriptContent ?? string.Empty;
            Title = title;
            CloseCommand = new DelegateCommand(() => DialogResult = true);
            CopyCommand = new DelegateCommand(() => System.Windows.Clipboard.SetText(ScriptContent), () => ScriptContent.Length > 0);
        }

        public string ScriptContent { get; }

        public ICommand CloseCommand { get; }

        public ICommand CopyCommand { get; }
    }
}
