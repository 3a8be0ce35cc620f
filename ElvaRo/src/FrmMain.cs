using System;
using System.Windows.Forms;

namespace ElvaRo
{
    /// <summary>
    /// The blocking message window: tells the user that the application cannot be opened while it
    /// is being updated.
    /// </summary>
    public partial class FrmMain : Form
    {
        public FrmMain()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The name shown to the user, taken from the /ApplicationName= argument.
        /// </summary>
        public string ApplicationName { get; set; }

        private void FrmMain_Load(object sender, EventArgs e)
        {
            Text = ApplicationName;
            LblMessage.Text = $"{ApplicationName} is being updated and cannot be opened right now. Please try again when the update has finished.";
        }

        private void BtnOk_Click(object sender, EventArgs e)
        {
            Close();
        }
    }
}
