/*
 * Wraps a raw window handle as an IWin32Window, so WinForms can use it as an owner.
 */
using System.Windows.Forms;

namespace SoltaTo.DirectoryBrowser
{
    internal class WindowWrapper : IWin32Window
    {
        public WindowWrapper(nint handle) => Handle = handle;

        public nint Handle { get; }
    }
}
