using CalteVan.UIResources;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// A read-only text (or list of lines) in a dialog, which Close dismisses and Copy puts on the
    /// clipboard.
    /// </summary>
    public class TextViewerDialogViewModel : ViewModelBase
    {
        public TextViewerDialogViewModel(string text, string title) : base(null)
        {
            Text = text ?? string.Empty;
            Title = title;
            CloseCommand = new DelegateCommand(() => DialogResult = true);
            CopyCommand = new DelegateCommand(() => System.Windows.Clipboard.SetText(Text), () => Text.Length > 0);
        }

        /// <summary>The lines, one a line; null lines are left out.</summary>
        public TextViewerDialogViewModel(IEnumerable<string> items, string title)
            : this(string.Join(Environment.NewLine, (items ?? Enumerable.Empty<string>()).Where(i => i != null)), title)
        {
        }

        public string Text { get; }

        public ICommand CloseCommand { get; }

        public ICommand CopyCommand { get; }
    }
}
