/*
 * Plain control used as the thin dividing line in the drop-down; it never takes tab focus.
 */
using System.Windows.Forms;

namespace SoltaTo.CheckComboBox
{
    internal sealed class Separator : UserControl
    {
        public Separator()
        {
            this.TabStop = false;
        }
    }
}
