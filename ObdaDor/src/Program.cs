using System;
using System.Windows.Forms;

namespace ObdaDor
{
    /// <summary>
    /// RallaTix-UINotification.exe. The script runner starts it with a session ID (the notification for that
    /// session's settings) or with "closemainwindow SESSION NAME.exe..." (asks those applications to close); the
    /// settings program starts it with "Test LANGUAGE INTENT" for a preview.
    /// </summary>
    public static class Program
    {
        [STAThread]
        public static void Main(string[] args)
        {
            if (args.Length > 0 && string.Equals(args[0], "closemainwindow", StringComparison.OrdinalIgnoreCase))
            {
                FrmUINotification.SendCloseMainWindow(args);
                return;
            }

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            if (args.Length >= 3 && string.Equals(args[0], "Test", StringComparison.OrdinalIgnoreCase))
            {
                Application.Run(new FrmUINotification(args[1], args[2]));
            }
            else if (args.Length > 0 && int.TryParse(args[0], out var sessionId))
            {
                Application.Run(new FrmUINotification(sessionId));
            }
        }
    }
}
